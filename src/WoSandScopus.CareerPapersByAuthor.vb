' Builds author and publication tables from tab-separated Scopus result exports and writes them
' out as linked tab-separated files. i_CareersListPapersByAuthors allocates the shared arrays and
' chooses the input: one file, every matching file in a folder, or a whole folder tree. It feeds
' each file to ListPapersByAuthors, which grows the arrays ByRef and deduplicates papers and
' authors through i_GetTriePositionForInt64. Papers, authors and author-paper links are held in
' 1-based parallel arrays whose counts and capacities travel with them, so every call must receive
' the same arrays and counters. Once all input is read, the Careers save routines write the author
' list, the paper list and the link tables. i_ListAuthorInformation follows the same
' collect-then-write pattern for per-author descriptive columns through ListAuthorInformationFile.
Partial Module WoSandScopus
    ''' <summary>
    ''' Counts results files handed to ListPapersByAuthors during folder-tree traversal. It is shown
    ''' in the progress text before it is incremented, so the displayed figure is the number of
    ''' earlier files. Being module-level, it keeps its value between calls.
    ''' </summary>
    Private g_StepCounter As Integer
    ''' <summary>
    ''' Counts traversed folders that held at least one matching results file; folders without
    ''' matches are not counted. Module-level, so it keeps its value between calls.
    ''' </summary>
    Private g_FolderCounter As Integer


    ''' <summary>
    ''' Returns the number of distinct authors collected across all processed input. In folder-tree
    ''' mode sInputScopusFile is used as the root directory path rather than as a file. Each array
    ''' starts with 1000001 slots and only indices 1..count are used. ListPapersByAuthors may
    ''' enlarge them, which is why the arrays and their Max values are passed ByRef all the way
    ''' down.
    ''' </summary>
    Public Function i_CareersListPapersByAuthors( _
            ByRef sInputScopusFile As String, _
            ByVal bFirstAuthorsOnly As Boolean, _
            ByVal bRepeatForAllFiles As Boolean, _
            ByVal iScopusIDCol As Integer, _
            ByVal iAuthorIDCol As Integer, _
            ByVal iAuthorFirstNameCol As Integer, _
            ByVal iAuthorAffiliationCountryCol As Integer, _
            ByVal iDateCol As Integer, _
            ByVal iQueryCol As Integer, _
            ByRef sSaveFile As String, _
            ByRef frmSearch As Search, _
            Optional ByVal bFolderAndSubfolders As Boolean = False) As Integer
        ' Extract publications and their authors
        ' output is tab separated list of authors with the scopus ids as links

        If iAuthorIDCol < 0 Then Return 0

        ' Author table, indexed by the position i_GetTriePositionForInt64 returns. The Less/More
        ' arrays are handed to that lookup as its structure; the rest hold each author's paper
        ' count, first name and country.
        Dim iAuthorIDMax As Integer = 1000000
        Dim iAuthorID(iAuthorIDMax) As Int64
        Dim iAuthorIDLessPtr(iAuthorIDMax) As Integer
        Dim iAuthorIDMorePtr(iAuthorIDMax) As Integer
        Dim iAuthorIDCount As Integer
        Dim iAuthorIDScopusIdCount(iAuthorIDMax) As Integer
        Dim sAuthorFirstName(iAuthorIDMax) As String
        Dim sAuthorCountry(iAuthorIDMax) As String

        ' Paper table keyed by the numeric Scopus ID. Rows 0 to 3 of iScopusIDFieldIDs hold up to
        ' four field IDs per paper, with 0 meaning an empty slot.
        Dim iIdenticalMax As Integer = 1000000
        Dim iScopusID(iIdenticalMax) As Int64
        Dim iScopusIDLessPtr(iIdenticalMax) As Integer
        Dim iScopusIDMorePtr(iIdenticalMax) As Integer
        Dim iScopusIDYear(iIdenticalMax) As Integer
        Dim iScopusIDFieldIDs(3, iIdenticalMax) As Integer
        Dim iScopusIDCount As Integer

        ' Link table: entry n pairs an author position with a paper position, one entry per
        ' distinct author on each newly seen paper.
        Dim iAAlinkMax As Integer = 1000000
        Dim iAAlinkAuthorIdPos(iAAlinkMax) As Integer
        Dim iAAlinkScopusIdPos(iAAlinkMax) As Integer
        Dim iAAlinkCount As Integer

        Dim k As Integer
        ' Matching uses the folder of sInputScopusFile, so in repeat mode the chosen file only
        ' selects the folder; folder-tree mode does not consult this list.
        Dim sInputFiles() As String = System.IO.Directory.GetFiles(s_FolderOfFile(sInputScopusFile), "*_ScopusResults.txt")
        If bFolderAndSubfolders Then
            ' Recursive mode starts from sInputScopusFile as a directory and uses the looser
            ' pattern *ScopusResults.txt.
            ListPapersByAuthorsFolderAndSubfolders(sInputScopusFile, iScopusIDCol, iAuthorIDCol, iAuthorFirstNameCol, iAuthorAffiliationCountryCol, iDateCol, iQueryCol, bFirstAuthorsOnly, _
                                                   iAuthorID, iAuthorIDLessPtr, iAuthorIDMorePtr, iAuthorIDCount, iAuthorIDScopusIdCount, sAuthorFirstName, sAuthorCountry, iAuthorIDMax, _
                                                   iScopusID, iScopusIDLessPtr, iScopusIDMorePtr, iScopusIDYear, iScopusIDFieldIDs, iScopusIDCount, iIdenticalMax, _
                                                   iAAlinkAuthorIdPos, iAAlinkScopusIdPos, iAAlinkCount, iAAlinkMax, frmSearch)
        ElseIf bRepeatForAllFiles Then
            ' Files are processed in the order GetFiles returns them. A paper seen again keeps its
            ' first year and first author list, so this order decides which file supplies those
            ' values.
            For k = 0 To UBound(sInputFiles)
                frmSearch.Text = sInputFiles(k)
                Application.DoEvents()
                ListPapersByAuthors(sInputFiles(k), iScopusIDCol, iAuthorIDCol, iAuthorFirstNameCol, iAuthorAffiliationCountryCol, iDateCol, iQueryCol, bFirstAuthorsOnly, _
                                    iAuthorID, iAuthorIDLessPtr, iAuthorIDMorePtr, iAuthorIDCount, iAuthorIDScopusIdCount, sAuthorFirstName, sAuthorCountry, iAuthorIDMax, _
                                    iScopusID, iScopusIDLessPtr, iScopusIDMorePtr, iScopusIDYear, iScopusIDFieldIDs, iScopusIDCount, iIdenticalMax, _
                                    iAAlinkAuthorIdPos, iAAlinkScopusIdPos, iAAlinkCount, iAAlinkMax, frmSearch)
            Next k
        Else
            frmSearch.Text = sInputScopusFile
            Application.DoEvents()
            ListPapersByAuthors(sInputScopusFile, iScopusIDCol, iAuthorIDCol, iAuthorFirstNameCol, iAuthorAffiliationCountryCol, iDateCol, iQueryCol, bFirstAuthorsOnly, _
                                iAuthorID, iAuthorIDLessPtr, iAuthorIDMorePtr, iAuthorIDCount, iAuthorIDScopusIdCount, sAuthorFirstName, sAuthorCountry, iAuthorIDMax, _
                                iScopusID, iScopusIDLessPtr, iScopusIDMorePtr, iScopusIDYear, iScopusIDFieldIDs, iScopusIDCount, iIdenticalMax, _
                                iAAlinkAuthorIdPos, iAAlinkScopusIdPos, iAAlinkCount, iAAlinkMax, frmSearch)
        End If

        ' Output names come from sSaveFile passed through s_ChopFileNameExtension, with a
        ' different suffix for each of the four files.
        CareersSaveAuthorList(iAuthorID, iAuthorIDScopusIdCount, sAuthorFirstName, sAuthorCountry, iAuthorIDCount, s_ChopFileNameExtension(sSaveFile) & "_authors.txt")
        CareersSaveScopusIDs(iScopusIDYear, iScopusID, iScopusIDFieldIDs, iScopusIDCount, s_ChopFileNameExtension(sSaveFile) & "_ScopusIDs.txt")

        ' iIndex starts as the identity 1..iAAlinkCount, for example 1,2,3 for three links, with
        ' slot 0 unused. The two link writers below read through iIndex, so their row order is
        ' whatever order the sort leaves in it.
        Dim iIndex(iAAlinkCount + 1) As Integer
        For k = 1 To iAAlinkCount
            iIndex(k) = k
        Next k
        ' Uses the author-position array as the sort key over the range 1..iAAlinkCount, matching
        ' the 1-based link storage.
        Sort.QuickSortNumbersViaIndex(iAAlinkAuthorIdPos, iIndex, 1, iAAlinkCount)
        CareersSaveAuthorScopusLinks(iAAlinkAuthorIdPos, iAAlinkScopusIdPos, iIndex, iAAlinkCount, s_ChopFileNameExtension(sSaveFile) & "_AuthPosScopusPos.txt")
        CareersSaveAuthorScopusIDs(iAuthorID, iScopusID, iAAlinkAuthorIdPos, iAAlinkScopusIdPos, iIndex, iAAlinkCount, s_ChopFileNameExtension(sSaveFile) & "_AuthIdScopusId.txt")

        ' The count covers authors from every processed file, not only the last one.
        Return iAuthorIDCount
    End Function

    ''' <summary>
    ''' Writes every link of one author ID with the paper's year and four field slots. The loop
    ''' exits at the first non-matching link after a match, so the link arrays themselves, not an
    ''' index, must hold each author's links contiguously. Example: with link authors at positions
    ''' 4,7,7,2,7 and the target at 7, only links 2 and 3 are written.
    ''' </summary>
    Private Sub CareersSaveAuthorPublicationsForSortedLinks(ByVal iAuthorIDToSave As Int64, ByRef iAuthorID() As Int64, ByRef iScopusID() As Int64, ByRef iScopusYear() As Integer, ByRef iAAlinkAuthorIdPos() As Integer, ByRef iAAlinkScopusIdPos() As Integer, ByVal iAAlinkCount As Integer, ByRef iScopusFieldIDs(,) As Integer, ByRef sSaveFile As String)
        Dim objOutfile As New System.IO.StreamWriter(sSaveFile)
        objOutfile.WriteLine("AuthorId" & vbTab & "ScopusId" & vbTab & "Year" & vbTab & "Field1" & vbTab & "Field2" & vbTab & "Field3" & vbTab & "Field4")
        Dim iFoundAuthor As Boolean = False
        Dim i, k As Integer
        For i = 1 To iAAlinkCount
            If iAuthorIDToSave = iAuthorID(iAAlinkAuthorIdPos(i)) Then
                objOutfile.Write(iAuthorID(iAAlinkAuthorIdPos(i)) & vbTab & iScopusID(iAAlinkScopusIdPos(i)) & vbTab & iScopusYear(iAAlinkScopusIdPos(i)))
                iFoundAuthor = True
                For k = 0 To 3
                    objOutfile.Write(vbTab & iScopusFieldIDs(k, iAAlinkScopusIdPos(i)))
                Next k
                objOutfile.WriteLine()
            ElseIf iFoundAuthor Then
                Exit For
            End If
        Next i

        objOutfile.Close()
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Unsorted counterpart: it scans every link with no early exit, so it finds all of the
    ''' author's links in any order, at the cost of one full pass per call.
    ''' </summary>
    Private Sub CareersSaveAuthorPublicationsForLinks(ByVal iAuthorIDToSave As Int64, ByRef iAuthorID() As Int64, ByRef iScopusID() As Int64, ByRef iScopusYear() As Integer, ByRef iAAlinkAuthorIdPos() As Integer, ByRef iAAlinkScopusIdPos() As Integer, ByVal iAAlinkCount As Integer, ByRef sSaveFile As String)
        Dim objOutfile As New System.IO.StreamWriter(sSaveFile)
        objOutfile.WriteLine("AuthorId" & vbTab & "ScopusId" & vbTab & "Year")
        Dim i As Integer
        For i = 1 To iAAlinkCount
            If iAuthorIDToSave = iAuthorID(iAAlinkAuthorIdPos(i)) Then
                objOutfile.WriteLine(iAuthorID(iAAlinkAuthorIdPos(i)) & vbTab & iScopusID(iAAlinkScopusIdPos(i)) & vbTab & iScopusYear(iAAlinkScopusIdPos(i)))
            End If
        Next i
        objOutfile.Close()
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Resolves each link's positions to the actual author ID and Scopus ID, writing rows in iIndex
    ''' order.
    ''' </summary>
    Private Sub CareersSaveAuthorScopusIDs(ByRef iAuthorID() As Int64, ByRef iScopusID() As Int64, ByRef iAAlinkAuthorIdPos() As Integer, ByRef iAAlinkScopusIdPos() As Integer, ByRef iIndex() As Integer, ByVal iAAlinkCount As Integer, ByRef sSaveFile As String)
        Dim objOutfile As New System.IO.StreamWriter(sSaveFile)
        objOutfile.WriteLine("AuthorId" & vbTab & "ScopusId")
        Dim i As Integer
        For i = 1 To iAAlinkCount
            objOutfile.WriteLine(iAuthorID(iAAlinkAuthorIdPos(iIndex(i))) & vbTab & iScopusID(iAAlinkScopusIdPos(iIndex(i))))
        Next i
        objOutfile.Close()
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Writes the same links as raw positions. Position p corresponds to data row p of the author
    ''' and paper files, because those files are written in position order.
    ''' </summary>
    Private Sub CareersSaveAuthorScopusLinks(ByRef iAAlinkAuthorIdPos() As Integer, ByRef iAAlinkScopusIdPos() As Integer, ByRef iIndex() As Integer, ByVal iAAlinkCount As Integer, ByRef sSaveFile As String)
        Dim objOutfile As New System.IO.StreamWriter(sSaveFile)
        objOutfile.WriteLine("AuthorPos" & vbTab & "ScopusPos")
        Dim i As Integer
        For i = 1 To iAAlinkCount
            objOutfile.WriteLine(iAAlinkAuthorIdPos(iIndex(i)) & vbTab & iAAlinkScopusIdPos(iIndex(i)))
        Next i
        objOutfile.Close()
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Rows come out in position order 1..count; an unused field slot is written as 0.
    ''' </summary>
    Private Sub CareersSaveScopusIDs(ByRef iScopusIDYear() As Integer, ByRef iScopusID() As Int64, ByRef iScopusIDFieldIDs(,) As Integer, ByVal iScopusIDCount As Integer, ByRef sSaveFile As String)
        Dim objOutfile As New System.IO.StreamWriter(sSaveFile)
        objOutfile.WriteLine("ScopusID" & vbTab & "Year" & vbTab & "Field1" & vbTab & "Field2" & vbTab & "Field3" & vbTab & "Field4")
        Dim i As Integer
        For i = 1 To iScopusIDCount
            objOutfile.WriteLine(iScopusID(i) & vbTab & iScopusIDYear(i) & vbTab & iScopusIDFieldIDs(0, i) & vbTab & iScopusIDFieldIDs(1, i) & vbTab & iScopusIDFieldIDs(2, i) & vbTab & iScopusIDFieldIDs(3, i))
        Next i
        objOutfile.Close()
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Data row p is the author at position p, which matches the AuthorPos values in the link file.
    ''' </summary>
    Private Sub CareersSaveAuthorList(ByRef iAuthorID() As Int64, ByRef iAuthorIDScopusIdCount() As Integer, ByRef sAuthorFirstName() As String, ByRef sAuthorCountry() As String, ByVal iAuthorIDCount As Integer, ByRef sSaveFile As String)
        Dim objOutfile As New System.IO.StreamWriter(sSaveFile)
        objOutfile.WriteLine("AuthorID" & vbTab & "Articles" & vbTab & "FirstName" & vbTab & "Country")
        Dim i As Integer
        For i = 1 To iAuthorIDCount
            objOutfile.WriteLine(iAuthorID(i) & vbTab & iAuthorIDScopusIdCount(i) & vbTab & sAuthorFirstName(i) & vbTab & sAuthorCountry(i))
        Next i
        objOutfile.Close()
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Same as CareersSaveAuthorList plus a first-publication year from the caller's array, which
    ''' must be indexed by the same author positions.
    ''' </summary>
    Private Sub CareersSaveAuthorListWithYear(ByRef iAuthorID() As Int64, ByRef iAuthorIDScopusIdCount() As Integer, ByRef sAuthorFirstName() As String, ByRef sAuthorCountry() As String, ByRef iAuthorFirstPublicationYear() As Integer, ByVal iAuthorIDCount As Integer, ByRef sSaveFile As String)
        Dim objOutfile As New System.IO.StreamWriter(sSaveFile)
        objOutfile.WriteLine("AuthorID" & vbTab & "Articles" & vbTab & "FirstName" & vbTab & "Country" & vbTab & "FirstPubYear")
        Dim i As Integer
        For i = 1 To iAuthorIDCount
            objOutfile.WriteLine(iAuthorID(i) & vbTab & iAuthorIDScopusIdCount(i) & vbTab & sAuthorFirstName(i) & vbTab & sAuthorCountry(i) & vbTab & iAuthorFirstPublicationYear(i))
        Next i
        objOutfile.Close()
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Processes this folder's matching files first, then recurses into each subdirectory. The
    ''' traversal is depth-first, and every file in the tree adds to one shared set of arrays and
    ''' counts.
    ''' </summary>
    Private Sub ListPapersByAuthorsFolderAndSubfolders(ByRef sScopusFolder As String, ByVal iScopusIDCol As Integer, ByVal iAuthorIDCol As Integer, ByVal iAuthorFirstNameCol As Integer, ByVal iAuthorAffiliationCountryCol As Integer, ByVal iDateCol As Integer, ByVal iQueryCol As Integer, ByVal bFirstAuthorsOnly As Boolean, ByRef iAuthorID() As Int64, ByRef iAuthorIDLessPtr() As Integer, ByRef iAuthorIDMorePtr() As Integer, ByRef iAuthorIDCount As Integer, ByRef iAuthorIDScopusIdCount() As Integer, ByRef sAuthorFirstName() As String, ByRef sAuthorCountry() As String, ByRef iAuthorsMax As Integer, ByRef iScopusID() As Int64, ByRef iScopusIDLessPtr() As Integer, ByRef iScopusIDMorePtr() As Integer, ByRef iScopusIDYear() As Integer, ByRef iScopusIDFieldIDs(,) As Integer, ByRef iScopusIDCount As Integer, ByRef iScopusIdMax As Integer, ByRef iAAlinkAuthorIdPos() As Integer, ByRef iAAlinkScopusIdPos() As Integer, ByRef iAAlinkCount As Integer, ByRef iAAlinkMax As Integer, ByRef frmSearch As Search)

        Dim sInputFiles() As String = System.IO.Directory.GetFiles(sScopusFolder, "*ScopusResults.txt")
        If UBound(sInputFiles) >= 0 Then
            Dim i As Integer
            For i = 0 To UBound(sInputFiles)
                ' The progress text is set before the counter is incremented and before the file
                ' is read.
                frmSearch.Text = g_FolderCounter & " folders, " & g_StepCounter & " files, " & iAuthorIDCount & " authors: " & s_FileNameOfFile(sInputFiles(i))
                g_StepCounter += 1
                Application.DoEvents()

                ListPapersByAuthors(sInputFiles(i), iScopusIDCol, iAuthorIDCol, iAuthorFirstNameCol, iAuthorAffiliationCountryCol, iDateCol, iQueryCol, bFirstAuthorsOnly, _
                                    iAuthorID, iAuthorIDLessPtr, iAuthorIDMorePtr, iAuthorIDCount, iAuthorIDScopusIdCount, sAuthorFirstName, sAuthorCountry, iAuthorsMax, _
                                    iScopusID, iScopusIDLessPtr, iScopusIDMorePtr, iScopusIDYear, iScopusIDFieldIDs, iScopusIDCount, iScopusIdMax, _
                                    iAAlinkAuthorIdPos, iAAlinkScopusIdPos, iAAlinkCount, iAAlinkMax, frmSearch)
            Next i
            ' Incremented only when this folder contained matching files.
            g_FolderCounter += 1
        End If

        ' Recursion ends at folders that have no subdirectories.
        Dim sDirectories() As String = System.IO.Directory.GetDirectories(sScopusFolder, "*.*")
        If UBound(sDirectories) >= 0 Then
            Dim i As Integer
            For i = 0 To UBound(sDirectories)
                ListPapersByAuthorsFolderAndSubfolders(sDirectories(i), iScopusIDCol, iAuthorIDCol, iAuthorFirstNameCol, iAuthorAffiliationCountryCol, iDateCol, iQueryCol, bFirstAuthorsOnly, _
                                                       iAuthorID, iAuthorIDLessPtr, iAuthorIDMorePtr, iAuthorIDCount, iAuthorIDScopusIdCount, sAuthorFirstName, sAuthorCountry, iAuthorsMax, _
                                                        iScopusID, iScopusIDLessPtr, iScopusIDMorePtr, iScopusIDYear, iScopusIDFieldIDs, iScopusIDCount, iScopusIdMax, iAAlinkAuthorIdPos, iAAlinkScopusIdPos, iAAlinkCount, iAAlinkMax, frmSearch)
            Next i
        End If
    End Sub

    ''' <summary>
    ''' Reads one export, skipping its header, and adds each usable row's paper, authors and links
    ''' to the shared tables. A row counts only if it reaches iQueryCol and has non-empty author ID,
    ''' first name and country fields. Those three fields must also split on | into the same number
    ''' of entries, so that entry i of each list describes the same author.
    ''' </summary>
    Private Sub ListPapersByAuthors(ByRef sInputScopusFile As String, ByVal iScopusIDCol As Integer, ByVal iAuthorIDCol As Integer, ByVal iAuthorFirstNameCol As Integer, ByVal iAuthorAffiliationCountryCol As Integer, ByVal iDateCol As Integer, ByVal iQueryCol As Integer, ByVal bFirstAuthorsOnly As Boolean, ByRef iAuthorID() As Int64, ByRef iAuthorIDLessPtr() As Integer, ByRef iAuthorIDMorePtr() As Integer, ByRef iAuthorIDCount As Integer, ByRef iAuthorIDScopusIdCount() As Integer, ByRef sAuthorFirstName() As String, ByRef sAuthorCountry() As String, ByRef iAuthorsMax As Integer, ByRef iScopusID() As Int64, ByRef iScopusIDLessPtr() As Integer, ByRef iScopusIDMorePtr() As Integer, ByRef iScopusIDYear() As Integer, ByRef iScopusIDFieldIDs(,) As Integer, ByRef iScopusIDCount As Integer, ByRef iScopusMax As Integer, ByRef iAAlinkAuthorIdPos() As Integer, ByRef iAAlinkScopusIdPos() As Integer, ByRef iAAlinkCount As Integer, ByRef iAAlinkMax As Integer, ByRef frmSearch As Search)
        ' Extract publications and their authors

        Using objInfile As New System.IO.StreamReader(sInputScopusFile)
        Dim sLine As String = objInfile.ReadLine ' skip header
        ' Reads the first data row only if a header line existed, so an empty file leaves sLine as
        ' Nothing and skips the loop.
        If Not sLine Is Nothing Then sLine = objInfile.ReadLine
        Dim i, k As Integer
        ' Scratch buffer for the current row's numeric author IDs. It is reused across rows and
        ' replaced by a larger one when a row lists more than 1001 authors.
        Dim iAuthorSeqId(1000) As Int64
        Dim bRepeatAuthor As Boolean = False
        Dim sFields() As String
        Dim sAuthorAffiliationCountries() As String
        Dim sAuthorIDs() As String
        Dim sAuthorFirstNames() As String
        Dim iThisAuthor As Integer
        Dim iThisAuthorsScopusID As Integer
        Do While Not sLine Is Nothing
            sFields = sLine.Split(CChar(vbTab))
            If UBound(sFields) >= iQueryCol Then
                If Not sFields(iAuthorFirstNameCol) = "" AndAlso Not sFields(iAuthorIDCol) = "" AndAlso Not sFields(iAuthorAffiliationCountryCol) = "" Then
                    sAuthorAffiliationCountries = sFields(iAuthorAffiliationCountryCol).Split("|"c)
                    sAuthorIDs = sFields(iAuthorIDCol).Split("|"c)
                    sAuthorFirstNames = sFields(iAuthorFirstNameCol).Split("|"c)
                    If UBound(sAuthorAffiliationCountries) = UBound(sAuthorIDs) AndAlso UBound(sAuthorAffiliationCountries) = UBound(sAuthorFirstNames) Then
                        Dim iSeqId As Int64
                        Try
                            ' Val reads the leading number of the text after the first 10
                            ' characters. A value of 10 characters or fewer gives 0 (a throw on a
                            ' shorter value is caught), and such rows are skipped.
                            iSeqId = CLng(Val(sFields(iScopusIDCol).Substring(10)))
                        Catch
                            iSeqId = 0
                        End Try
                        If iSeqId > 0 Then

                            ' Capacity is checked before the lookup because a new ID is stored at
                            ' position count+1 and the array bound is max. Example: count 1000000
                            ' equal to max doubles max to 2000000, and the new size flows back
                            ' through the ByRef parameter.
                            If iScopusIDCount = iScopusMax Then
                                iScopusMax = iScopusMax * 2
                                ReDim Preserve iScopusID(iScopusMax)
                                ReDim Preserve iScopusIDLessPtr(iScopusMax)
                                ReDim Preserve iScopusIDMorePtr(iScopusMax)
                                ReDim Preserve iScopusIDYear(iScopusMax)
                                ReDim Preserve iScopusIDFieldIDs(3, iScopusMax)
                            End If
                            ' The code treats a returned position equal to the updated count as a
                            ' newly added paper; the test below relies on this.
                            iThisAuthorsScopusID = i_GetTriePositionForInt64(iSeqId, iScopusID, iScopusIDLessPtr, iScopusIDMorePtr, iScopusIDCount, 0)
                            Dim iFieldID As Integer
                            Try
                                ' The field ID is the number in the four characters at offset 9 of
                                ' the query column. A shorter value throws and gives 0, which adds
                                ' no field.
                                iFieldID = CInt(Val(sFields(iQueryCol).Substring(9, 4)))
                            Catch
                                iFieldID = 0
                            End Try
                            If iFieldID > 0 Then
                                ' Fills the first empty slot of four unless the ID is already
                                ' present, and a fifth distinct ID is dropped. Example: slots
                                ' 12,0,0,0 receiving 30 become 12,30,0,0, while receiving 12 again
                                ' changes nothing. This also runs for repeat sightings, so one
                                ' paper found under several queries gathers all their field IDs.
                                For k = 0 To 3
                                    If iScopusIDFieldIDs(k, iThisAuthorsScopusID) = iFieldID Then Exit For
                                    If iScopusIDFieldIDs(k, iThisAuthorsScopusID) = 0 Then
                                        iScopusIDFieldIDs(k, iThisAuthorsScopusID) = iFieldID
                                        Exit For
                                    End If
                                Next k
                            End If
                            ' Year, authors and links are recorded only the first time a paper is
                            ' seen, so duplicates across queries or files never double-count
                            ' authors.
                            If iThisAuthorsScopusID = iScopusIDCount Then
                                iScopusIDYear(iThisAuthorsScopusID) = i_YearofScopusDate(sFields(iDateCol))
                                ' Ensures room for every author of the row before any insert. With
                                ' UBound 4 (five authors) and max 1000000, a count of 999996
                                ' triggers doubling. A count of 999995 still fits, ending exactly
                                ' at 1000000.
                                If iAuthorIDCount >= iAuthorsMax - UBound(sAuthorIDs) Then
                                    iAuthorsMax = iAuthorsMax * 2
                                    ReDim Preserve iAuthorID(iAuthorsMax)
                                    ReDim Preserve iAuthorIDLessPtr(iAuthorsMax)
                                    ReDim Preserve iAuthorIDMorePtr(iAuthorsMax)
                                    ReDim Preserve iAuthorIDScopusIdCount(iAuthorsMax)
                                    ReDim Preserve sAuthorFirstName(iAuthorsMax)
                                    ReDim Preserve sAuthorCountry(iAuthorsMax)
                                End If
                                ' Same headroom rule applied to the link arrays.
                                If iAAlinkCount >= iAAlinkMax - UBound(sAuthorIDs) Then
                                    iAAlinkMax = iAAlinkMax * 2
                                    ReDim Preserve iAAlinkAuthorIdPos(iAAlinkMax)
                                    ReDim Preserve iAAlinkScopusIdPos(iAAlinkMax)
                                End If

                                ' ReDim without Preserve is enough here because the buffer is
                                ' refilled immediately afterwards.
                                If UBound(sAuthorIDs) > UBound(iAuthorSeqId) Then ReDim iAuthorSeqId(UBound(sAuthorIDs))
                                For i = 0 To UBound(sAuthorIDs)
                                    ' Val takes the leading number of each author ID; text without
                                    ' one gives 0, which is still looked up as an author.
                                    iAuthorSeqId(i) = CLng(Val(sAuthorIDs(i)))
                                Next i

                                ' Reset for each paper; entry 0 is never treated as a repeat.
                                bRepeatAuthor = False
                                For i = 0 To UBound(sAuthorIDs)
                                    ' With bFirstAuthorsOnly, only the first listed author of each
                                    ' paper is linked.
                                    If bFirstAuthorsOnly AndAlso i > 0 Then
                                        Exit For
                                    ElseIf i > 0 Then
                                        bRepeatAuthor = False
                                        ' A linear scan of earlier entries stops an author listed
                                        ' twice on one paper from being linked or counted twice.
                                        ' The cost is quadratic in the paper's author count.
                                        For k = 0 To i - 1
                                            If iAuthorSeqId(i) = iAuthorSeqId(k) Then
                                                bRepeatAuthor = True
                                                Exit For
                                            End If
                                        Next k
                                    End If
                                    If Not bRepeatAuthor Then
                                        iThisAuthor = i_GetTriePositionForInt64(iAuthorSeqId(i), iAuthorID, iAuthorIDLessPtr, iAuthorIDMorePtr, iAuthorIDCount, 0)
                                        iAAlinkCount += 1
                                        iAAlinkAuthorIdPos(iAAlinkCount) = iThisAuthor
                                        iAAlinkScopusIdPos(iAAlinkCount) = iThisAuthorsScopusID
                                        iAuthorIDScopusIdCount(iThisAuthor) += 1

                                        ' A new author takes its name and country from this row. A
                                        ' known author keeps the longer first name and replaces a
                                        ' stored country shorter than three characters. Example: a
                                        ' stored J followed by John becomes John.
                                        If iThisAuthor = iAuthorIDCount Then
                                            sAuthorFirstName(iThisAuthor) = sAuthorFirstNames(i)
                                            sAuthorCountry(iThisAuthor) = sAuthorAffiliationCountries(i)
                                        Else
                                            If sAuthorFirstName(iThisAuthor).Length < sAuthorFirstNames(i).Length Then sAuthorFirstName(iThisAuthor) = sAuthorFirstNames(i)
                                            If sAuthorCountry(iThisAuthor).Length < 3 Then sAuthorCountry(iThisAuthor) = sAuthorAffiliationCountries(i)
                                        End If

                                    End If
                                Next i
                            End If
                        End If

                    End If
                End If
            End If
            ' Reading continues until ReadLine returns Nothing at end of file.
            sLine = objInfile.ReadLine
        Loop

        objInfile.Close()
        End Using

    End Sub

    ''' <summary>
    ''' Collects per-author article counts, a fractional count and optional descriptive columns from
    ''' one file or from every .txt file in its folder, then writes one row per author. A negative
    ''' column index turns that column off: its array is never allocated, and its header and values
    ''' are never written.
    ''' </summary>
    Public Function i_ListAuthorInformation( _
            ByRef sInputScopusFile As String, _
            ByVal bRepeatForAllFiles As Boolean, _
            ByVal iAuthorIDCol As Integer, _
            ByVal iAuthorLastNameCol As Integer, _
            ByVal iAuthorFirstNameCol As Integer, _
            ByVal iAuthorAffiliationIDCol As Integer, _
            ByVal iAuthorAffiliationNameCol As Integer, _
            ByVal iAuthorAffiliationCountryCol As Integer, _
            ByRef sSaveFile As String, _
            ByRef frmSearch As Search _
            ) As Integer

        If iAuthorIDCol < 0 Then Return 0

        ' Author IDs are kept as strings here, unlike the Int64 keys used by the careers routines.
        Dim iMaxAuthors As Integer = 1000000
        Dim iAuthorID(iMaxAuthors) As String
        Dim iAuthorIDLessPtr(iMaxAuthors) As Integer
        Dim iAuthorIDMorePtr(iMaxAuthors) As Integer
        Dim iAuthorIDCount As Integer
        Dim iAuthorArticleCount(iMaxAuthors) As Integer
        Dim iAuthorIDFract(iMaxAuthors) As Double
        Dim sAuthorLastName() As String
        If iAuthorLastNameCol >= 0 Then ReDim sAuthorLastName(iMaxAuthors)
        Dim sAuthorFirstName() As String
        If iAuthorFirstNameCol >= 0 Then ReDim sAuthorFirstName(iMaxAuthors)
        Dim sAuthorAffiliationID() As String
        If iAuthorAffiliationIDCol >= 0 Then ReDim sAuthorAffiliationID(iMaxAuthors)
        Dim sAuthorAffiliationName() As String
        If iAuthorAffiliationNameCol >= 0 Then ReDim sAuthorAffiliationName(iMaxAuthors)
        Dim sAuthorCountry() As String
        If iAuthorAffiliationCountryCol >= 0 Then ReDim sAuthorCountry(iMaxAuthors)

        Dim k As Integer
        Dim sInputFiles() As String = System.IO.Directory.GetFiles(s_FolderOfFile(sInputScopusFile), "*.txt")
        If bRepeatForAllFiles Then
            For k = 0 To UBound(sInputFiles)
                ' Here the title is updated after each file is read, whereas the careers routines
                ' set it before reading.
                ListAuthorInformationFile(sInputFiles(k), iAuthorIDCol, iAuthorLastNameCol, iAuthorFirstNameCol, iAuthorAffiliationIDCol, iAuthorAffiliationNameCol, iAuthorAffiliationCountryCol, iAuthorID, iAuthorIDLessPtr, iAuthorIDMorePtr, iAuthorArticleCount, iAuthorIDFract, iAuthorIDCount, iMaxAuthors, sAuthorLastName, sAuthorFirstName, sAuthorAffiliationName, sAuthorCountry, sAuthorAffiliationID, frmSearch)
                frmSearch.Text = sInputFiles(k)
                Application.DoEvents()
            Next k
        Else
            ListAuthorInformationFile(sInputScopusFile, iAuthorIDCol, iAuthorLastNameCol, iAuthorFirstNameCol, iAuthorAffiliationIDCol, iAuthorAffiliationNameCol, iAuthorAffiliationCountryCol, iAuthorID, iAuthorIDLessPtr, iAuthorIDMorePtr, iAuthorArticleCount, iAuthorIDFract, iAuthorIDCount, iMaxAuthors, sAuthorLastName, sAuthorFirstName, sAuthorAffiliationName, sAuthorCountry, sAuthorAffiliationID, frmSearch)
            frmSearch.Text = sInputScopusFile
            Application.DoEvents()
        End If

        ' The header adds the optional columns in the same order and under the same tests as each
        ' data row, which keeps the columns aligned.
        Dim objOutfile As New System.IO.StreamWriter(sSaveFile)
        objOutfile.Write("AuthorID" & vbTab & "Count" & vbTab & "Fractional")
        If Not iAuthorLastNameCol < 0 Then objOutfile.Write(vbTab & "LastName")
        If Not iAuthorFirstNameCol < 0 Then objOutfile.Write(vbTab & "FirstName")
        If Not iAuthorAffiliationIDCol < 0 Then objOutfile.Write(vbTab & "AffiliationID")
        If Not iAuthorAffiliationNameCol < 0 Then objOutfile.Write(vbTab & "Affiliation")
        If Not iAuthorAffiliationCountryCol < 0 Then objOutfile.Write(vbTab & "Country")
        objOutfile.WriteLine()
        For k = 1 To iAuthorIDCount
            ' The fractional count is printed with three decimals, so 1.5 becomes 1.500 in the
            ' current culture's number format.
            objOutfile.Write(iAuthorID(k) & vbTab & iAuthorArticleCount(k) & vbTab & Format(iAuthorIDFract(k), "0.000"))
            If Not iAuthorLastNameCol < 0 Then objOutfile.Write(vbTab & sAuthorLastName(k))
            If Not iAuthorFirstNameCol < 0 Then objOutfile.Write(vbTab & sAuthorFirstName(k))
            If Not iAuthorAffiliationIDCol < 0 Then objOutfile.Write(vbTab & sAuthorAffiliationID(k))
            If Not iAuthorAffiliationNameCol < 0 Then objOutfile.Write(vbTab & sAuthorAffiliationName(k))
            If Not iAuthorAffiliationCountryCol < 0 Then objOutfile.Write(vbTab & sAuthorCountry(k))
            objOutfile.WriteLine()
        Next k
        objOutfile.Close()

        ' Returns the number of distinct author IDs, counted across all processed files.
        Return iAuthorIDCount
    End Function
End Module
