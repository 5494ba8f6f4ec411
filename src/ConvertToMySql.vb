''' <summary>
''' Holds the in-memory lookup lists for journals, ISSNs, journal fields, authors, institutions and
''' Scopus ids. It writes ten table files plus load commands for each converted folder. The lists
''' are instance fields, so one instance carries its ids across every folder it converts.
''' </summary>
Public Class ConvertToMySql

    'database types
    Public igDatabaseTypeMySql As Int32 = 1
    Public igDatabaseTypeSQLite As Int32 = 2

    'flags for different file types
    Public bgTabDelimited As Boolean = True

    'Dimensions for the Institution Lookup Table
    Private igInstitutionMax As Int32 = 10000
    ''' <summary>
    ''' Each lookup list uses positions 1 to its count. The Less and More pointer arrays are passed
    ''' to the Trie routines together with it and have to be resized with it. The Max value is the
    ''' current upper bound, and it doubles when the count reaches it, always before the call that
    ''' may add one entry.
    ''' </summary>
    Private igInstitutionId(igInstitutionMax) As Int32
    Private igInstitutionIdLessPtr(igInstitutionMax) As Int32
    Private igInstitutionIdMorePtr(igInstitutionMax) As Int32
    Private igInstitutionIdCount As Int32

    'Dimensions for the author id Lookup Table
    Private igAuthorMax As Int32 = 10000000
    Private igAuthorId(igAuthorMax) As Int64
    Private igAuthorIdLessPtr(igAuthorMax) As Int32
    Private igAuthorIdMorePtr(igAuthorMax) As Int32
    Private igAuthorIdCount As Int32

    'Dimensions for the Scopus id Lookup Table
    Private igScopusIdMax As Int32 = 10000000
    Private igScopusId(igScopusIdMax) As Int64
    Private igScopusIdLessPtr(igScopusIdMax) As Int32
    Private igScopusIdMorePtr(igScopusIdMax) As Int32
    Private igScopusIdCount As Int32

    'Dimensions for the journal Lookup Table
    Private igJournalMax As Int32 = 100000
    ''' <summary>
    ''' sgJournalName and igJournalId are parallel: igJournalId(i) is the journal id for the name at
    ''' position i, and several names can share one id. igJournalNameCount counts names, while
    ''' igJournalIdCount is the highest id handed out.
    ''' </summary>
    Private sgJournalName(igJournalMax) As String
    Private igJournalId(igJournalMax) As Int32
    Private igJournalNameLessPtr(igJournalMax) As Int32
    Private igJournalNameMorePtr(igJournalMax) As Int32
    Private igJournalNameCount As Int32
    Private igJournalIdCount As Int32

    'Dimensions for the journal issn Lookup Table
    Private igIssnMax As Int32 = 100000
    ''' <summary>
    ''' sgIssn and igIssnJournalId are parallel, mapping each ISSN to its journal id. Lookups from
    ''' article data use upper case.
    ''' </summary>
    Private sgIssn(igIssnMax) As String
    Private igIssnJournalId(igIssnMax) As Int32
    Private igIssnLessPtr(igIssnMax) As Int32
    Private igIssnMorePtr(igIssnMax) As Int32
    Private igIssnCount As Int32

    'Dimensions for the journal field sorted list
    Private igJournalFieldMax As Int32 = 300000
    ''' <summary>
    ''' Entries are "journalid_field" keys such as "42_1203", one for each journal and field pair
    ''' already written.
    ''' </summary>
    Private sgJournalField(igJournalFieldMax) As String
    Private igJournalFieldLessPtr(igJournalFieldMax) As Int32
    Private igJournaFieldMorePtr(igJournalFieldMax) As Int32
    Private igJournalFieldCount As Int32

    'sql file length headers
    Private igJournalNameLengthMax As Int32 = 600
    Private igDoiLengthMax As Int32 = 500
    Private igPagesLengthMax As Int32 = 100
    Private igTitleLengthMax As Int32 = 2000
    Private igFirstNameLengthMax As Int32 = 50
    Private igLastNameLengthMax As Int32 = 50
    Private igUniNameLengthMax As Int32 = 400
    Private igCountryNameLengthMax As Int32 = 200
    Private igKeywordLengthMax As Int32 = 200 'probably 132 at most
    ''' <summary>
    ''' The issn column is written as VARCHAR(8) literally, so changing this cap alters only which
    ''' ISSNs are kept.
    ''' </summary>
    Private igIssnLengthMax As Int32 = 8


    'flag for SQL write messages or just data
    Private bgSaveAsSQL As Boolean = False

    '*******************************************************************************
    'ConvertScopusApiFoldersAndSubFoldersToMySQL
    '
    'Any index file that is given is loaded first if it exists.
    'After all the folders are converted, the indexes are saved to the same names.
    'Converts the start folder first and then, if requested, each subfolder using a recursive call.
    'Converts headers of the scopus files to the relevant structure for the database.
    'Calls ConvertScopusApiFolderToSQL
    Public Sub ConvertScopusApiFoldersAndSubFoldersToMySQL(ByRef sJournalFile As String,
                                                           ByRef sIssnFile As String,
                                                           ByRef sJournalFieldFile As String,
                                                           ByRef sAuthorFile As String,
                                                           ByRef sInstitutionFile As String,
                                                           ByRef sAboutFile As String,
                                                           ByRef sSourceFolder As String,
                                                           ByVal bIncludeSubfolders As Boolean,
                                                           ByVal bEraseAbstract As Boolean,
                                                           ByVal bCleanAbstract As Boolean,
                                                           ByVal iDataYear As Int32,
                                                           ByVal iDatabaseType As Int32,
                                                           ByVal sBaseSaveFilename As String,
                                                           ByRef sImportFileFolder As String,
                                                           ByRef frmSearch As Search)

        ' Each index file is loaded only when its name is given. The recursive calls below pass
        ' Nothing, so only the outermost call loads and saves the indexes and appends to the About
        ' file, while subfolders share the lists held in memory. Loading comes before any
        ' conversion so that new ids continue from the saved ones.
        If bEraseAbstract = True Then bCleanAbstract = False       'If the abstract is being erased, no need to remove the header sections
        If sJournalFile IsNot Nothing Then LoadJournalInfo(sJournalFile)
        If sIssnFile IsNot Nothing Then LoadIssnInfo(sIssnFile)
        If sJournalFieldFile IsNot Nothing Then LoadJournalFieldInfo(sJournalFieldFile)
        If sAuthorFile IsNot Nothing Then LoadAuthorInfo(sAuthorFile)
        If sInstitutionFile IsNot Nothing Then LoadInstitutionInfo(sInstitutionFile)

        'Convert the root folder first
        ConvertScopusApiFolderToSQL(sSourceFolder, bEraseAbstract, bCleanAbstract, iDataYear, iDatabaseType, sBaseSaveFilename, sImportFileFolder, Nothing, frmSearch)

        'Step through each subfolder converting any Scopus API files there using a recursive call to this subroutine
        If bIncludeSubfolders Then
            ' Each subfolder's output base is this base plus "_ " and the subfolder's final name.
            ' Example: base C:\out\run and subfolder ...\2016 give C:\out\run_ 2016, and deeper
            ' levels keep appending. No shared script writer is passed, so every folder gets its
            ' own load script.
            Dim sSubFolders() As String = System.IO.Directory.GetDirectories(sSourceFolder)
            ' UBound of an empty array is -1, so a folder without subfolders skips the loop.
            Dim iTopSubfolder As Int32 = UBound(sSubFolders)
            For iSubFolderCounter As Int32 = 0 To iTopSubfolder
                ConvertScopusApiFoldersAndSubFoldersToMySQL(Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, sSubFolders(iSubFolderCounter), bIncludeSubfolders, bEraseAbstract, bCleanAbstract, iDataYear, iDatabaseType, sBaseSaveFilename & "_ " & s_FolderFinalOfDirectory(sSubFolders(iSubFolderCounter)), sImportFileFolder, frmSearch)
            Next
        End If

        ' Saves run only after the whole tree has been converted. If conversion throws, the index
        ' files stay as they were, while table files already written may hold the new ids.
        If sJournalFile IsNot Nothing Then SaveJournalInfo(sJournalFile)
        If sIssnFile IsNot Nothing Then SaveIssnInfo(sIssnFile)
        If sJournalFieldFile IsNot Nothing Then SaveJournalFieldInfo(sJournalFieldFile)
        If sAuthorFile IsNot Nothing Then SaveAuthorInfo(sAuthorFile)
        If sInstitutionFile IsNot Nothing Then SaveInstitutionInfo(sInstitutionFile)

        ' WriteAllText with True appends, so the About file gains one line per run.
        If sAboutFile IsNot Nothing Then My.Computer.FileSystem.WriteAllText(sAboutFile, sSourceFolder & " Include_Subfolders:" & bIncludeSubfolders & vbCrLf, True)

    End Sub

    '*******************************************************************************
    'LoadOrSaveAllIndexes
    '
    'Load or save all the mysql_index_*.txt files in the save folder
    Private Sub LoadOrSaveAllIndexes(ByRef sSourceFolder As String,
                         ByVal bIncludeSubfolders As Boolean,
                         ByRef sSaveFolder As String,
                         ByVal bSaveIndexes As Boolean)

        ' File names are fixed under sSaveFolder, so loads and saves have to use the same folder.
        ' The About line is written only when saving and is appended each time.
        Dim sJournalFile As String = sSaveFolder & "\mysql_index_journals.txt"
        Dim sIssnFile As String = sSaveFolder & "\mysql_index_Issns.txt"
        Dim sJournalFieldFile As String = sSaveFolder & "\mysql_index_journalfields.txt"
        Dim sInstitutionFile As String = sSaveFolder & "\mysql_index_institutions.txt"
        Dim sAuthorFile As String = sSaveFolder & "\mysql_index_authors.txt"
        Dim sAboutFile As String = sSaveFolder & "\mysql_index_About.txt"

        If bSaveIndexes = True Then
            SaveJournalInfo(sJournalFile)
            SaveIssnInfo(sIssnFile)
            SaveJournalFieldInfo(sJournalFieldFile)
            SaveAuthorInfo(sAuthorFile)
            SaveInstitutionInfo(sInstitutionFile)
            My.Computer.FileSystem.WriteAllText(sAboutFile, sSourceFolder & " Include_Subfolders:" & bIncludeSubfolders & vbCrLf, True)
        Else
            ' LoadJournalInfo ends the program if journal names are already held, so load mode is
            ' for a fresh instance once the journal file exists.
            LoadJournalInfo(sJournalFile)
            LoadIssnInfo(sIssnFile)
            LoadJournalFieldInfo(sJournalFieldFile)
            LoadAuthorInfo(sAuthorFile)
            LoadInstitutionInfo(sInstitutionFile)
        End If

    End Sub

    '*******************************************************************************
    'CreateAllTables
    '
    'Create the table headers
    Private Sub CreateAllTables(ByRef swSql As System.IO.StreamWriter, ByVal iDatabaseType As Int32)


        ' Forces SQL mode so that the header writers emit CREATE TABLE text rather than
        ' column-name lines. False is passed so that no LOCK TABLES line lands in the load script,
        ' and the caller's mode is restored afterwards.
        Dim bSaveAsSQL As Boolean = bgSaveAsSQL
        bgSaveAsSQL = True

        'Create the table creation CSV files - This writes to file the SQL creation statements for the accompanying CSV files
        WriteJournalSqlHeaders(swSql, iDatabaseType, False)
        ' The order follows the foreign keys. Journals come before articles, articles and authors
        ' before author_article, institutions before institution_article, and journals before
        ' journal_field and issn.
        WriteArticleSqlHeaders(swSql, iDatabaseType, False)
        WriteAuthorSqlHeaders(swSql, iDatabaseType, False)
        WriteAuthorArticleSqlHeaders(swSql, iDatabaseType, False)
        WriteInstitutionSqlHeaders(swSql, iDatabaseType, False)
        WriteInstitutionArticleSqlHeaders(swSql, iDatabaseType, False)
        WriteKeywordArticleSqlHeaders(swSql, iDatabaseType, False)
        WriteJournalFieldSqlHeaders(swSql, iDatabaseType, False)
        WriteIssnSqlHeaders(swSql, iDatabaseType, False)
        WriteYearCitesSqlHeaders(swSql, iDatabaseType, False)

        bgSaveAsSQL = bSaveAsSQL

    End Sub

    '*******************************************************************************
    'ConvertScopusApiFolderStructureToSQL
    '
    'Attempt to load the index files in the save folder.
    'Create a load file for all the tables.
    'Create all the tables
    'Scans subfolders of sScopusApiFolder for a Scopus subfolder holding API scopus datafiles.
    'sSaveFolder = top directory to save to (using pattern Scopus XXXX)
    'Converts headers of the scopus files to the relevant structure for the database.
    Public Sub ConvertScopusApiFolderStructureToSQL(ByRef sScopusApiFolder As String,
                                                    ByVal iStartYear As Int32,
                                                    ByVal bEraseAbstract As Boolean,
                                                    ByVal bCleanAbstract As Boolean,
                                                    ByVal iDataYear As Int32,
                                                    ByVal iDatabaseType As Int32,
                                                    ByRef sDatabaseName As String,
                                                    ByRef sImportFileFolder As String,
                                                    ByRef sSaveFolder As String,
                                                    ByRef frmSearch As Search)

        'Attempt to load  the index files in the save folder (note as options we could create a new file instead of over writing existing ones)
        LoadOrSaveAllIndexes(sScopusApiFolder, True, sSaveFolder, False)

        'Create the sql load file and write the header lines
        Dim swLoadSql As New System.IO.StreamWriter(sSaveFolder & "\LOAD INFILE.sql")
        ' Expects sScopusApiFolder\<year folder>\Scopus\<data files>. One shared "LOAD INFILE.sql"
        ' is written in sSaveFolder, and each converted year folder appends its own transaction
        ' block to it. For SQLite no database lines are written.
        If iDatabaseType = igDatabaseTypeMySql Then swLoadSql.WriteLine("CREATE DATABASE IF NOT EXISTS " & sDatabaseName & ";")
        If iDatabaseType = igDatabaseTypeMySql Then swLoadSql.WriteLine("USE " & sDatabaseName & ";")
        ' Table definitions come once at the top of the script, before any import block.
        CreateAllTables(swLoadSql, iDatabaseType)        'Create the table definitions and headers

        'Find the subfolders with Scopus format
        Dim sScopusYearFolders() As String = System.IO.Directory.GetDirectories(sScopusApiFolder)
        Array.Sort(sScopusYearFolders)
        Dim sSaveFoldersWithData(UBound(sScopusYearFolders)) As String
        Dim sScopusFiles() As String
        Dim iTopFolder As Int32 = UBound(sScopusYearFolders)
        For iFolderCounter As Int32 = 0 To iTopFolder
            sScopusFiles = System.IO.Directory.GetDirectories(sScopusYearFolders(iFolderCounter))
            'should do error checks here for directory access
            If UBound(sScopusFiles) >= 0 Then
                ' Only the first subdirectory of each year folder is examined, and it has to be
                ' named Scopus.
                If s_FolderFinalOfDirectory(sScopusFiles(0)) = "Scopus" Then
                    ' iStartYear is matched as text anywhere in the year folder's name, so 2016
                    ' matches both "2016" and "2016-2017". Folders are skipped, in name order,
                    ' until the first match.
                    If iStartYear = 0 OrElse s_FolderPenultimateOfDirectory(sScopusFiles(0)).IndexOf(CStr(iStartYear)) >= 0 Then
                        ' Example: year folder "2016" gives the base sSaveFolder\Scopus 2016, so
                        ' the tables land in sSaveFolder as "Scopus 2016_1articles.txt" and so on.
                        sSaveFoldersWithData(iFolderCounter) = sSaveFolder & "\Scopus " & s_FolderPenultimateOfDirectory(sScopusFiles(0))
                        ConvertScopusApiFolderToSQL(sScopusFiles(0), bEraseAbstract, bCleanAbstract, iDataYear, iDatabaseType, sSaveFoldersWithData(iFolderCounter), sImportFileFolder, swLoadSql, frmSearch)
                        ' Once one folder matches, the filter is cleared so every later folder is
                        ' converted too. iStartYear is ByVal, so the caller's value is unchanged.
                        iStartYear = 0      'set back to default to process all remaining folders after the start folder for the first pass
                        ' Indexes are saved after each folder, so an interrupted run keeps the ids
                        ' already written to that folder's table files. Each save also moves the
                        ' earlier index files aside and appends a line to the About file.
                        LoadOrSaveAllIndexes(sScopusFiles(0), False, sSaveFolder, True)     'True to save as we have a new document in this process
                    End If
                End If
            End If
        Next

        'Save all the indexes after all files as each folder may add more data
        LoadOrSaveAllIndexes(sScopusApiFolder, True, sSaveFolder, True)

        swLoadSql.Close()

    End Sub

    '*******************************************************************************
    'LoadJournalInfo
    '
    'Load the current Journal index file
    Private Sub LoadJournalInfo(ByRef sJournalFile As String)

        ' Layout: a header line, then "journal_id<TAB>journal_name" rows. Rows with fewer than two
        ' columns are skipped. A missing file leaves the lists empty, so new ids start from 1.
        If System.IO.File.Exists(sJournalFile) = False Then Exit Sub 'jump out if file doesn't exist
        ' igJournalIdCount ends as the highest id read, not the number of rows, because several
        ' names can share one id. Example: rows with ids 3, 7, 7 and 5 leave it at 7, so the next
        ' new journal gets 8.
        igJournalIdCount = 0               'Reset this counter for loading the data in
        ' This check runs only after the file is found, so a missing file never triggers it. End
        ' stops the whole program, not just this load, so the journal list has to be empty before
        ' loading.
        If igJournalNameCount > 0 Then
            MsgBox("System error! " & igJournalNameCount & " should be 0 at start")
            End
        End If
        Dim srInputFile As New System.IO.StreamReader(sJournalFile)
        Dim sDataIn As String
        Dim sSplitData() As String

        'Header
        sDataIn = srInputFile.ReadLine
        'Read in the data a line at a time
        sDataIn = srInputFile.ReadLine
        Do Until sDataIn Is Nothing
            sSplitData = Split(sDataIn, vbTab)
            'add the name to the sorted list and update the id count
            If UBound(sSplitData) >= 1 Then
                If igJournalNameCount = igJournalMax Then
                    igJournalMax *= 2
                    ReDim Preserve sgJournalName(igJournalMax)
                    ReDim Preserve igJournalId(igJournalMax)
                    ReDim Preserve igJournalNameLessPtr(igJournalMax)
                    ReDim Preserve igJournalNameMorePtr(igJournalMax)
                End If
                Dim iPos As Int32 = Trie.i_GetTriePositionForString(sSplitData(1), sgJournalName, igJournalNameLessPtr, igJournalNameMorePtr, igJournalNameCount, False)
                ' Val reads leading digits, so a non-numeric id becomes 0, which i_JournalID
                ' treats as no id.
                igJournalId(iPos) = CInt(Val(sSplitData(0)))
                If igJournalId(iPos) > igJournalIdCount Then igJournalIdCount = igJournalId(iPos)
            End If
            sDataIn = srInputFile.ReadLine
        Loop

        srInputFile.Close()

    End Sub

    '*******************************************************************************
    'SaveJournalInfo
    '
    'Save the current Journal index file
    Private Sub SaveJournalInfo(ByRef sJournalFile As String)

        ' Rows are written by name position from 1 to the count, so one id can appear on several
        ' rows, one for each name alias. LoadJournalInfo reads this layout back. An existing file
        ' is passed to BackupMoveFileToNextFreeFilename before the new one is written.
        If System.IO.File.Exists(sJournalFile) = True Then
            BackupMoveFileToNextFreeFilename(sJournalFile, sJournalFile & ".bak")
        End If

        Dim swOutFile As New System.IO.StreamWriter(sJournalFile)

        'Header
        swOutFile.WriteLine("journal_id" & vbTab & "journal_name")
        'Write out the data a line at a time
        For iLoop As Int32 = 1 To igJournalNameCount
            swOutFile.WriteLine(igJournalId(iLoop) & vbTab & sgJournalName(iLoop))
        Next

        swOutFile.Close()

    End Sub

    '*******************************************************************************
    'i_JournalID
    '
    'Journal already exists return the id, else create a new id and assign arrays
    Private Function i_JournalID(ByRef sData() As String) As Int32

        ' Resolves a journal by its normalised name first, then by any of its ISSNs, and only then
        ' hands out a new id. The name is added to the list before its id is known. A newly added
        ' position holds 0, which the test below reads as no id yet.
        If igJournalNameCount = igJournalMax Then
            igJournalMax *= 2
            ReDim Preserve sgJournalName(igJournalMax)
            ReDim Preserve igJournalId(igJournalMax)
            ReDim Preserve igJournalNameLessPtr(igJournalMax)
            ReDim Preserve igJournalNameMorePtr(igJournalMax)
        End If
        Dim iOriginalJournalNamePos As Int32 = Trie.i_GetTriePositionForString(sData(WoSandScopus.igScopusApiPublicationCol), sgJournalName, igJournalNameLessPtr, igJournalNameMorePtr, igJournalNameCount, False)

        'Is the journal name already in the database?
        If igJournalId(iOriginalJournalNamePos) > 0 Then 'we have a match
            Return igJournalId(iOriginalJournalNamePos)
        Else    'no match, so could be a new journal.
            'But first test to find if an issn matches and then we can get the id from the issn being consistent
            Dim sSplits() As String = Split(sData(WoSandScopus.igScopusApiIssnCol), "|")
            ' Nothing for an Int32 is 0, and 0 means no ISSN matched.
            Dim iExistingId As Int32 = Nothing
            Dim iIssnPos As Int32 = Nothing
            If sData(WoSandScopus.igScopusApiIssnCol).Length > 0 Then       'No etra work if no issns listed
                'First check there is a place for the issns
                If igIssnCount + UBound(sSplits) + 1 >= igIssnMax Then
                    igIssnMax *= 2
                    ReDim Preserve sgIssn(igIssnMax)
                    ReDim Preserve igIssnJournalId(igIssnMax)
                    ReDim Preserve igIssnLessPtr(igIssnMax)
                    ReDim Preserve igIssnMorePtr(igIssnMax)
                End If

                For i As Int32 = 0 To UBound(sSplits)
                    ' Upper-casing makes "1234567x" and "1234567X" one index entry. Entries longer
                    ' than igIssnLengthMax are neither looked up nor stored.
                    sSplits(i) = sSplits(i).ToUpper
                    If sSplits(i).Length <= igIssnLengthMax Then
                        iIssnPos = Trie.i_GetTriePositionForString(sSplits(i), sgIssn, igIssnLessPtr, igIssnMorePtr, igIssnCount, False)
                        ' When several ISSNs already have ids, the last one in the list wins.
                        If igIssnJournalId(iIssnPos) > 0 Then
                            iExistingId = igIssnJournalId(iIssnPos)
                        End If
                    End If
                Next
                If iExistingId > 0 Then 'found one of the issn already existed for the journal, so add all Issns to the existing one to be sure
                    ' iIssnPos still points at the last ISSN looked up in the loop above, so this
                    ' line covers that one while the loop below stops one short. Together they
                    ' give iExistingId to every listed ISSN that has no id yet. ISSNs already tied
                    ' to an id keep it.
                    If igIssnJournalId(iIssnPos) = 0 Then igIssnJournalId(iIssnPos) = iExistingId
                    For i As Int32 = 0 To UBound(sSplits) - 1
                        If sSplits(i).Length <= igIssnLengthMax Then
                            iIssnPos = Trie.i_GetTriePositionForString(sSplits(i), sgIssn, igIssnLessPtr, igIssnMorePtr, igIssnCount, False)
                            If igIssnJournalId(iIssnPos) = 0 Then igIssnJournalId(iIssnPos) = iExistingId
                        End If
                    Next
                    ' The unseen name becomes an alias of the existing journal and
                    ' igJournalIdCount is unchanged. Example: a new name whose ISSN is already
                    ' mapped to journal 42 returns 42, and no journal or ISSN row is written for
                    ' it.
                    igJournalId(iOriginalJournalNamePos) = iExistingId  'we have a mismatch in the original name and the id number assigned by issn
                    Return iExistingId
                End If
            End If
            'follow though to this point will happen if a new journal name and or issn are created
            igJournalIdCount += 1   'increment to encomposs a new journal
            igJournalId(iOriginalJournalNamePos) = igJournalIdCount 'point the original name to this new journal id
            If sData(WoSandScopus.igScopusApiIssnCol).Length > 0 Then
                For iLoop As Int32 = 0 To UBound(sSplits)
                    If sSplits(iLoop).Length <= igIssnLengthMax Then
                        iIssnPos = Trie.i_GetTriePositionForString(sSplits(iLoop), sgIssn, igIssnLessPtr, igIssnMorePtr, igIssnCount, False)
                        ' Only ISSNs without an id take the new one, so an ISSN is never moved
                        ' from one journal to another.
                        If igIssnJournalId(iIssnPos) = 0 Then igIssnJournalId(iIssnPos) = igJournalIdCount
                    End If
                Next
            End If
            Return igJournalIdCount
        End If

    End Function

    '*******************************************************************************
    'LoadIssnInfo
    '
    'Load the current Issn to ID number information file
    Private Sub LoadIssnInfo(ByRef sIssnFile As String)

        ' Layout: "issn<TAB>journal_id", the reverse of the journal file's column order. Loading
        ' ISSNs does not change igJournalIdCount; the next new id comes only from the journal
        ' index.
        If System.IO.File.Exists(sIssnFile) = False Then Exit Sub   'jump out if file doesn't exist
        Dim srInputFile As New System.IO.StreamReader(sIssnFile)
        Dim sDataIn As String
        Dim sSplitData() As String

        'Header
        sDataIn = srInputFile.ReadLine
        'Read in the data a line at a time
        sDataIn = srInputFile.ReadLine
        Do Until sDataIn Is Nothing
            sSplitData = Split(sDataIn, vbTab)
            'add the issn to the sorted list and set its journal id
            If UBound(sSplitData) >= 1 Then
                If igIssnCount = igIssnMax Then
                    igIssnMax *= 2
                    ReDim Preserve sgIssn(igIssnMax)
                    ReDim Preserve igIssnJournalId(igIssnMax)
                    ReDim Preserve igIssnLessPtr(igIssnMax)
                    ReDim Preserve igIssnMorePtr(igIssnMax)
                End If
                Dim iPos As Int32 = Trie.i_GetTriePositionForString(sSplitData(0), sgIssn, igIssnLessPtr, igIssnMorePtr, igIssnCount, False)
                igIssnJournalId(iPos) = CInt(Val(sSplitData(1)))
            End If
            sDataIn = srInputFile.ReadLine
        Loop

        srInputFile.Close()

    End Sub

    '*******************************************************************************
    'SaveIssnInfo
    '
    'Save the current issn information file
    Private Sub SaveIssnInfo(ByRef sIssnFile As String)

        ' Columns have to stay in the order LoadIssnInfo reads: ISSN first, journal id second.
        If System.IO.File.Exists(sIssnFile) = True Then
            BackupMoveFileToNextFreeFilename(sIssnFile, sIssnFile & ".bak")
        End If

        Dim swOutFile As New System.IO.StreamWriter(sIssnFile)

        'Header
        swOutFile.WriteLine("issn" & vbTab & "journal_id")
        'Write out the data a line at a time
        For iLoop As Int32 = 1 To igIssnCount
            swOutFile.WriteLine(sgIssn(iLoop) & vbTab & igIssnJournalId(iLoop))
        Next

        swOutFile.Close()

    End Sub

    '*******************************************************************************
    'LoadJournalFieldInfo
    '
    'Load the current journal field information file
    Private Sub LoadJournalFieldInfo(ByRef sJournalFieldFile As String)

        ' Each line is one "journalid_field" key, and only membership matters, so the lookup
        ' result is ignored. Blank lines are skipped so that no empty key enters the list.
        If System.IO.File.Exists(sJournalFieldFile) = False Then Exit Sub   'jump out if file doesn't exist
        Dim srInputFile As New System.IO.StreamReader(sJournalFieldFile)
        Dim sDataIn As String

        'Header
        sDataIn = srInputFile.ReadLine
        'Read in the data a line at a time
        sDataIn = srInputFile.ReadLine
        Do Until sDataIn Is Nothing
            If sDataIn.Length > 0 Then 'A few blank lines at the end messing up the import, so block them out
                If igJournalFieldCount = igJournalFieldMax Then
                    igJournalFieldMax *= 2
                    ReDim Preserve sgJournalField(igJournalFieldMax)
                    ReDim Preserve igJournalFieldLessPtr(igJournalFieldMax)
                    ReDim Preserve igJournaFieldMorePtr(igJournalFieldMax)
                End If
                Trie.i_GetTriePositionForString(sDataIn, sgJournalField, igJournalFieldLessPtr, igJournaFieldMorePtr, igJournalFieldCount, False)
            End If
            sDataIn = srInputFile.ReadLine
        Loop

        srInputFile.Close()

    End Sub

    '*******************************************************************************
    'SaveJournalFieldInfo
    '
    'Save the current journal field information file
    Private Sub SaveJournalFieldInfo(ByRef sJournalFieldFile As String)

        ' One key per line below a single header line, which LoadJournalFieldInfo skips.
        If System.IO.File.Exists(sJournalFieldFile) = True Then
            BackupMoveFileToNextFreeFilename(sJournalFieldFile, sJournalFieldFile & ".bak")
        End If

        Dim swOutFile As New System.IO.StreamWriter(sJournalFieldFile)

        'Header
        swOutFile.WriteLine("journalid_field")
        'Write out the data a line at a time
        For iLoop As Int32 = 1 To igJournalFieldCount
            swOutFile.WriteLine(sgJournalField(iLoop))
        Next

        swOutFile.Close()

    End Sub

    '*******************************************************************************
    'SaveAuthorInfo
    '
    'Save the current author id file
    Private Sub SaveAuthorInfo(ByRef sAuthorFile As String)

        ' Only ids are kept, not names. An author found here is never written to the authors table
        ' again.
        If System.IO.File.Exists(sAuthorFile) = True Then
            BackupMoveFileToNextFreeFilename(sAuthorFile, sAuthorFile & ".bak")
        End If

        Dim swOutFile As New System.IO.StreamWriter(sAuthorFile)

        'Header
        swOutFile.WriteLine("author_id")
        'Write out the data a line at a time
        For iLoop As Int32 = 1 To igAuthorIdCount
            swOutFile.WriteLine(igAuthorId(iLoop))
        Next

        swOutFile.Close()

    End Sub

    '*******************************************************************************
    'SaveInstitutionInfo
    '
    'Save the current institution id file
    Private Sub SaveInstitutionInfo(ByRef sInstitutionFile As String)

        ' Only ids are kept, not names and countries. An institution found here is never written
        ' to the institutions table again.
        If System.IO.File.Exists(sInstitutionFile) = True Then
            BackupMoveFileToNextFreeFilename(sInstitutionFile, sInstitutionFile & ".bak")
        End If

        Dim swOutFile As New System.IO.StreamWriter(sInstitutionFile)

        'Header
        swOutFile.WriteLine("institution_id")
        'Write out the data a line at a time
        For iLoop As Int32 = 1 To igInstitutionIdCount
            swOutFile.WriteLine(igInstitutionId(iLoop))
        Next

        swOutFile.Close()

    End Sub

    '*******************************************************************************
    'LoadInstitutionInfo
    '
    'Load the current Institution information file
    Private Sub LoadInstitutionInfo(ByRef sInstitutionFile As String)

        ' Ids go through CInt, so a value beyond the Int32 range throws OverflowException.
        ' Non-numeric lines become 0.
        If System.IO.File.Exists(sInstitutionFile) = False Then Exit Sub  'jump out if file doesn't exist
        Dim srInputFile As New System.IO.StreamReader(sInstitutionFile)
        Dim sDataIn As String

        'Header
        sDataIn = srInputFile.ReadLine
        'Read in the data a line at a time
        sDataIn = srInputFile.ReadLine
        Do Until sDataIn Is Nothing
            If sDataIn.Length > 0 Then
                If igInstitutionIdCount = igInstitutionMax Then
                    igInstitutionMax *= 2
                    ReDim Preserve igInstitutionId(igInstitutionMax)
                    ReDim Preserve igInstitutionIdLessPtr(igInstitutionMax)
                    ReDim Preserve igInstitutionIdMorePtr(igInstitutionMax)
                End If
                Dim iInstitutionId As Int32 = CInt(Val(sDataIn))
                Trie.i_GetTriePositionForInteger(iInstitutionId, igInstitutionId, igInstitutionIdLessPtr, igInstitutionIdMorePtr, igInstitutionIdCount, 0)
            End If
            sDataIn = srInputFile.ReadLine
        Loop

        srInputFile.Close()

    End Sub

    '*******************************************************************************
    'LoadAuthorInfo
    '
    'Load the current Author information file
    Private Sub LoadAuthorInfo(ByRef sAuthorFile As String)

        ' Val returns a Double, so ids stay exact only up to 2^53 (9,007,199,254,740,992).
        If System.IO.File.Exists(sAuthorFile) = False Then Exit Sub  'jump out if file doesn't exist
        Dim srInputFile As New System.IO.StreamReader(sAuthorFile)
        Dim sDataIn As String

        'Header
        sDataIn = srInputFile.ReadLine
        'Read in the data a line at a time
        sDataIn = srInputFile.ReadLine
        Do Until sDataIn Is Nothing
            If sDataIn.Length > 0 Then
                'add the id to the sorted list and update the id count
                If igAuthorIdCount = igAuthorMax Then
                    igAuthorMax *= 2
                    ReDim Preserve igAuthorId(igAuthorMax)
                    ReDim Preserve igAuthorIdLessPtr(igAuthorMax)
                    ReDim Preserve igAuthorIdMorePtr(igAuthorMax)
                End If
                Dim iAuthorId As Int64 = CLng(Val(sDataIn))
                Trie.i_GetTriePositionForLong(iAuthorId, igAuthorId, igAuthorIdLessPtr, igAuthorIdMorePtr, igAuthorIdCount, False)
            End If
            sDataIn = srInputFile.ReadLine
        Loop

        srInputFile.Close()

    End Sub

    '*******************************************************************************
    'ConvertScopusApiFolderToSQL
    '
    'Scans sSourceFolder for API scopus datafiles.
    'sBaseSaveFilename = start of the name of the files to save to
    'If swLoadSql is nothing starts up and finalises the SQL write file
    'Converts headers of the scopus files to the relevant structure for the database.
    'Writes the LOAD INFILE commands out as it goes
    Private Sub ConvertScopusApiFolderToSQL(ByRef sSourceFolder As String,
                                            ByVal bEraseAbstract As Boolean,
                                            ByVal bCleanAbstract As Boolean,
                                            ByVal iDataYear As Int32,
                                            ByVal iDatabaseType As Int32,
                                            ByRef sBaseSaveFilename As String,
                                            ByRef sImportFileFolder As String,
                                            ByRef swLoadSql As System.IO.StreamWriter,
                                            ByRef frmSearch As Search)

        ' Opens the ten table files and writes the whole import block for them, then converts
        ' every matching data file in sSourceFolder but not its subfolders. The block only names
        ' the files, so running the script loads complete data only after conversion has finished.
        If bEraseAbstract = True Then bCleanAbstract = False 'If the abstract is being erased, no need to remove the header sections

        Dim sFileExtension As String = ".csv"

        ' The tab flag is tested last, so it wins: with both flags True the files still get .txt.
        ' The default settings also give .txt.
        If iDatabaseType = igDatabaseTypeMySql Then bgTabDelimited = False 'the MySQL script loads ','-separated, '-quoted files
        If bgSaveAsSQL = True Then sFileExtension = ".sql"
        If bgTabDelimited = True Then sFileExtension = ".txt"

        Dim bOpenedSqlFileHere As Boolean = False
        ' With no shared writer, a per-folder "<base>_LOAD INFILE.sql" is created here and closed
        ' below. A shared writer is left open for the caller to close.
        If swLoadSql Is Nothing Then
            swLoadSql = New System.IO.StreamWriter(sBaseSaveFilename & "_LOAD INFILE.sql")
            bOpenedSqlFileHere = True
        End If

        'start the sql load commands
        If iDatabaseType = igDatabaseTypeMySql Then
            swLoadSql.WriteLine("UNLOCK TABLES;")
            ' Foreign key checks stay off for the whole load. The journal and ISSN files of a
            ' folder hold only journals first seen in that folder, and the author and institution
            ' files hold only ids new to the index. Rows can therefore point at rows loaded from
            ' another folder's files or from an earlier run.
            swLoadSql.WriteLine("SET FOREIGN_KEY_CHECKS = 0;")
            swLoadSql.WriteLine("START TRANSACTION;")
        ElseIf iDatabaseType = igDatabaseTypeSQLite Then
            ' .mode tabs makes the sqlite3 shell's .import split columns on tabs, matching the
            ' tab-delimited table files.
            swLoadSql.WriteLine(".mode tabs")
            swLoadSql.WriteLine("PRAGMA foreign_keys = 0;")
            swLoadSql.WriteLine("BEGIN TRANSACTION;")
        End If

        Dim sFileOut As String

        'open the ten table files
        sFileOut = sBaseSaveFilename & "_0journals" & sFileExtension
        ' The digits after the base name sort the files in the same order as their import commands
        ' in the script.
        Dim swJournalTable As New System.IO.StreamWriter(sFileOut)
        WriteJournalSqlHeaders(swJournalTable, iDatabaseType, True)
        ' The path in the script is sImportFileFolder plus the bare file name, so the files can be
        ' copied to wherever the database reads them from. sImportFileFolder has to supply its own
        ' trailing separator. Example: "C:/import/" and "Scopus 2016_1articles.txt" give
        ' C:/import/Scopus 2016_1articles.txt.
        WriteImportCommand(sImportFileFolder & s_FileNameOfFile(sFileOut), "journals", iDatabaseType, swLoadSql)
        sFileOut = sBaseSaveFilename & "_1articles" & sFileExtension
        Dim swArticleTable As New System.IO.StreamWriter(sFileOut)
        WriteArticleSqlHeaders(swArticleTable, iDatabaseType, True)
        WriteImportCommand(sImportFileFolder & s_FileNameOfFile(sFileOut), "articles", iDatabaseType, swLoadSql)
        sFileOut = sBaseSaveFilename & "_2authors" & sFileExtension
        Dim swAuthorTable As New System.IO.StreamWriter(sFileOut)
        WriteAuthorSqlHeaders(swAuthorTable, iDatabaseType, True)
        WriteImportCommand(sImportFileFolder & s_FileNameOfFile(sFileOut), "authors", iDatabaseType, swLoadSql)
        sFileOut = sBaseSaveFilename & "_3AuthorArticle" & sFileExtension
        Dim swAuthorArticleTable As New System.IO.StreamWriter(sFileOut)
        WriteAuthorArticleSqlHeaders(swAuthorArticleTable, iDatabaseType, True)
        WriteImportCommand(sImportFileFolder & s_FileNameOfFile(sFileOut), "author_article", iDatabaseType, swLoadSql)
        sFileOut = sBaseSaveFilename & "_4institutions" & sFileExtension
        Dim swInstitutionTable As New System.IO.StreamWriter(sFileOut)
        WriteInstitutionSqlHeaders(swInstitutionTable, iDatabaseType, True)
        WriteImportCommand(sImportFileFolder & s_FileNameOfFile(sFileOut), "institutions", iDatabaseType, swLoadSql)
        sFileOut = sBaseSaveFilename & "_5InstitutionArticle" & sFileExtension
        Dim swInstitutionArticleTable As New System.IO.StreamWriter(sFileOut)
        WriteInstitutionArticleSqlHeaders(swInstitutionArticleTable, iDatabaseType, True)
        WriteImportCommand(sImportFileFolder & s_FileNameOfFile(sFileOut), "institution_article", iDatabaseType, swLoadSql)
        sFileOut = sBaseSaveFilename & "_6KeywordArticle" & sFileExtension
        Dim swKeywordArticleTable As New System.IO.StreamWriter(sFileOut)
        WriteKeywordArticleSqlHeaders(swKeywordArticleTable, iDatabaseType, True)
        WriteImportCommand(sImportFileFolder & s_FileNameOfFile(sFileOut), "keyword_article", iDatabaseType, swLoadSql)
        sFileOut = sBaseSaveFilename & "_7JournalField" & sFileExtension
        Dim swJournalFieldTable As New System.IO.StreamWriter(sFileOut)
        WriteJournalFieldSqlHeaders(swJournalFieldTable, iDatabaseType, True)
        WriteImportCommand(sImportFileFolder & s_FileNameOfFile(sFileOut), "journal_field", iDatabaseType, swLoadSql)
        sFileOut = sBaseSaveFilename & "_8JournalIssn" & sFileExtension
        Dim swIssnTable As New System.IO.StreamWriter(sFileOut)
        WriteIssnSqlHeaders(swIssnTable, iDatabaseType, True)
        WriteImportCommand(sImportFileFolder & s_FileNameOfFile(sFileOut), "issn", iDatabaseType, swLoadSql)
        sFileOut = sBaseSaveFilename & "_9YearCites" & sFileExtension
        Dim swYearCitesTable As New System.IO.StreamWriter(sFileOut)
        WriteYearCitesSqlHeaders(swYearCitesTable, iDatabaseType, True)
        WriteImportCommand(sImportFileFolder & s_FileNameOfFile(sFileOut), "article_year_cites", iDatabaseType, swLoadSql)

        'finish up the sql file and close if it started here
        swLoadSql.WriteLine("COMMIT;")
        If iDatabaseType = igDatabaseTypeMySql Then
            swLoadSql.WriteLine("SET FOREIGN_KEY_CHECKS = 1;")
        ElseIf iDatabaseType = igDatabaseTypeSQLite Then
            swLoadSql.WriteLine("PRAGMA foreign_keys = 1;")
            ' .print writes the base name to the shell's output as each block finishes.
            swLoadSql.WriteLine(".print " & sBaseSaveFilename)
        End If
        ' This closes only the per-folder script. The table writers stay open for the conversion
        ' loop below.
        If bOpenedSqlFileHere = True Then swLoadSql.Close()

        'Scan each scopus file
        Dim bArticleWritten As Boolean, bAuthorWritten As Boolean = False
        Dim bAuthorArticleWritten As Boolean = False, bInstitutionWritten As Boolean = False
        Dim bInstitutionArticleWritten As Boolean = False, bYearCitesWritten As Boolean = False
        Dim bJournalWritten As Boolean = False, bIssnWritten As Boolean = False
        Dim bJournalFieldWritten As Boolean = False, bKeywordArticleWritten As Boolean = False
        Dim sScopusApiFiles() As String = System.IO.Directory.GetFiles(sSourceFolder, WoSandScopus.sgScopusApiFilenamePattern)
        Dim iTopFile As Int32 = UBound(sScopusApiFiles)
        For iFileLoop As Int32 = 0 To iTopFile
            bArticleWritten = False     'resetting flag for each file
            LookBusyDoingArray(iFileLoop, sScopusApiFiles, frmSearch)
            ConvertScopusApiFileToMySQL(sScopusApiFiles(iFileLoop), bEraseAbstract, bCleanAbstract, iDataYear, swArticleTable, swAuthorTable, swAuthorArticleTable, swInstitutionTable, swInstitutionArticleTable, swYearCitesTable, swJournalTable, swIssnTable, swJournalFieldTable, swKeywordArticleTable, bArticleWritten, bAuthorWritten, bAuthorArticleWritten, bInstitutionWritten, bInstitutionArticleWritten, bYearCitesWritten, bJournalWritten, bIssnWritten, bJournalFieldWritten, bKeywordArticleWritten, frmSearch) 'pass the datafile StreamReader and the file for the relational bridge table
        Next

        ' Footers appear only in SQL mode. The final ';' ends the last open INSERT, or the
        ' header's LOCK TABLES line if no row was written, and for MySQL UNLOCK TABLES follows.
        WriteInsertValuesFooter(iDatabaseType, swArticleTable) : swArticleTable.Close()
        WriteInsertValuesFooter(iDatabaseType, swAuthorTable) : swAuthorTable.Close()
        WriteInsertValuesFooter(iDatabaseType, swAuthorArticleTable) : swAuthorArticleTable.Close()
        WriteInsertValuesFooter(iDatabaseType, swInstitutionTable) : swInstitutionTable.Close()
        WriteInsertValuesFooter(iDatabaseType, swInstitutionArticleTable) : swInstitutionArticleTable.Close()
        WriteInsertValuesFooter(iDatabaseType, swYearCitesTable) : swYearCitesTable.Close()
        WriteInsertValuesFooter(iDatabaseType, swJournalTable) : swJournalTable.Close()
        WriteInsertValuesFooter(iDatabaseType, swIssnTable) : swIssnTable.Close()
        WriteInsertValuesFooter(iDatabaseType, swJournalFieldTable) : swJournalFieldTable.Close()
        WriteInsertValuesFooter(iDatabaseType, swKeywordArticleTable) : swKeywordArticleTable.Close()

    End Sub

    '*******************************************************************************
    'WriteImportCommand
    '
    'Write out the import command for MySql and SQlite
    Private Sub WriteImportCommand(ByRef sImportFile As String,
                                   ByRef sImportTable As String,
                                   ByVal iDatabaseType As Int32,
                                   ByRef swLoadSql As System.IO.StreamWriter)

        ' MySQL reads the comma files, whose lines end as WriteLine ends them (CR LF on Windows). IGNORE
        ' 1 LINES and --skip 1 drop the column header line that every table file starts with.
        If iDatabaseType = igDatabaseTypeMySql Then
            swLoadSql.WriteLine("LOAD DATA INFILE '" & sImportFile & "' INTO TABLE " & sImportTable & " FIELDS TERMINATED BY ',' ENCLOSED BY '\'' LINES TERMINATED BY '" & If(Environment.NewLine = vbCrLf, "\r\n", "\n") & "' IGNORE 1 LINES;")
        ElseIf iDatabaseType = igDatabaseTypeSQLite Then
            swLoadSql.WriteLine(".import --skip 1 '" & sImportFile & "' " & sImportTable)
        End If

    End Sub

    '*******************************************************************************
    'MySqlFormatText
    '
    'MySql has to have all lookup fields enclosed in ' quotes. If the value is NULL that is different from ''
    'Make all ` into '
    'Make all \ into \\ and all ' into \' as per MySql direction
    Public Sub MySqlFormatText(ByRef sText As String)

        ' The three replaces must run in this order. Backticks become quotes first so the last
        ' step escapes them too. Backslashes are doubled before quotes are escaped, otherwise the
        ' backslash put in front of each quote would itself be doubled. Example: O`Brien\x becomes
        ' O'Brien\x, then O'Brien\\x, then O\'Brien\\x. The value is edited in place and a second
        ' call doubles the backslashes again, so each field goes through here once. It runs in
        ' every output mode, so tab and comma files hold the escaped text as well.
        If sText.IndexOf("`") >= 0 Then sText = sText.Replace("`", "'")
        If sText.IndexOf("\") >= 0 Then sText = sText.Replace("\", "\\")
        If sText.IndexOf("'") >= 0 Then sText = sText.Replace("'", "\'")

    End Sub

    '*******************************************************************************
    'ConvertScopusApiFileToMySQL
    '
    'Converts headers of the scopus files to the relevant structure for the database.
    Private Sub ConvertScopusApiFileToMySQL(ByRef sScopuApiFile As String,
                                            ByVal bEraseAbstract As Boolean,
                                            ByVal bCleanAbstract As Boolean,
                                            ByVal iDataYear As Int32,
                                            ByRef swArticleTable As System.IO.StreamWriter,
                                            ByRef swAuthorTable As System.IO.StreamWriter,
                                            ByRef swAuthorArticleTable As System.IO.StreamWriter,
                                            ByRef swInstitutionTable As System.IO.StreamWriter,
                                            ByRef swInstitutionArticleTable As System.IO.StreamWriter,
                                            ByRef swYearCitesTable As System.IO.StreamWriter,
                                            ByRef swJournalTable As System.IO.StreamWriter,
                                            ByRef swIssnTable As System.IO.StreamWriter,
                                            ByRef swJournalFieldTable As System.IO.StreamWriter,
                                            ByRef swKeywordArticleTable As System.IO.StreamWriter,
                                            ByRef bArticleWritten As Boolean,
                                            ByRef bAuthorWritten As Boolean,
                                            ByRef bAuthorArticleWritten As Boolean,
                                            ByRef bInstitutionWritten As Boolean,
                                            ByRef bInstitutionArticleWritten As Boolean,
                                            ByRef bYearCitesWritten As Boolean,
                                            ByRef bJournalWritten As Boolean,
                                            ByRef bIssnWritten As Boolean,
                                            ByRef bJournalFieldWritten As Boolean,
                                            ByRef bKeywordArticleWritten As Boolean,
                                            ByRef frmSearch As Search)

        ' The field code comes from the data file's name. Val gives 0 when it is not numeric, and
        ' every row of the file is tied to that one field.
        Dim iField As Int32 = CInt(Val(WoSandScopus.s_ScopusFileFieldCode(sScopuApiFile)))
        Dim iScopusId As Int64, iJournalId As Int32
        Dim srDatafile As New System.IO.StreamReader(sScopuApiFile)

        Dim sDataInLine As String, sData() As String
        'skip header
        sDataInLine = srDatafile.ReadLine

        sDataInLine = srDatafile.ReadLine
        Do Until sDataInLine Is Nothing
            'For Each article in the scopus file, process it
            sData = Split(sDataInLine, vbTab)
            ' Rows too short to reach the DOI column are skipped entirely, including their journal
            ' field pair.
            If UBound(sData) >= WoSandScopus.igScopusApiDoiCol Then 'at least the columns up to the doi are present in Scopus Api data

                'Generate the scopus id and the article ids used in creating the other lookups
                iScopusId = WoSandScopus.i_ScopusRecordId(sData(0))
                ' The journal name is normalised before the lookup so that the index key and the
                ' journal row text are identical. Escaping comes before the length check, so added
                ' backslashes count toward igJournalNameLengthMax.
                sData(WoSandScopus.igScopusApiPublicationCol) = s_StripAccentMarks(sData(WoSandScopus.igScopusApiPublicationCol).ToLower)   'Remove acccents and set to lowercase
                MySqlFormatText(sData(WoSandScopus.igScopusApiPublicationCol))                        'Format the text for Sql Insert command
                If sData(WoSandScopus.igScopusApiPublicationCol).Length > igJournalNameLengthMax Then Call TextProcessing.TruncateBeforeCharacter(sData(WoSandScopus.igScopusApiPublicationCol), igJournalNameLengthMax, " ")
                'get the unique id for each article
                Dim bJournalIdAdded As Boolean = False
                ' i_JournalID raises igJournalIdCount only when it hands out a brand-new id. A new
                ' name matched through an ISSN leaves the count unchanged, so only brand-new
                ' journals get journal and ISSN rows below.
                Dim iJournalIdOriginalCount As Int32 = igJournalIdCount
                iJournalId = i_JournalID(sData)
                If iJournalIdOriginalCount <> igJournalIdCount Then bJournalIdAdded = True

                ' The same change-in-count test marks the first time this instance meets a Scopus
                ' id. igScopusId is not loaded or saved with the other indexes, so an article
                ' written in an earlier run is written again.
                Dim iOriginalScopusIdCount As Int32 = igScopusIdCount
                If igScopusIdCount = igScopusIdMax Then
                    igScopusIdMax *= 2
                    ReDim Preserve igScopusId(igScopusIdMax)
                    ReDim Preserve igScopusIdLessPtr(igScopusIdMax)
                    ReDim Preserve igScopusIdMorePtr(igScopusIdMax)
                End If
                Trie.i_GetTriePositionForLong(iScopusId, igScopusId, igScopusIdLessPtr, igScopusIdMorePtr, igScopusIdCount, False)

                ' Everything inside runs once per article. A record that appears in several field
                ' files writes its article, authors, institutions, keywords and citations only the
                ' first time. Later copies add only the journal field pair below.
                If iOriginalScopusIdCount <> igScopusIdCount Then 'new art added as only one call to add to the sorted list. If 2 then check that is not called for the same article

                    'Write the article table
                    If bEraseAbstract = True Then sData(WoSandScopus.igScopusApiAbstractCol) = "" 'Erase the abstract from further processing
                    MySqlFormatText(sData(WoSandScopus.igScopusApiTitleCol))
                    If sData(WoSandScopus.igScopusApiTitleCol).Length > igTitleLengthMax Then Call TextProcessing.TruncateBeforeCharacter(sData(WoSandScopus.igScopusApiTitleCol), igTitleLengthMax, " ")
                    'Remove the boilerplate from the abstracts first
                    If bCleanAbstract = True Then
                        WoSandScopus.RemoveStandardHeadingsFromAbstract(sData(WoSandScopus.igScopusApiAbstractCol))
                        WoSandScopus.RemoveAbstractCopyrightStatement(sData(WoSandScopus.igScopusApiAbstractCol))
                    End If
                    If bEraseAbstract = False Then MySqlFormatText(sData(WoSandScopus.igScopusApiAbstractCol))
                    MySqlFormatText(sData(WoSandScopus.igScopusApiPagesCol))
                    If sData(WoSandScopus.igScopusApiPagesCol).Length > igPagesLengthMax Then Call TextProcessing.TruncateBeforeCharacter(sData(WoSandScopus.igScopusApiPagesCol), igPagesLengthMax, " ")
                    MySqlFormatText(sData(WoSandScopus.igScopusApiDoiCol))
                    If sData(WoSandScopus.igScopusApiDoiCol).Length > igDoiLengthMax Then Call TextProcessing.TruncateBeforeCharacter(sData(WoSandScopus.igScopusApiDoiCol), igDoiLengthMax, " ")
                    WriteArticleTableToDatabase(sData, iScopusId, iJournalId, swArticleTable, bArticleWritten, frmSearch)

                    'Write the Author table and linking author article table
                    WriteAuthorsToDatabase(sData, iScopusId, swAuthorTable, bAuthorWritten, swAuthorArticleTable, bAuthorArticleWritten)

                    'Write the institution table and linking institution article table
                    WriteInstitutionsToDatabase(sData, iScopusId, swInstitutionTable, bInstitutionWritten, swInstitutionArticleTable, bInstitutionArticleWritten)

                    'Write the keywords
                    WriteKeywordsToDatabase(sData, iScopusId, swKeywordArticleTable, bKeywordArticleWritten)

                    If bJournalIdAdded = True Then WriteJournalToDatabase(sData, iJournalId, swJournalTable, bJournalWritten)  'only write new journals to journal table
                    If bJournalIdAdded = True Then WriteIssnsToDatabase(sData, iJournalId, swIssnTable, bIssnWritten)  'only write new journals to issn table

                    'Write Year Cites to database
                    WriteYearCitesToDatabase(sData, iScopusId, iDataYear, swYearCitesTable, bYearCitesWritten)

                End If

                'update Journal Field only to database each time in the loop because there may be > 1 field per journal. This routine checks to see it is a new field
                'has to be done after the previous if routine as the journal id may not be added until then
                WriteJournalFieldTableToDatabase(iJournalId, iField, swJournalFieldTable, bJournalFieldWritten)

            End If
            sDataInLine = srDatafile.ReadLine
        Loop

        srDatafile.Close()

    End Sub

    '*******************************************************************************
    'WriteInsertValuesFooter
    '
    '    Finished off the insert SQL command properly
    Private Sub WriteInsertValuesFooter(ByVal iDatabaseType As Int32, ByRef swOut As System.IO.StreamWriter)

        If bgSaveAsSQL = True Then      'Write the footer only in the SQL file
            swOut.WriteLine(";")
            If iDatabaseType = igDatabaseTypeMySql Then swOut.WriteLine("UNLOCK TABLES;")
        End If

    End Sub

    '*******************************************************************************
    'WriteArticleSqlHeaders
    '
    'Write Article information
    Private Sub WriteArticleSqlHeaders(ByRef swArticleTable As System.IO.StreamWriter,
                                       ByVal iDatabaseType As Int32,
                                       Optional ByVal bStartWrite As Boolean = True)


        ' In SQL mode this writes CREATE TABLE text and, when bStartWrite is True, a LOCK TABLES
        ' line. Otherwise it writes one column header line for the chosen delimiter, whose columns
        ' have to match the row layout of WriteArticleTableToDatabase in the same mode.
        If bgSaveAsSQL = True Then      'Write the header only in the SQL file

            If iDatabaseType = igDatabaseTypeMySql Then
                swArticleTable.WriteLine("CREATE TABLE IF NOT EXISTS `articles` (")
                swArticleTable.WriteLine("  `article_id` BIGINT NOT NULL,")
                swArticleTable.WriteLine("  `title` VARCHAR(" & igTitleLengthMax & "),")
                swArticleTable.WriteLine("  `journal_id` INT,")
                swArticleTable.WriteLine("  `year_pub` SMALLINT NOT NULL,")
                swArticleTable.WriteLine("  `abstract` TEXT,")
                swArticleTable.WriteLine("  `doi` VARCHAR(" & igDoiLengthMax & "),")
                swArticleTable.WriteLine("  `pages` VARCHAR(" & igPagesLengthMax & "),")
                swArticleTable.WriteLine("  PRIMARY KEY (`article_id`),")
                swArticleTable.WriteLine("  FOREIGN KEY (`journal_id`) REFERENCES journals(`journal_id`),")
                swArticleTable.WriteLine("  UNIQUE KEY `article_id_UNIQUE` (`article_id`)")
                swArticleTable.WriteLine(") ENGINE=InnoDB AUTO_INCREMENT=2513 DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_0900_ai_ci;")
                ' The LOCK TABLES line is left without a ';'. The first row writer for the table
                ' starts with a ';' line, which ends this statement before the first INSERT.
                If bStartWrite = True Then swArticleTable.WriteLine("LOCK TABLES `articles` WRITE")
            ElseIf iDatabaseType = igDatabaseTypeSQLite Then
                swArticleTable.WriteLine("CREATE TABLE IF NOT EXISTS `articles` (")
                swArticleTable.WriteLine("  `article_id` BIGINT NOT NULL,")
                swArticleTable.WriteLine("  `title` VARCHAR(" & igTitleLengthMax & "),")
                swArticleTable.WriteLine("  `journal_id` INT,")
                swArticleTable.WriteLine("  `year_pub` SMALLINT NOT NULL,")
                swArticleTable.WriteLine("  `abstract` TEXT,")
                swArticleTable.WriteLine("  `doi` VARCHAR(" & igDoiLengthMax & "),")
                swArticleTable.WriteLine("  `pages` VARCHAR(" & igPagesLengthMax & "),")
                swArticleTable.WriteLine("  PRIMARY KEY (`article_id`),")
                swArticleTable.WriteLine("  FOREIGN KEY (`journal_id`) REFERENCES journals(`journal_id`),")
                swArticleTable.WriteLine("  UNIQUE (`article_id`)")
                swArticleTable.WriteLine(");")
                If bStartWrite = True Then swArticleTable.WriteLine("LOCK TABLES `articles` WRITE")
            End If

            'or include the header only in a csv file
        Else
            If bgTabDelimited = True Then
                swArticleTable.WriteLine("article_id" & vbTab & "title" & vbTab & "journal_id" & vbTab & "year_pub" & vbTab & "abstract" & vbTab & "doi" & vbTab & "pages")
            Else
                swArticleTable.WriteLine("'article_id','title','journal_id','year_pub','abstract','doi','pages'")
            End If
        End If
    End Sub

    '*******************************************************************************
    'WriteArticleTableToDatabase_test
    '
    'Use this code carefully it will overwrite the targetfile
    '    With TSQL insert commands
    Public Sub WriteArticleTableToDatabase_test(ByRef sSourceFile As String, sTargetFile As String)

        ' Overwrites sTargetFile using the current output mode. Every row gets article id 1 and
        ' journal id 1, and no status bar is updated.
        Dim srSourceFile As New System.IO.StreamReader(sSourceFile)
        Dim swTargetFile As New System.IO.StreamWriter(sTargetFile)
        Dim sData() As String, sDataIn As String
        Dim bArticleWritten As Boolean = False

        'header
        sDataIn = srSourceFile.ReadLine
        sDataIn = srSourceFile.ReadLine
        Do Until sDataIn Is Nothing
            sData = Split(sDataIn, vbTab)
            If UBound(sData) >= 10 Then 'at least the first 11 columns are present in Scopus Api data
                Call WriteArticleTableToDatabase(sData, 1, 1, swTargetFile, bArticleWritten, Nothing)
            End If
            sDataIn = srSourceFile.ReadLine
        Loop

        swTargetFile.Close()
        srSourceFile.Close()

    End Sub

    '*******************************************************************************
    'WriteArticleTableToDatabase
    '
    'Converts an article record to insert commands
    Private Sub WriteArticleTableToDatabase(ByRef sData() As String, ByVal iArticleId As Int64, iJournalId As Int32,
                                            ByRef swArticleTable As System.IO.StreamWriter,
                                            ByRef bArticleWritten As Boolean,
                                            ByRef frmSearch As Search)

        ' The Static counters belong to this instance and carry on across files and folders.
        Static iArticleInsertCount As Int32
        Static iArticleRetryCount As Int32

        If bgSaveAsSQL = True Then
            iArticleInsertCount += 1
            ' Worked count: the row that opens a statement resets the counter to 0. The next 999
            ' rows take 1 to 999 and are appended with a leading comma. The row that brings the
            ' counter to 1000 opens a new statement, so each INSERT holds 1000 rows. A False flag
            ' always opens a new statement.
            If bArticleWritten = True And iArticleInsertCount Mod 1000 <> 0 Then
                swArticleTable.WriteLine(",(" & iArticleId & ",'" & sData(WoSandScopus.igScopusApiTitleCol) & "'," & iJournalId & "," & WoSandScopus.s_GetYearOrScopusYear(sData(WoSandScopus.igScopusApiDateCol)) & ",'" & sData(WoSandScopus.igScopusApiAbstractCol) & "','" & s_CleanDoi(sData(WoSandScopus.igScopusApiDoiCol)) & "','" & sData(WoSandScopus.igScopusApiPagesCol) & "')")
            Else
                ' This ';' closes the previous INSERT. On the very first row it ends the header's
                ' LOCK TABLES line instead.
                swArticleTable.WriteLine(";")
                iArticleInsertCount = 0
                swArticleTable.WriteLine("INSERT INTO `articles` VALUES")
                swArticleTable.WriteLine("(" & iArticleId & ",'" & sData(WoSandScopus.igScopusApiTitleCol) & "'," & iJournalId & "," & WoSandScopus.s_GetYearOrScopusYear(sData(WoSandScopus.igScopusApiDateCol)) & ",'" & sData(WoSandScopus.igScopusApiAbstractCol) & "','" & s_CleanDoi(sData(WoSandScopus.igScopusApiDoiCol)) & "','" & sData(WoSandScopus.igScopusApiPagesCol) & "')")
                bArticleWritten = True
            End If

        Else

            ' Tab and comma rows: each later Try drops more text, first the abstract, then the
            ' title, then the pages, then the DOI. The whole line is built before WriteLine runs,
            ' so an attempt that throws while building writes nothing to the file.
            Try
                If bgTabDelimited = True Then
                    swArticleTable.WriteLine(iArticleId & vbTab & sData(WoSandScopus.igScopusApiTitleCol) & vbTab & iJournalId & vbTab & WoSandScopus.s_GetYearOrScopusYear(sData(WoSandScopus.igScopusApiDateCol)) & vbTab & sData(WoSandScopus.igScopusApiAbstractCol) & vbTab & s_CleanDoi(sData(WoSandScopus.igScopusApiDoiCol)) & vbTab & sData(WoSandScopus.igScopusApiPagesCol))
                    bArticleWritten = True
                Else
                    swArticleTable.WriteLine(iArticleId & ",'" & sData(WoSandScopus.igScopusApiTitleCol) & "'," & iJournalId & "," & WoSandScopus.s_GetYearOrScopusYear(sData(WoSandScopus.igScopusApiDateCol)) & ",'" & sData(WoSandScopus.igScopusApiAbstractCol) & "','" & s_CleanDoi(sData(WoSandScopus.igScopusApiDoiCol)) & "','" & sData(WoSandScopus.igScopusApiPagesCol) & "'")
                    bArticleWritten = True
                End If
                Exit Sub
            Catch e As Exception
                'catches failure if a tab occurs in a text string, happened when DOI turned into abstract as the tab erased the field
            End Try

            ' The counter is never reset, so the status bar shows only the first fallback in the
            ' life of this instance.
            iArticleRetryCount += 1
            If frmSearch IsNot Nothing And iArticleRetryCount = 1 Then frmSearch.sbrStatusBar.Text = iArticleId & " " & sData(WoSandScopus.igScopusApiQueryCol).Replace("%20AND%20DOCTYPE(ar)%20AND%20SRCTYPE(j)&date=", " ")
            Try
                If bgTabDelimited = True Then
                    swArticleTable.WriteLine(iArticleId & vbTab & sData(WoSandScopus.igScopusApiTitleCol) & vbTab & iJournalId & vbTab & WoSandScopus.s_GetYearOrScopusYear(sData(WoSandScopus.igScopusApiDateCol)) & vbTab & vbTab & s_CleanDoi(sData(WoSandScopus.igScopusApiDoiCol)) & vbTab & sData(WoSandScopus.igScopusApiPagesCol))
                    bArticleWritten = True
                Else
                    swArticleTable.WriteLine(iArticleId & ",'" & sData(WoSandScopus.igScopusApiTitleCol) & "'," & iJournalId & "," & WoSandScopus.s_GetYearOrScopusYear(sData(WoSandScopus.igScopusApiDateCol)) & ",'','" & s_CleanDoi(sData(WoSandScopus.igScopusApiDoiCol)) & "','" & sData(WoSandScopus.igScopusApiPagesCol) & "'")
                    bArticleWritten = True
                End If
                Exit Sub
            Catch e As Exception
                'catches failure if a tab occurs in a text string, happened when DOI turned into abstract as the tab erased the field
            End Try

            Try
                If bgTabDelimited = True Then
                    swArticleTable.WriteLine(iArticleId & vbTab & vbTab & iJournalId & vbTab & WoSandScopus.s_GetYearOrScopusYear(sData(WoSandScopus.igScopusApiDateCol)) & vbTab & vbTab & s_CleanDoi(sData(WoSandScopus.igScopusApiDoiCol)) & vbTab & sData(WoSandScopus.igScopusApiPagesCol))
                    bArticleWritten = True
                Else
                    swArticleTable.WriteLine(iArticleId & ",''," & iJournalId & "," & WoSandScopus.s_GetYearOrScopusYear(sData(WoSandScopus.igScopusApiDateCol)) & ",'','" & s_CleanDoi(sData(WoSandScopus.igScopusApiDoiCol)) & "','" & sData(WoSandScopus.igScopusApiPagesCol) & "'")
                    bArticleWritten = True
                End If
                Exit Sub
            Catch e As Exception
                'catches failure if a tab occurs in a text string, happened when DOI turned into abstract as the tab erased the field
            End Try

            Try
                If bgTabDelimited = True Then
                    swArticleTable.WriteLine(iArticleId & vbTab & vbTab & iJournalId & vbTab & WoSandScopus.s_GetYearOrScopusYear(sData(WoSandScopus.igScopusApiDateCol)) & vbTab & vbTab & s_CleanDoi(sData(WoSandScopus.igScopusApiDoiCol)) & vbTab)
                    bArticleWritten = True
                Else
                    swArticleTable.WriteLine(iArticleId & ",''," & iJournalId & "," & WoSandScopus.s_GetYearOrScopusYear(sData(WoSandScopus.igScopusApiDateCol)) & ",'','" & s_CleanDoi(sData(WoSandScopus.igScopusApiDoiCol)) & "',''")
                    bArticleWritten = True
                End If
                Exit Sub
            Catch e As Exception
                'catches failure if a tab occurs in a text string, happened when DOI turned into abstract as the tab erased the field
            End Try

            ' If this last attempt also throws, the article gets no row and the exception is
            ' swallowed. The caller still writes its authors, institutions, keywords and
            ' citations.
            Try
                If bgTabDelimited = True Then
                    swArticleTable.WriteLine(iArticleId & vbTab & vbTab & iJournalId & vbTab & WoSandScopus.s_GetYearOrScopusYear(sData(WoSandScopus.igScopusApiDateCol)) & vbTab & vbTab & vbTab)
                    bArticleWritten = True
                Else
                    swArticleTable.WriteLine(iArticleId & ",''," & iJournalId & "," & WoSandScopus.s_GetYearOrScopusYear(sData(WoSandScopus.igScopusApiDateCol)) & ",'','',''")
                    bArticleWritten = True
                End If
            Catch e As Exception
                'catches failure if a tab occurs in a text string, happened when DOI turned into abstract as the tab erased the field
            End Try

        End If 'gbSaveAsSql

    End Sub

    '*******************************************************************************
    'WriteAuthorSqlHeaders
    '
    'Write Author information
    Private Sub WriteAuthorSqlHeaders(ByRef swAuthorTable As System.IO.StreamWriter,
                                      ByVal iDatabaseType As Int32,
                                      Optional bStartWrite As Boolean = True)

        ' Header columns have to match the rows WriteAuthorsToDatabase writes: id, first name,
        ' last name.
        If bgSaveAsSQL = True Then      'Write the header only in the SQL file
            If iDatabaseType = igDatabaseTypeMySql Then
                swAuthorTable.WriteLine("CREATE TABLE IF NOT EXISTS `authors` (")
                swAuthorTable.WriteLine("  `author_id` BIGINT NOT NULL,")
                swAuthorTable.WriteLine("  `first_name` VARCHAR(" & igFirstNameLengthMax & "),")
                swAuthorTable.WriteLine("  `last_name` VARCHAR(" & igLastNameLengthMax & "),")
                swAuthorTable.WriteLine("  PRIMARY KEY (`author_id`),")
                swAuthorTable.WriteLine("  UNIQUE KEY `author_id_UNIQUE` (`author_id`)")
                swAuthorTable.WriteLine(") ENGINE=InnoDB AUTO_INCREMENT=2513 DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_0900_ai_ci;")
                If bStartWrite = True Then swAuthorTable.WriteLine("LOCK TABLES `authors` WRITE")
            ElseIf iDatabaseType = igDatabaseTypeSQLite Then
                swAuthorTable.WriteLine("CREATE TABLE IF NOT EXISTS `authors` (")
                swAuthorTable.WriteLine("  `author_id` BIGINT NOT NULL,")
                swAuthorTable.WriteLine("  `first_name` VARCHAR(" & igFirstNameLengthMax & "),")
                swAuthorTable.WriteLine("  `last_name` VARCHAR(" & igLastNameLengthMax & "),")
                swAuthorTable.WriteLine("  PRIMARY KEY (`author_id`),")
                swAuthorTable.WriteLine("  UNIQUE (`author_id`)")
                swAuthorTable.WriteLine(");")
                If bStartWrite = True Then swAuthorTable.WriteLine("LOCK TABLES `authors` WRITE")
            End If

            'or include the header only in a csv file
        Else
            If bgTabDelimited = True Then
                swAuthorTable.WriteLine("author_id" & vbTab & "first_name" & vbTab & "last_name")
            Else
                swAuthorTable.WriteLine("'author_id','first_name','last_name'")
            End If
        End If

    End Sub

    '*******************************************************************************
    'WriteAuthorArticleSqlHeaders
    '
    'Write Author Article relational table headers
    Private Sub WriteAuthorArticleSqlHeaders(ByRef swAuthorArticleTable As System.IO.StreamWriter,
                                             ByVal iDatabaseType As Int32,
                                             Optional bStartWrite As Boolean = True)

        ' In MySQL the first column is an AUTO_INCREMENT key, filled by the NULL that each SQL row
        ' starts with. The tab header has no such column, matching the two-value tab rows, while
        ' the comma header and rows carry it as NULL.
        If bgSaveAsSQL = True Then      'Write the header only in the SQL file
            If iDatabaseType = igDatabaseTypeMySql Then
                swAuthorArticleTable.WriteLine("CREATE TABLE IF NOT EXISTS `author_article` (")
                swAuthorArticleTable.WriteLine("  `author_article_id` BIGINT NOT NULL AUTO_INCREMENT,")
                swAuthorArticleTable.WriteLine("  `author_id` BIGINT NOT NULL,")
                swAuthorArticleTable.WriteLine("  `article_id` BIGINT NOT NULL,")
                swAuthorArticleTable.WriteLine("  PRIMARY KEY (`author_article_id`),")
                swAuthorArticleTable.WriteLine("  FOREIGN KEY (`article_id`) REFERENCES articles(`article_id`),")
                swAuthorArticleTable.WriteLine("  FOREIGN KEY (`author_id`) REFERENCES authors(`author_id`),")
                swAuthorArticleTable.WriteLine("  UNIQUE KEY `author_article_id_UNIQUE` (`author_article_id`),")
                ' The (author_id, article_id) unique key rejects a repeated pair.
                ' WriteAuthorsToDatabase blanks duplicate ids within one article before writing.
                swAuthorArticleTable.WriteLine("  UNIQUE KEY `author_scopus_UNIQUE` (`author_id`,`article_id`)")
                swAuthorArticleTable.WriteLine(") ENGINE=InnoDB AUTO_INCREMENT=2513 DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_0900_ai_ci;")
                If bStartWrite = True Then swAuthorArticleTable.WriteLine("LOCK TABLES `author_article` WRITE")
            ElseIf iDatabaseType = igDatabaseTypeSQLite Then
                swAuthorArticleTable.WriteLine("CREATE TABLE IF NOT EXISTS `author_article` (")
                swAuthorArticleTable.WriteLine("  `author_id` BIGINT NOT NULL,")
                swAuthorArticleTable.WriteLine("  `article_id` BIGINT NOT NULL,")
                swAuthorArticleTable.WriteLine("  FOREIGN KEY (`article_id`) REFERENCES articles(`article_id`),")
                swAuthorArticleTable.WriteLine("  FOREIGN KEY (`author_id`) REFERENCES authors(`author_id`),")
                swAuthorArticleTable.WriteLine("  UNIQUE (`author_id`,`article_id`)")
                swAuthorArticleTable.WriteLine(");")
                If bStartWrite = True Then swAuthorArticleTable.WriteLine("LOCK TABLES `author_article` WRITE")
            End If

            'or include the header only in a csv file
        Else
            If bgTabDelimited = True Then
                swAuthorArticleTable.WriteLine("author_id" & vbTab & "article_id")
            Else
                swAuthorArticleTable.WriteLine("'author_article_id','author_id','article_id'")
            End If
        End If

    End Sub

    '*******************************************************************************
    'WriteAuthorsToDatabase
    '
    'Converts Authors and Author id list to insert commands for Author and multiple records for AuthorArticle table
    Private Sub WriteAuthorsToDatabase(ByRef sData() As String,
                                       ByVal iArticleId As Int64,
                                       ByRef swAuthorTable As System.IO.StreamWriter,
                                       ByRef bAuthorWritten As Boolean,
                                       ByRef swAuthorArticleTable As System.IO.StreamWriter,
                                       ByRef bAuthorArticleWritten As Boolean)

        ' Author ids, first names and full names are parallel "|" lists. Only positions up to the
        ' end of the shortest list are used, so surplus entries in longer lists are ignored. The
        ' Static counters belong to this instance and carry on across files and folders.
        Static iAuthorInsertCount As Int32
        Static iAuthorArticleInsertCount As Int32

        If sData(WoSandScopus.igScopusApiAuthorIdsCol) = "" Then Exit Sub 'some articles do not have an author id
        Dim iAuthorId As Int64, sLastName As String

        Dim dataId() As String = Split(sData(WoSandScopus.igScopusApiAuthorIdsCol), "|")
        Dim dataFirst() As String = Split(sData(WoSandScopus.igScopusApiAuthorFirstNamesCol), "|")
        Dim dataFull() As String = Split(sData(WoSandScopus.igScopusApiAuthorNamesCol), "|")

        'make sure the arrays are cleaned up and adjusted so they are all the same length
        '4 scenarios - first 3 cover the most common where there is only one author or a pair
        '2 or 3 differ only by first or last, overkill
        Dim sValue As String = Math.Min(Math.Min(UBound(dataId), UBound(dataFirst)), UBound(dataFull))
        ' Duplicate ids are blanked to "0" so that the id > 0 test below skips them. Example for
        ' two authors: "12|12" becomes "12|0", and author 12 is linked to the article once.
        Select Case sValue
            Case Is = 0 'do nothing as only one entry for all lists
            Case Is = 1 'if the first pairs are the same then remove the second
                If Val(dataId(0)) = Val(dataId(1)) Then
                    dataId(1) = "0"
                End If
            Case Is = 2 'if they equal either of the others then remove them
                If Val(dataId(0)) = Val(dataId(1)) Then
                    dataId(1) = "0"
                End If
                If Val(dataId(1)) = Val(dataId(2)) Then
                    dataId(2) = "0"
                End If
                If Val(dataId(0)) = Val(dataId(2)) Then
                    dataId(2) = "0"
                End If
            Case Else  'each dataset has a different number of entries so need to align
                'first convert the dataset id part into an array of long values for sorting
                'creat an array to use with the index sort routine
                Dim dataNum(sValue) As Int64
                Dim dataIndex(sValue) As Int32
                For i As Int32 = 0 To sValue
                    dataNum(i) = Val(dataId(i))
                    dataIndex(i) = i
                Next
                ' The comparison below reads dataNum through dataIndex, so it relies on
                ' QuickSortLongViaIndex ordering dataIndex while dataNum stays in place. Of each
                ' run of equal ids, all but the last in sorted order are set to "0".
                Call Sort.QuickSortLongViaIndex(dataNum, dataIndex, 0, sValue)
                'scan to remove duplicate entries in the id and skip them in the other datasets too
                For i As Int32 = 1 To sValue
                    If dataNum(dataIndex(i)) = dataNum(dataIndex(i - 1)) Then
                        dataId(dataIndex(i - 1)) = "0"
                    End If
                Next
        End Select

        For i As Int32 = 0 To sValue
            ' Val gives 0 for empty or non-numeric text, so such entries are skipped the same way
            ' as blanked duplicates.
            iAuthorId = Val(dataId(i))
            If iAuthorId > 0 Then

                'Do the Author table first
                Dim iOriginalAuthorIdCount As Int32 = igAuthorIdCount
                If igAuthorIdCount = igAuthorMax Then
                    igAuthorMax *= 2
                    ReDim Preserve igAuthorId(igAuthorMax)
                    ReDim Preserve igAuthorIdLessPtr(igAuthorMax)
                    ReDim Preserve igAuthorIdMorePtr(igAuthorMax)
                End If
                Trie.i_GetTriePositionForLong(iAuthorId, igAuthorId, igAuthorIdLessPtr, igAuthorIdMorePtr, igAuthorIdCount, False)
                'output into file if distinct id number (should be a check on the name as well?)
                If iOriginalAuthorIdCount <> igAuthorIdCount Then

                    ' Names are escaped before the length check, so the added backslashes count
                    ' toward the caps. dataFirst(i) is changed in place.
                    sLastName = WoSandScopus.s_ExtractAuthorLastName(dataFull(i), False)   'some lastnames contain the first names!
                    MySqlFormatText(sLastName)
                    MySqlFormatText(dataFirst(i))
                    If sLastName.Length > igLastNameLengthMax Then Call TextProcessing.TruncateBeforeCharacter(sLastName, igLastNameLengthMax, " ")
                    If dataFirst(i).Length > igFirstNameLengthMax Then Call TextProcessing.TruncateBeforeCharacter(dataFirst(i), igFirstNameLengthMax, " ")

                    iAuthorInsertCount += 1
                    If bgSaveAsSQL = True Then
                        If bAuthorWritten = True And iAuthorInsertCount Mod 1000 <> 0 Then
                            swAuthorTable.WriteLine(",(" & iAuthorId & ",'" & dataFirst(i) & "','" & sLastName & "')")
                        Else
                            swAuthorTable.WriteLine(";")
                            iAuthorInsertCount = 0
                            swAuthorTable.WriteLine("INSERT INTO `authors` VALUES")
                            swAuthorTable.WriteLine("(" & iAuthorId & ",'" & dataFirst(i) & "','" & sLastName & "')")
                            bAuthorWritten = True
                        End If

                    Else
                        If bgTabDelimited = True Then
                            swAuthorTable.WriteLine(iAuthorId & vbTab & dataFirst(i) & vbTab & sLastName)
                            bAuthorWritten = True
                        Else
                            swAuthorTable.WriteLine(iAuthorId & ",'" & dataFirst(i) & "','" & sLastName & "'")
                            bAuthorWritten = True
                        End If
                    End If 'gbSaveAsSql
                End If 'valid new author id in database

                'Write the Author Article Bridge table 
                If bgSaveAsSQL = True Then
                    iAuthorArticleInsertCount += 1
                    If bAuthorArticleWritten = True And iAuthorArticleInsertCount Mod 1000 <> 0 Then
                        swAuthorArticleTable.WriteLine(",(NULL," & iAuthorId & "," & iArticleId & ")")
                    Else
                        swAuthorArticleTable.WriteLine(";")
                        iAuthorArticleInsertCount = 0
                        swAuthorArticleTable.WriteLine("INSERT INTO `author_article` VALUES")
                        swAuthorArticleTable.WriteLine("(NULL," & iAuthorId & "," & iArticleId & ")")
                        bAuthorArticleWritten = True
                    End If

                Else
                    If bgTabDelimited = True Then
                        swAuthorArticleTable.WriteLine(iAuthorId & vbTab & iArticleId)
                        bAuthorArticleWritten = True
                    Else
                        swAuthorArticleTable.WriteLine("NULL," & iAuthorId & "," & iArticleId)
                        bAuthorArticleWritten = True
                    End If
                End If

            End If
        Next i


    End Sub

    '*******************************************************************************
    'WriteInstitutionSqlHeaders
    '
    'Write institutions table header
    Private Sub WriteInstitutionSqlHeaders(ByRef swInstitutionTable As System.IO.StreamWriter,
                                           ByVal iDatabaseType As Int32,
                                           Optional bStartWrite As Boolean = True)

        ' name_lowercase and country_lowercase hold text that WriteInstitutionsToDatabase has
        ' lower-cased and trimmed.
        If bgSaveAsSQL = True Then
            If iDatabaseType = igDatabaseTypeMySql Then
                swInstitutionTable.WriteLine("CREATE TABLE IF NOT EXISTS `institutions` (")
                swInstitutionTable.WriteLine("  `institution_id` BIGINT NOT NULL,")
                swInstitutionTable.WriteLine("  `name_lowercase` VARCHAR(" & igUniNameLengthMax & "),")
                swInstitutionTable.WriteLine("  `country_lowercase` VARCHAR(" & igCountryNameLengthMax & "),")
                swInstitutionTable.WriteLine("  PRIMARY KEY (`institution_id`)")
                swInstitutionTable.WriteLine(") ENGINE=InnoDB AUTO_INCREMENT=2513 DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_0900_ai_ci;")
                If bStartWrite = True Then swInstitutionTable.WriteLine("LOCK TABLES `institutions` WRITE")
            ElseIf iDatabaseType = igDatabaseTypeSQLite Then
                swInstitutionTable.WriteLine("CREATE TABLE IF NOT EXISTS `institutions` (")
                swInstitutionTable.WriteLine("  `institution_id` BIGINT NOT NULL,")
                swInstitutionTable.WriteLine("  `name_lowercase` VARCHAR(" & igUniNameLengthMax & "),")
                swInstitutionTable.WriteLine("  `country_lowercase` VARCHAR(" & igCountryNameLengthMax & "),")
                swInstitutionTable.WriteLine("  PRIMARY KEY (`institution_id`)")
                swInstitutionTable.WriteLine(") ;")
                If bStartWrite = True Then swInstitutionTable.WriteLine("LOCK TABLES `institutions` WRITE")
            End If
        Else
            If bgTabDelimited = True Then
                swInstitutionTable.WriteLine("institution_id" & vbTab & "name_lowercase" & vbTab & "country_lowercase")
            Else
                swInstitutionTable.WriteLine("'institution_id','name_lowercase','country_lowercase'")
            End If
        End If

    End Sub

    '*******************************************************************************
    'WriteInstitutionArticleSqlHeaders
    '
    'Write Institution Article table headers
    Private Sub WriteInstitutionArticleSqlHeaders(ByRef swInstitutionArticleTable As System.IO.StreamWriter,
                                                  ByVal iDatabaseType As Int32,
                                                  Optional bStartWrite As Boolean = True)

        ' There is no unique key on (institution_id, article_id), and WriteInstitutionsToDatabase
        ' removes no repeats, so an institution listed twice on one article gives two rows.
        If bgSaveAsSQL = True Then      'Write the header only in the SQL file
            If iDatabaseType = igDatabaseTypeMySql Then
                swInstitutionArticleTable.WriteLine("CREATE TABLE IF NOT EXISTS `institution_article` (")
                swInstitutionArticleTable.WriteLine("  `institution_article_id` BIGINT NOT NULL AUTO_INCREMENT,")
                swInstitutionArticleTable.WriteLine("  `institution_id` BIGINT NOT NULL,")
                swInstitutionArticleTable.WriteLine("  `article_id` BIGINT NOT NULL,")
                swInstitutionArticleTable.WriteLine("  PRIMARY KEY (`institution_article_id`),")
                swInstitutionArticleTable.WriteLine("  FOREIGN KEY (`institution_id`) REFERENCES institutions(`institution_id`),")
                swInstitutionArticleTable.WriteLine("  FOREIGN KEY (`article_id`) REFERENCES articles(`article_id`),")
                swInstitutionArticleTable.WriteLine("  UNIQUE KEY `institution_article_id_UNIQUE` (`institution_article_id`)")
                swInstitutionArticleTable.WriteLine(") ENGINE=InnoDB AUTO_INCREMENT=2513 DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_0900_ai_ci;")
                If bStartWrite = True Then swInstitutionArticleTable.WriteLine("LOCK TABLES `institution_article` WRITE")
            ElseIf iDatabaseType = igDatabaseTypeSQLite Then
                swInstitutionArticleTable.WriteLine("CREATE TABLE IF NOT EXISTS `institution_article` (")
                swInstitutionArticleTable.WriteLine("  `institution_id` BIGINT NOT NULL,")
                swInstitutionArticleTable.WriteLine("  `article_id` BIGINT NOT NULL,")
                swInstitutionArticleTable.WriteLine("  FOREIGN KEY (`institution_id`) REFERENCES institutions(`institution_id`),")
                swInstitutionArticleTable.WriteLine("  FOREIGN KEY (`article_id`) REFERENCES articles(`article_id`)")
                swInstitutionArticleTable.WriteLine(") ;")
                If bStartWrite = True Then swInstitutionArticleTable.WriteLine("LOCK TABLES `institution_article` WRITE")
            End If

            'or include the header only in a csv file
        Else
            If bgTabDelimited = True Then
                swInstitutionArticleTable.WriteLine("institution_id" & vbTab & "article_id")
            Else
                swInstitutionArticleTable.WriteLine("'institution_article_id','institution_id','article_id'")
            End If
        End If

    End Sub

    '*******************************************************************************
    'WriteInstitutionsToDatabase
    '
    'Convert institution id, name and country strings to insert instructions
    Private Sub WriteInstitutionsToDatabase(ByRef sData() As String, ByVal iArticleId As Int64, ByRef swInstitutionTable As System.IO.StreamWriter,
                                            ByRef bInstitutionWritten As Boolean,
                                            ByRef swInstitutionArticleTable As System.IO.StreamWriter,
                                            ByRef bInstitutionArticleWritten As Boolean)

        ' Institution ids, names and countries are parallel "|" lists, and only positions up to
        ' the end of the shortest list are used. Ids go through CInt, so a value beyond the Int32
        ' range throws OverflowException.
        Static iInstitutionInsertCount As Int32
        Static iInstitutionArticleInsertCount As Int32

        If sData(WoSandScopus.igScopusApiAffiliationIdsCol) = "" Then Exit Sub
        Dim iInstitutionId As Int32
        Dim dataId() As String = Split(sData(WoSandScopus.igScopusApiAffiliationIdsCol), "|")
        Dim dataName() As String = Split(sData(WoSandScopus.igScopusApiAffiliationNamesCol), "|")
        Dim dataCountry() As String = Split(sData(WoSandScopus.igScopusApiCountryCol), "|")
        Dim symin As String = Math.Min(Math.Min(UBound(dataId), UBound(dataName)), UBound(dataCountry))
        For iLoop As Int32 = 0 To CInt(symin)
            iInstitutionId = CInt(Val(dataId(iLoop)))
            ' Zero and non-numeric ids are skipped for both the institution and the bridge table.
            If iInstitutionId > 0 Then

                'write the institution table - do this first as we need to skip blank institution records
                Dim iOriginalInstitutionIdCount As Int32 = igInstitutionIdCount
                If igInstitutionIdCount = igInstitutionMax Then
                    igInstitutionMax *= 2
                    ReDim Preserve igInstitutionId(igInstitutionMax)
                    ReDim Preserve igInstitutionIdLessPtr(igInstitutionMax)
                    ReDim Preserve igInstitutionIdMorePtr(igInstitutionMax)
                End If
                Trie.i_GetTriePositionForInteger(iInstitutionId, igInstitutionId, igInstitutionIdLessPtr, igInstitutionIdMorePtr, igInstitutionIdCount, 0)
                'output into file if distinct id number (should be a check on the name as well?)
                If iOriginalInstitutionIdCount <> igInstitutionIdCount Then
                    ' Lower-casing, trimming and escaping happen only the first time an id is
                    ' seen, so the stored name and country come from that article.
                    dataName(iLoop) = dataName(iLoop).ToLower.Trim   'some of the SciVerse names are different depending on comma placement
                    MySqlFormatText(dataName(iLoop))
                    If dataName(iLoop).Length > igUniNameLengthMax Then Call TextProcessing.TruncateBeforeCharacter(dataName(iLoop), igUniNameLengthMax, " ")
                    dataCountry(iLoop) = dataCountry(iLoop).ToLower.Trim
                    MySqlFormatText(dataCountry(iLoop))
                    If dataCountry(iLoop).Length > igCountryNameLengthMax Then Call TextProcessing.TruncateBeforeCharacter(dataCountry(iLoop), igCountryNameLengthMax, " ")

                    'write the institution table (Note bgSaveAsSql is no longer checked before this routine is called!)
                    iInstitutionInsertCount += 1
                    If bgSaveAsSQL = True Then
                        If bInstitutionWritten = True And iInstitutionInsertCount Mod 1000 <> 0 Then
                            swInstitutionTable.WriteLine(",(" & iInstitutionId & ",'" & dataName(iLoop) & "','" & dataCountry(iLoop) & "')")
                        Else
                            swInstitutionTable.WriteLine(";")
                            iInstitutionInsertCount = 0
                            swInstitutionTable.WriteLine("INSERT INTO `institutions` VALUES")
                            swInstitutionTable.WriteLine("(" & iInstitutionId & ",'" & dataName(iLoop) & "','" & dataCountry(iLoop) & "')")
                            bInstitutionWritten = True
                        End If
                    Else
                        If bgTabDelimited = True Then
                            swInstitutionTable.WriteLine(iInstitutionId & vbTab & dataName(iLoop) & vbTab & dataCountry(iLoop))
                            bInstitutionWritten = True
                        Else
                            swInstitutionTable.WriteLine(iInstitutionId & ",'" & dataName(iLoop) & "','" & dataCountry(iLoop) & "'")
                            bInstitutionWritten = True
                        End If
                    End If

                End If

                'write the Institution article Array 
                iInstitutionArticleInsertCount += 1
                If bgSaveAsSQL = True Then
                    If bInstitutionArticleWritten = True And iInstitutionArticleInsertCount Mod 1000 <> 0 Then
                        swInstitutionArticleTable.WriteLine(",(NULL," & iInstitutionId & "," & iArticleId & ")")
                    Else
                        swInstitutionArticleTable.WriteLine(";")
                        iInstitutionArticleInsertCount = 0
                        swInstitutionArticleTable.WriteLine("INSERT INTO `institution_article` VALUES")
                        swInstitutionArticleTable.WriteLine("(NULL," & iInstitutionId & "," & iArticleId & ")")
                        bInstitutionArticleWritten = True
                    End If
                Else
                    If bgTabDelimited = True Then
                        swInstitutionArticleTable.WriteLine(iInstitutionId & vbTab & iArticleId)
                        bInstitutionArticleWritten = True
                    Else
                        swInstitutionArticleTable.WriteLine("NULL," & iInstitutionId & "," & iArticleId)
                        bInstitutionArticleWritten = True
                    End If
                End If

            End If
        Next

    End Sub

    '*******************************************************************************
    'WriteKeywordArticleSqlHeaders
    '
    'Write keyword article table headers
    Private Sub WriteKeywordArticleSqlHeaders(ByRef swKeywordArticleTable As System.IO.StreamWriter,
                                              ByVal iDatabaseType As Int32,
                                              Optional bStartWrite As Boolean = True)

        ' The (keyword, article_id) unique key rejects a repeated pair. WriteKeywordsToDatabase
        ' drops repeats within one article before writing.
        If bgSaveAsSQL = True Then      'Write the header only in the SQL file
            If iDatabaseType = igDatabaseTypeMySql Then
                swKeywordArticleTable.WriteLine("CREATE TABLE IF NOT EXISTS `keyword_article` (")
                swKeywordArticleTable.WriteLine("  `keyword_article_id` BIGINT NOT NULL AUTO_INCREMENT,")
                swKeywordArticleTable.WriteLine("  `keyword` VARCHAR(" & igKeywordLengthMax & ") NOT NULL,")
                swKeywordArticleTable.WriteLine("  `article_id` BIGINT NOT NULL,")
                swKeywordArticleTable.WriteLine("  PRIMARY KEY (`keyword_article_id`),")
                swKeywordArticleTable.WriteLine("  FOREIGN KEY (`article_id`) REFERENCES articles(`article_id`),")
                swKeywordArticleTable.WriteLine("  UNIQUE KEY `keyword_article_id_UNIQUE` (`keyword_article_id`),")
                swKeywordArticleTable.WriteLine("  UNIQUE KEY `keyword_article_UNIQUE` (`keyword`,`article_id`)")
                swKeywordArticleTable.WriteLine(") ENGINE=InnoDB AUTO_INCREMENT=2513 DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_0900_ai_ci;")
                If bStartWrite = True Then swKeywordArticleTable.WriteLine("LOCK TABLES `keyword_article` WRITE")
            ElseIf iDatabaseType = igDatabaseTypeSQLite Then
                swKeywordArticleTable.WriteLine("CREATE TABLE IF NOT EXISTS `keyword_article` (")
                swKeywordArticleTable.WriteLine("  `keyword` VARCHAR(" & igKeywordLengthMax & ") NOT NULL,")
                swKeywordArticleTable.WriteLine("  `article_id` BIGINT NOT NULL,")
                swKeywordArticleTable.WriteLine("  FOREIGN KEY (`article_id`) REFERENCES articles(`article_id`),")
                swKeywordArticleTable.WriteLine("  UNIQUE (`keyword`,`article_id`)")
                swKeywordArticleTable.WriteLine(") ;")
                If bStartWrite = True Then swKeywordArticleTable.WriteLine("LOCK TABLES `keyword_article` WRITE")
            End If

            'or include the header only in a csv file
        Else
            If bgTabDelimited = True Then
                swKeywordArticleTable.WriteLine("keyword" & vbTab & "article_id")
            Else
                swKeywordArticleTable.WriteLine("'keyword_article_id','keyword','article_id'")
            End If
        End If

    End Sub

    '*******************************************************************************
    'WriteKeywordsToDatabase
    '
    'Converts Array of Keywords record to insert commands, and removes duplicates
    Private Sub WriteKeywordsToDatabase(ByRef sData() As String,
                                         ByVal iArticleId As Int64,
                                         ByRef swKeywordArticleTable As System.IO.StreamWriter,
                                         ByRef bKeywordArticleWritten As Boolean)

        ' Keywords are lower-cased, trimmed, escaped, stripped of accents and cut to
        ' igKeywordLengthMax, then sorted through iKeywordOrder so that equal neighbours can be
        ' dropped. Example: "Fish|fish |Cod" writes cod and fish. The comparison uses the final,
        ' truncated text, so two keywords that differ only past the cap count as one.
        Static iKeywordArticleInsertCount As Int32

        If sData(WoSandScopus.igScopusApiKeywordsCol) = "" Then Exit Sub 'skip articles without keywords

        Dim dataKeywords() As String = Split(sData(WoSandScopus.igScopusApiKeywordsCol), "|")
        Dim iKeywordOrder(UBound(dataKeywords)) As Int32 'used for QuickSortViaIndex routine as sorting function
        For iKeyword As Int32 = 0 To UBound(dataKeywords)
            dataKeywords(iKeyword) = dataKeywords(iKeyword).ToLower.Trim
            ' Empty entries stay in the list for the sort but are never written.
            If dataKeywords(iKeyword).Length > 0 Then
                MySqlFormatText(dataKeywords(iKeyword))
                dataKeywords(iKeyword) = s_StripAccentMarks(dataKeywords(iKeyword))
                If dataKeywords(iKeyword).Length > igKeywordLengthMax Then Call TextProcessing.TruncateBeforeCharacter(dataKeywords(iKeyword), igKeywordLengthMax, " ")
            End If
            iKeywordOrder(iKeyword) = iKeyword
        Next
        ' A single keyword needs no sort, and iKeywordOrder keeps the identity order.
        If UBound(dataKeywords) > 0 Then Sort.QuickSortStringsViaIndex(dataKeywords, iKeywordOrder, 0, UBound(dataKeywords)) 'sort the list alphabetically
        For i As Int32 = 0 To UBound(dataKeywords)
            If dataKeywords(iKeywordOrder(i)).Length > 0 Then
                If i = 0 OrElse dataKeywords(iKeywordOrder(i)) <> dataKeywords(iKeywordOrder(i - 1)) Then
                    iKeywordArticleInsertCount += 1
                    'write the Keyword article table if not the same key word as the last word
                    If bgSaveAsSQL = True Then
                        If bKeywordArticleWritten = True And iKeywordArticleInsertCount Mod 1000 <> 0 Then
                            swKeywordArticleTable.WriteLine(",(NULL,'" & dataKeywords(iKeywordOrder(i)) & "'," & iArticleId & ")")
                        Else
                            swKeywordArticleTable.WriteLine(";")
                            iKeywordArticleInsertCount = 0
                            swKeywordArticleTable.WriteLine("INSERT INTO `keyword_article` VALUES")
                            swKeywordArticleTable.WriteLine("(NULL,'" & dataKeywords(iKeywordOrder(i)) & "'," & iArticleId & ")")
                            bKeywordArticleWritten = True
                        End If
                    Else
                        If bgTabDelimited = True Then
                            swKeywordArticleTable.WriteLine(dataKeywords(iKeywordOrder(i)) & vbTab & iArticleId)
                            bKeywordArticleWritten = True
                        Else
                            swKeywordArticleTable.WriteLine("NULL,'" & dataKeywords(iKeywordOrder(i)) & "'," & iArticleId)
                            bKeywordArticleWritten = True
                        End If
                    End If
                End If
            End If
        Next

    End Sub

    '*******************************************************************************
    'WriteIssnSqlHeaders
    '
    'Write Issn Headers journal
    Private Sub WriteIssnSqlHeaders(ByRef swIssnTable As System.IO.StreamWriter,
                                    ByVal iDatabaseType As Int32,
                                    Optional bStartWrite As Boolean = True)

        If bgSaveAsSQL = True Then
            If iDatabaseType = igDatabaseTypeMySql Then
                swIssnTable.WriteLine("CREATE TABLE IF NOT EXISTS `issn` (")
                swIssnTable.WriteLine("  `issn` VARCHAR(8),")
                swIssnTable.WriteLine("  `journal_ID` INT,")
                swIssnTable.WriteLine("  PRIMARY KEY (`issn`),")
                swIssnTable.WriteLine("  FOREIGN KEY (`journal_ID`) REFERENCES journals(`journal_ID`)")
                swIssnTable.WriteLine(") ENGINE=InnoDB AUTO_INCREMENT=2513 DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_0900_ai_ci;")
                If bStartWrite = True Then swIssnTable.WriteLine("LOCK TABLES `issn` WRITE")
            ElseIf iDatabaseType = igDatabaseTypeSQLite Then
                swIssnTable.WriteLine("CREATE TABLE IF NOT EXISTS `issn` (")
                swIssnTable.WriteLine("  `issn` VARCHAR(8),")
                swIssnTable.WriteLine("  `journal_ID` INT,")
                swIssnTable.WriteLine("  PRIMARY KEY (`issn`),")
                swIssnTable.WriteLine("  FOREIGN KEY (`journal_ID`) REFERENCES journals(`journal_ID`)")
                swIssnTable.WriteLine(") ;")
                If bStartWrite = True Then swIssnTable.WriteLine("LOCK TABLES `issn` WRITE")
            End If
        Else
            If bgTabDelimited = True Then
                swIssnTable.WriteLine("issn" & vbTab & "journal_ID")
            Else
                swIssnTable.WriteLine("'issn','journal_ID'")
            End If
        End If

    End Sub
    '*******************************************************************************
    'WriteIssnsToDatabase
    '
    'Converts Issn record to insert commands
    Private Sub WriteIssnsToDatabase(ByRef sData() As String,
                                     ByVal iJournalId As Int32,
                                     ByRef swIssnTable As System.IO.StreamWriter,
                                     ByRef bIssnWritten As Boolean)

        ' Called only for a journal id first created for this row. Every listed ISSN of up to
        ' igIssnLengthMax characters is written with that id, in the text as given and escaped,
        ' without the upper-casing used for the index.
        Static iIssnInsertCount As Int32

        If sData(WoSandScopus.igScopusApiIssnCol) = "" Then Exit Sub 'Checkthat the fields exist
        Dim iIssnOriginalCount As Int32 = igJournalNameCount
        Dim dataIssn() As String = Split(sData(WoSandScopus.igScopusApiIssnCol), "|")
        For iLoop As Int32 = 0 To UBound(dataIssn)
            MySqlFormatText(dataIssn(iLoop))
            ' Entries longer than 8 characters, such as a hyphenated form, are skipped here just
            ' as in the index.
            If dataIssn(iLoop).Length <= igIssnLengthMax Then   ' only do the issn, journal id if the Issn length is correct

                'write the issn table
                iIssnInsertCount += 1
                If bgSaveAsSQL = True Then
                    If bIssnWritten = True And iIssnInsertCount Mod 1000 <> 0 Then
                        swIssnTable.WriteLine(",('" & dataIssn(iLoop) & "'," & iJournalId & ")")
                    Else
                        swIssnTable.WriteLine(";")
                        iIssnInsertCount = 0
                        swIssnTable.WriteLine("INSERT INTO `issn` VALUES")
                        swIssnTable.WriteLine("('" & dataIssn(iLoop) & "'," & iJournalId & ")")
                        bIssnWritten = True
                    End If
                Else
                    If bgTabDelimited = True Then
                        swIssnTable.WriteLine(dataIssn(iLoop) & vbTab & iJournalId)
                        bIssnWritten = True
                    Else
                        swIssnTable.WriteLine("'" & dataIssn(iLoop) & "'," & iJournalId)
                        bIssnWritten = True
                    End If
                End If
            End If
        Next

    End Sub


    '*******************************************************************************
    'WriteJournalSqlHeaders
    '
    'Write journal table header
    Private Sub WriteJournalSqlHeaders(ByRef swJournalTable As System.IO.StreamWriter,
                                       ByVal iDatabaseType As Int32,
                                       Optional bStartWrite As Boolean = True)

        If bgSaveAsSQL = True Then
            If iDatabaseType = igDatabaseTypeMySql Then
                swJournalTable.WriteLine("CREATE TABLE IF NOT EXISTS `journals` (")
                swJournalTable.WriteLine("  `journal_id` INT,")
                swJournalTable.WriteLine("  `journal_name` VARCHAR(" & igJournalNameLengthMax & ") NOT NULL,")
                swJournalTable.WriteLine("  PRIMARY KEY (`journal_id`),")
                swJournalTable.WriteLine("  UNIQUE KEY `journal_id_UNIQUE` (`journal_id`)")
                swJournalTable.WriteLine(") ENGINE=InnoDB AUTO_INCREMENT=2513 DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_0900_ai_ci;")
                If bStartWrite = True Then swJournalTable.WriteLine("LOCK TABLES `journals` WRITE")
            ElseIf iDatabaseType = igDatabaseTypeSQLite Then
                swJournalTable.WriteLine("CREATE TABLE IF NOT EXISTS `journals` (")
                swJournalTable.WriteLine("  `journal_id` INT,")
                swJournalTable.WriteLine("  `journal_name` VARCHAR(" & igJournalNameLengthMax & ") NOT NULL,")
                swJournalTable.WriteLine("  PRIMARY KEY (`journal_id`),")
                swJournalTable.WriteLine("  UNIQUE (`journal_id`)")
                swJournalTable.WriteLine(") ;")
                If bStartWrite = True Then swJournalTable.WriteLine("LOCK TABLES `journals` WRITE")
            End If
        Else
            If bgTabDelimited = True Then
                swJournalTable.WriteLine("journal_id" & vbTab & "journal_name")
            Else
                swJournalTable.WriteLine("'journal_id','journal_name'")
            End If
        End If

    End Sub

    '*******************************************************************************
    'WriteJournalToDatabase
    '
    'Converts journal record to insert commands
    Private Sub WriteJournalToDatabase(ByRef sData() As String, iJournalId As Int32, ByRef swJournalTable As System.IO.StreamWriter,
                                       ByRef bJournalWritten As Boolean)

        ' Writes the normalised name the caller prepared. It is called once per new journal id, so
        ' aliases found later never get rows.
        Static iJournalInsertCount As Int32

        iJournalInsertCount += 1
        If bgSaveAsSQL = True Then
            If bJournalWritten = True And iJournalInsertCount Mod 1000 <> 0 Then
                swJournalTable.WriteLine(",(" & iJournalId & ",'" & sData(WoSandScopus.igScopusApiPublicationCol) & "')")
            Else
                swJournalTable.WriteLine(";")
                iJournalInsertCount = 0
                swJournalTable.WriteLine("INSERT INTO `journals` VALUES")
                swJournalTable.WriteLine("(" & iJournalId & ",'" & sData(WoSandScopus.igScopusApiPublicationCol) & "')")
                bJournalWritten = True
            End If
        Else
            If bgTabDelimited = True Then
                swJournalTable.WriteLine(iJournalId & vbTab & sData(WoSandScopus.igScopusApiPublicationCol))
                bJournalWritten = True
            Else
                swJournalTable.WriteLine(iJournalId & ",'" & sData(WoSandScopus.igScopusApiPublicationCol) & "'")
                bJournalWritten = True
            End If
        End If

    End Sub


    '*******************************************************************************
    'WriteYearCitesSqlHeaders
    '
    'Write Year Cites Sql Headers
    Private Sub WriteYearCitesSqlHeaders(ByRef swYearCitesTable As System.IO.StreamWriter, ByVal iDatabaseType As Int32, Optional bStartWrite As Boolean = True)

        ' The tab header calls the year column "year" while the table column is
        ' citation_count_year. Both load commands drop the header line, so only the column order
        ' counts.
        If bgSaveAsSQL = True Then      'Write the header only in the SQL file
            If iDatabaseType = igDatabaseTypeMySql Then
                swYearCitesTable.WriteLine("CREATE TABLE IF NOT EXISTS `article_year_cites` (")
                swYearCitesTable.WriteLine("  `article_year_citations` INT NOT NULL AUTO_INCREMENT,")
                swYearCitesTable.WriteLine("  `article_id` BIGINT NOT NULL,")
                swYearCitesTable.WriteLine("  `citation_count_year` SMALLINT NOT NULL,")
                swYearCitesTable.WriteLine("  `citations` MEDIUMINT NOT NULL,")
                swYearCitesTable.WriteLine("  PRIMARY KEY (`article_year_citations`),")
                swYearCitesTable.WriteLine("  FOREIGN KEY (`article_id`) REFERENCES articles(`article_id`),")
                swYearCitesTable.WriteLine("  UNIQUE KEY `article_year_citations_UNIQUE` (`article_year_citations`),")
                swYearCitesTable.WriteLine("  UNIQUE KEY `article_year_UNIQUE` (`article_id`,`citation_count_year`)")
                swYearCitesTable.WriteLine(") ENGINE=InnoDB AUTO_INCREMENT=2513 DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_0900_ai_ci;")
                If bStartWrite = True Then swYearCitesTable.WriteLine("LOCK TABLES `article_year_cites` WRITE")
            ElseIf iDatabaseType = igDatabaseTypeSQLite Then
                swYearCitesTable.WriteLine("CREATE TABLE IF NOT EXISTS `article_year_cites` (")
                swYearCitesTable.WriteLine("  `article_id` BIGINT NOT NULL,")
                swYearCitesTable.WriteLine("  `citation_count_year` SMALLINT NOT NULL,")
                swYearCitesTable.WriteLine("  `citations` MEDIUMINT NOT NULL,")
                swYearCitesTable.WriteLine("  FOREIGN KEY (`article_id`) REFERENCES articles(`article_id`),")
                swYearCitesTable.WriteLine("  UNIQUE (`article_id`,`citation_count_year`)")
                swYearCitesTable.WriteLine(") ;")
                If bStartWrite = True Then swYearCitesTable.WriteLine("LOCK TABLES `article_year_cites` WRITE")
            End If
        Else
            If bgTabDelimited = True Then
                swYearCitesTable.WriteLine("article_id" & vbTab & "year" & vbTab & "citations")
            Else
                swYearCitesTable.WriteLine("'article_year_citations','article_id','year','citations'")
            End If
        End If

    End Sub

    '*******************************************************************************
    'WriteYearCitesToDatabase
    '
    'Write total cites
    Private Sub WriteYearCitesToDatabase(ByRef sData() As String, ByVal iArticleId As Int64, ByVal iDataYear As Int32, ByRef swYearCitesTable As System.IO.StreamWriter, ByRef bYearCitesWritten As Boolean)

        ' One row per article, with iDataYear as the year the count was taken rather than the
        ' publication year. The (article_id, citation_count_year) unique pair allows one count for
        ' each article and data year.
        Static iYearCitesInsertCount As Int32

        If sData(WoSandScopus.igScopusApiCitedByCol) = "" Then Exit Sub 'Checkthat the fields exist
        Dim iCitations As Int32
        Try
            ' Val returns 0 for text that does not start with a number, so such a count is written
            ' as 0. A value CInt cannot convert, such as one beyond the Int32 range, lands in the
            ' Catch and the row is skipped.
            iCitations = CInt(Val(sData(WoSandScopus.igScopusApiCitedByCol)))
        Catch eEx As Exception
            Exit Sub    'if the year has a blank citation count
            'happens when cited by is blank. Solution run a blank entry filter on the raw
            'datafiles before working with them
        End Try
        iYearCitesInsertCount += 1
        'write the year cites into the database
        If bgSaveAsSQL = True Then
            If bYearCitesWritten = True And iYearCitesInsertCount Mod 1000 <> 0 Then
                swYearCitesTable.WriteLine(",(NULL," & iArticleId & "," & iDataYear & "," & iCitations & ")")
            Else
                swYearCitesTable.WriteLine(";")
                iYearCitesInsertCount = 0
                swYearCitesTable.WriteLine("INSERT INTO `article_year_cites` VALUES")
                swYearCitesTable.WriteLine("(NULL," & iArticleId & "," & iDataYear & "," & iCitations & ")")
                bYearCitesWritten = True
            End If
        Else
            If bgTabDelimited = True Then
                swYearCitesTable.WriteLine(iArticleId & vbTab & iDataYear & vbTab & iCitations)
                bYearCitesWritten = True
            Else
                swYearCitesTable.WriteLine("NULL," & iArticleId & "," & iDataYear & "," & iCitations)
                bYearCitesWritten = True
            End If
        End If

    End Sub


    '*******************************************************************************
    'WriteJournalFieldSqlHeaders
    '
    'Write journal field table header
    Private Sub WriteJournalFieldSqlHeaders(ByRef swJournalFieldTable As System.IO.StreamWriter,
                                            ByVal iDatabaseType As Int32,
                                            Optional bStartWrite As Boolean = True)

        ' field holds the code read from the data file's name, as a SMALLINT.
        If bgSaveAsSQL = True Then
            If iDatabaseType = igDatabaseTypeMySql Then
                swJournalFieldTable.WriteLine("CREATE TABLE IF NOT EXISTS `journal_field` (")
                swJournalFieldTable.WriteLine("  `journal_field` MEDIUMINT NOT NULL AUTO_INCREMENT,")
                swJournalFieldTable.WriteLine("  `journal_id` INT NOT NULL,")
                swJournalFieldTable.WriteLine("  `field` SMALLINT NOT NULL,")
                swJournalFieldTable.WriteLine("  PRIMARY KEY (`journal_field`),")
                swJournalFieldTable.WriteLine("  FOREIGN KEY (`journal_id`) REFERENCES journals(`journal_id`),")
                swJournalFieldTable.WriteLine("  UNIQUE KEY `journalfield_UNIQUE` (`journal_field`),")
                swJournalFieldTable.WriteLine("  UNIQUE KEY `journal_field_UNIQUE` (`journal_id`,`field`)")
                swJournalFieldTable.WriteLine(") ENGINE=InnoDB AUTO_INCREMENT=2513 DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_0900_ai_ci;")
                If bStartWrite = True Then swJournalFieldTable.WriteLine("LOCK TABLES `journal_field` WRITE")
            ElseIf iDatabaseType = igDatabaseTypeSQLite Then
                swJournalFieldTable.WriteLine("CREATE TABLE IF NOT EXISTS `journal_field` (")
                swJournalFieldTable.WriteLine("  `journal_id` INT NOT NULL,")
                swJournalFieldTable.WriteLine("  `field` SMALLINT NOT NULL,")
                swJournalFieldTable.WriteLine("  FOREIGN KEY (`journal_id`) REFERENCES journals(`journal_id`),")
                swJournalFieldTable.WriteLine("  UNIQUE (`journal_id`,`field`)")
                swJournalFieldTable.WriteLine(") ;")
                If bStartWrite = True Then swJournalFieldTable.WriteLine("LOCK TABLES `journal_field` WRITE")
            End If
        Else
            If bgTabDelimited = True Then
                swJournalFieldTable.WriteLine("journal_id" & vbTab & "field")
            Else
                swJournalFieldTable.WriteLine("'journal_field','journal_id','field'")
            End If
        End If

    End Sub
    '*******************************************************************************
    'WriteJournalFieldTableToDatabase
    '
    'Converts journal field record to insert commands
    'Needs to write if unique combination only from the sorted list
    Private Sub WriteJournalFieldTableToDatabase(ByRef iJournalId As Int32, ByVal iField As Int32, ByRef swJournalFieldTable As System.IO.StreamWriter, ByRef bJournalFieldWritten As Boolean)

        ' Writes a journal and field pair only the first time its "journalid_field" key enters
        ' sgJournalField. The key list is saved with the indexes, so pairs written in earlier runs
        ' are not repeated. Example: journal 42 in field 1203 gives the key "42_1203". A journal
        ' id of 0 writes nothing.
        Static iJournalFieldInsertCount As Int32

        If iJournalId = 0 Then Exit Sub
        Dim sItem As String = iJournalId & "_" & iField
        Dim iJournalFieldCount As Int32 = igJournalFieldCount
        If igJournalFieldCount = igJournalFieldMax Then
            igJournalFieldMax *= 2
            ReDim Preserve sgJournalField(igJournalFieldMax)
            ReDim Preserve igJournalFieldLessPtr(igJournalFieldMax)
            ReDim Preserve igJournaFieldMorePtr(igJournalFieldMax)
        End If
        Trie.i_GetTriePositionForString(sItem, sgJournalField, igJournalFieldLessPtr, igJournaFieldMorePtr, igJournalFieldCount, False)
        ' An unchanged count means the key was already in the list.
        If iJournalFieldCount = igJournalFieldCount Then Exit Sub 'no need to write it to disk

        iJournalFieldInsertCount += 1
        If bgSaveAsSQL = True Then
            If bJournalFieldWritten = True And iJournalFieldInsertCount Mod 1000 <> 0 Then
                swJournalFieldTable.WriteLine(",(NULL," & iJournalId & "," & iField & ")")
            Else
                swJournalFieldTable.WriteLine(";")
                iJournalFieldInsertCount = 0
                swJournalFieldTable.WriteLine("INSERT INTO `journal_field` VALUES")
                swJournalFieldTable.WriteLine("(NULL," & iJournalId & "," & iField & ")")
                bJournalFieldWritten = True
            End If
        Else
            If bgTabDelimited = True Then
                swJournalFieldTable.WriteLine(iJournalId & vbTab & iField)
                bJournalFieldWritten = True
            Else
                swJournalFieldTable.WriteLine("NULL," & iJournalId & "," & iField)
                bJournalFieldWritten = True
            End If
        End If

    End Sub

End Class
