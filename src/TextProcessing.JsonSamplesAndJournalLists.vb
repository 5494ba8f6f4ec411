' Builds tab-separated text files from other text files: a sampler picks rows of a "json" file
' (first field an ID) by the hei values read for those IDs, line-by-line mergers join paired files
' side by side, and journal-list routines merge several lists into one table and append that
' table's info to other files. Each routine reads whole files with StreamReader and writes new
' files with StreamWriter. State is passed between helpers through ByRef arrays, apart from the
' static warning flag of the line merger. Lookups use trie arrays (a string array, less/more
' pointer arrays and a count) handled by i_GetTriePositionForString, called with False where a
' string must be entered, as the loader's comment states, and with True on lookup paths.
' MergeJournalLists drives AddJournalList and MergeJournalLists_AddNewInfoToOldInfo once per input
' file in order. MatchJournalNmesInScopusListsWithJournalLists builds its trie once with
' LoadStringIntoTrieAndInfo and reuses it for every file.
Option Strict Off
Option Explicit On

Partial Module TextProcessing
#Region "Form-filling procedures"
#Region "Scopus files"
    ''' <summary>
    ''' Picks about iSampleSize rows from sJsonFile, half with the lowest and half with the highest
    ''' hei values from sUoaFile, skipping IDs with no or empty json line. It writes them in random
    ''' order with two key files that map each written row back to its ID, hei and score. Arrays are
    ''' used from index 1.
    ''' </summary>
    Public Sub DraneliaCreateJsonSample(ByRef sUoaFile As String, ByVal iSampleSize As Integer, ByRef sJsonFile As String)
        Dim sUoa(), sHei() As String
        Dim iUoaPtrFromTrieMin(), iUoaPtrFromTrieMax() As Integer
        Dim iUoaCount, iUoaCountMax As Integer
        Dim iCi As Integer
        Dim dUoaHei(), dScore(), dRnd() As Double
        Dim iOoaSortOrder() As Integer
        Dim iUoaCountK, iUoaCountUsed, iCiJson As Integer
        Dim sJson() As String
        Dim srJson As System.IO.StreamReader
        Dim sJson0, sLine() As String

        'Read the hei and the score for each id.
        ReadTrieOfColumnValuesStringStringDoubleDouble(sUoaFile,
                                                       sUoa,
                                                       iUoaPtrFromTrieMin,
                                                       iUoaPtrFromTrieMax,
                                                       iUoaCount,
                                                       iUoaCountMax,
                                                       sHei,
                                                       dUoaHei,
                                                       dScore)
        ' One random number per ID: dRnd is passed to the hei sort and reused later to shuffle the
        ' output. iOoaSortOrder starts as the identity 1..iUoaCount so the sort can reorder it.
        ReDim iOoaSortOrder(iUoaCount), dRnd(iUoaCount)

        'Create a random number array.

        For iCi = 1 To iUoaCount
            iOoaSortOrder(iCi) = iCi
            dRnd(iCi) = Rnd()
        Next iCi

        'Sort on the Hei.
        QuickSort2DoubleViaIndex(dUoaHei,
                                 dRnd,
                                 iOoaSortOrder,
                                 1,
                                 iUoaCount)

        ' sJson is indexed like sUoa: each json line is stored at the trie position of its first
        ' field, so sJson(k) belongs to sUoa(k). IDs with no line stay Nothing and are skipped
        ' below. A repeated ID keeps only its last line.
        ReDim sJson(iUoaCount)
        srJson = New System.IO.StreamReader(sJsonFile)
        sJson0 = srJson.ReadLine
        Do Until sJson0 Is Nothing

            'sLine(0) contains the scopus ID.
            sLine = sJson0.Split(vbTab)
            ' Lines with no tab are ignored; an ID and at least one more field are required.
            If UBound(sLine) >= 1 Then
                iCiJson = i_GetTriePositionForString(sLine(0),
                                                     sUoa,
                                                     iUoaPtrFromTrieMin,
                                                     iUoaPtrFromTrieMax,
                                                     iUoaCount,
                                                     True)
                sJson(iCiJson) = sJson0
            End If
            sJson0 = srJson.ReadLine()
        Loop
        srJson.Close()

        'Take the first iSampleSize/2 rows. Cull those with blank json concepts and copy the rest.
        iUoaCountK = iSampleSize / 2
        Dim bUsed() As Boolean
        ReDim bUsed(iUoaCount)
        iCi = 1
        ' Walks the lower half in ascending hei and marks IDs with a non-empty json line until
        ' iUoaCountK are marked; if the half holds fewer usable rows, fewer are taken. Marks are
        ' set on the ID index, not the sort position, so the final write still finds them after
        ' the re-sort.
        Do While iCi <= CInt(iUoaCount / 2)
            If Not sJson(iOoaSortOrder(iCi)) Is Nothing Then
                If sJson(iOoaSortOrder(iCi)) <> "" Then
                    bUsed(iOoaSortOrder(iCi)) = True
                    iUoaCountUsed = iUoaCountUsed + 1
                    If iUoaCountUsed = iUoaCountK Then Exit Do
                End If
            End If
            iCi = iCi + 1
        Loop

        'Take the last iSampleSize/2 rows. Cull those with blank json concepts and copy the rest.
        iUoaCountUsed = 0
        ' Walks down from the highest hei to the middle position with a fresh counter. With 10 IDs
        ' it visits positions 10 to 5, so position 5 is visited by both walks; since bUsed is only
        ' a flag, a row marked twice is still written once.
        For iCi = iUoaCount To CInt(iUoaCount / 2) Step -1
            If Not sJson(iOoaSortOrder(iCi)) Is Nothing Then
                If sJson(iOoaSortOrder(iCi)) <> "" Then
                    bUsed(iOoaSortOrder(iCi)) = True
                    iUoaCountUsed = iUoaCountUsed + 1
                    If iUoaCountUsed = iUoaCountK Then Exit For
                End If
            End If
        Next iCi

        ' Restores the identity index and sorts it by dRnd alone, so marked rows are written in
        ' random order rather than grouped by hei, mixing low and high rows in the sample.
        For iCi = 1 To iUoaCount : iOoaSortOrder(iCi) = iCi : Next iCi
        QuickSortDoubleViaIndex(dRnd, iOoaSortOrder, 1, iUoaCount)

        Dim sw_Json As System.IO.StreamWriter
        Dim sw_JsonKey As System.IO.StreamWriter
        Dim sw_JsonFullKey As System.IO.StreamWriter
        ' Three outputs beside sJsonFile: the sample lines unchanged with no header, a key with
        ' ID, hei column and hei average, and a full key that adds the score. All three are
        ' written in the same row order, so row n of the sample matches data row n of each key.
        sw_Json = New System.IO.StreamWriter(modSiteNameExtractionAndSiteADMs.s_FilenameNewEnding(sJsonFile, "_sample3.txt"))
        sw_JsonKey = New System.IO.StreamWriter(modSiteNameExtractionAndSiteADMs.s_FilenameNewEnding(sJsonFile, "_sample_key3.txt"))
        sw_JsonFullKey = New System.IO.StreamWriter(modSiteNameExtractionAndSiteADMs.s_FilenameNewEnding(sJsonFile, "_sample_full_key3.txt"))
        sw_JsonKey.WriteLine("Scopus_Id" &
                             vbTab &
                             "Hei" &
                             vbTab &
                             "HeiAverage")

        sw_JsonFullKey.WriteLine("Scopus_Id" &
                                 vbTab &
                                 "Hei" &
                                 vbTab &
                                 "HeiAverage" &
                                 vbTab &
                                 "My Score")
        For iCi = 1 To iUoaCount
            If bUsed(iOoaSortOrder(iCi)) = True Then
                sw_Json.WriteLine(sJson(iOoaSortOrder(iCi)))
                sw_JsonKey.WriteLine(sUoa(iOoaSortOrder(iCi)) &
                                     vbTab &
                                     sHei(iOoaSortOrder(iCi)) &
                                     vbTab &
                                     Format(dUoaHei(iOoaSortOrder(iCi)), "0.000"))
                sw_JsonFullKey.WriteLine(sUoa(iOoaSortOrder(iCi)) &
                                         vbTab &
                                         sHei(iOoaSortOrder(iCi)) &
                                         vbTab &
                                         Format(dUoaHei(iOoaSortOrder(iCi)), "0.000") &
                                         vbTab &
                                         Format(dScore(iOoaSortOrder(iCi)), "0.000"))
            End If
        Next iCi

        sw_Json.Close()
        sw_JsonKey.Close()
        sw_JsonFullKey.Close()
    End Sub
    ''' <summary>
    ''' Copies the header and each line of sJsonFile whose first field is an ID in sUoaFile into a
    ''' "_sample.txt" file, keeping only the first line per ID. It writes an error log when IDs are
    ''' missing or repeated.
    ''' </summary>
    Public Sub DraneliaCreateJsonSample_old(ByRef sUoaFile As String, ByRef sJsonFile As String)
        Dim sUoa(), sTaxonomy() As String
        Dim iUoaPtrFromTrieMin(), iUoaPtrFromTrieMax() As Integer
        Dim iUoaCount, iUoaCountMax As Integer
        Dim iCi As Integer
        Dim dUoaHei(), drnd() As Double
        Dim bUoaUsed() As Boolean
        Dim sMissingIDs As String
        Dim iUoaUsedCount As Integer 'Number of scopus ids found in the json file.

        'Read the hei for each id.
        ReadTrieOfColumnValuesStringStringDoubleDouble(sUoaFile,
                                                       sUoa,
                                                       iUoaPtrFromTrieMin,
                                                       iUoaPtrFromTrieMax,
                                                       iUoaCount,
                                                       iUoaCountMax,
                                                       sTaxonomy,
                                                       dUoaHei,
                                                       drnd)
        ReDim bUoaUsed(iUoaCount)

        'Cull the json file: json file = scopus and concept rank files. Just take the json rows for the
        'sample.
        Dim srJson As System.IO.StreamReader
        Dim swJson As System.IO.StreamWriter
        Dim sJson0 As String
        Dim sLineJson() As String
        sMissingIDs = ""
        iUoaUsedCount = 0
        srJson = New System.IO.StreamReader(sJsonFile)
        swJson = New System.IO.StreamWriter(modSiteNameExtractionAndSiteADMs.s_FilenameNewEnding(sJsonFile, "_sample.txt"))
        sJson0 = srJson.ReadLine
        ' The first line is treated as a header and copied without lookup.
        If Not (sJson0 Is Nothing) Then
            swJson.WriteLine(sJson0)
            sJson0 = srJson.ReadLine
        End If
        Do Until sJson0 Is Nothing
            'sLineJson(0) contains the scopus ID
            sLineJson = sJson0.Split(vbTab)
            If UBound(sLineJson) >= 1 Then
                iCi = i_GetTriePositionForString(sLineJson(0),
                                                 sUoa,
                                                 iUoaPtrFromTrieMin,
                                                 iUoaPtrFromTrieMax,
                                                 iUoaCount,
                                                 True)
                ' An ID seen before adds one comma to sMissingIDs and its line is dropped, so the
                ' comma count equals the number of repeated lines. A line whose ID is not found is
                ' dropped without a record.
                If iCi > 0 Then
                    If bUoaUsed(iCi) Then
                        sMissingIDs = sMissingIDs & ","
                    Else
                        bUoaUsed(iCi) = True
                        iUoaUsedCount = iUoaUsedCount + 1
                        swJson.WriteLine(sJson0)
                    End If
                End If
            End If
            sJson0 = srJson.ReadLine()
        Loop

        srJson.Close()
        swJson.Close()

        ' Lets the form process pending messages before the check.
        System.Windows.Forms.Application.DoEvents()
        ' The log name carries the number of IDs never found: 100 IDs with 97 found gives
        ' "_3_errorlog.txt". It lists each unfound ID, then the line of commas, one per repeat.
        If sMissingIDs <> "" Or iUoaUsedCount <> iUoaCount Then
            'Error - some journals are missing or there is a duplicate.
            swJson = New System.IO.StreamWriter(modSiteNameExtractionAndSiteADMs.s_FilenameNewEnding(sJsonFile,
                                                                                                    "_" &
                                                                                                    CStr(iUoaCount - iUoaUsedCount) &
                                                                                                    "_errorlog.txt"))
            swJson.WriteLine("Missing ID")
            For iCi = 1 To iUoaCount
                If bUoaUsed(iCi) = False Then swJson.WriteLine(sUoa(iCi))
            Next iCi
            If sMissingIDs <> "" Then swJson.WriteLine(sMissingIDs)
            swJson.Close()
        End If
    End Sub
    ''' <summary>
    ''' Rewrites each .txt file directly in sFolder, marking each blank line with a "-----" line and
    ''' turning each literal backslash-n pair into a real line break.
    ''' </summary>
    Public Sub ReplaceNWithNewline(ByRef sFolder As String)
        Dim sFiles() As String
        Dim iCf As Integer
        Dim sText As String

        sFiles = System.IO.Directory.GetFiles(sFolder, "*.txt")
        For iCf = 0 To UBound(sFiles)
            sText = s_ReadFile(sFiles(iCf))
            ' Order matters: separators are inserted before the literal sequences become line
            ' breaks, so only blank lines already present get "-----". Text a\n\nb becomes a, an
            ' empty line, then b, with no separator.
            sText = sText.Replace(vbCrLf & vbCrLf, vbCrLf & "-----" & vbCrLf)
            sText = sText.Replace("\n", vbCrLf)
            SaveTextToFile(sText, sFiles(iCf), False)
        Next iCf
    End Sub
    ''' <summary>
    ''' For each .txt file in sFolder1, finds the one file in sFolder2 whose name starts with the
    ''' first iFilenameMatchPart characters of its name. It merges the pair side by side into
    ''' sOutFolder as name_plus.txt.
    ''' </summary>
    Public Sub MergeAllFilesInFolder1WithFilesInFolder2LineByLine(ByRef sFolder1 As String,
                                                                  ByVal iFilenameMatchPart As Integer,
                                                                  ByRef sFolder2 As String,
                                                                  ByVal bFile2HasAHeader As Boolean,
                                                                  ByRef sOutFolder As String,
                                                                  ByRef frmSearch As Search)
        Dim sFiles1(), sFiles2(), sMatch As String
        Dim iCf As Integer

        sFiles1 = System.IO.Directory.GetFiles(sFolder1, "*.txt")
        For iCf = 0 To UBound(sFiles1)
            ' The file name must have at least iFilenameMatchPart characters, or Substring throws.
            sMatch = s_FileNameOfFile(sFiles1(iCf)).Substring(0, iFilenameMatchPart)
            LookBusyAgain(sMatch,
                          frmSearch,
                          iCf,
                          UBound(sFiles1) + 1)
            sFiles2 = System.IO.Directory.GetFiles(sFolder2, sMatch & "*.txt")
            ' UBound is 0 only when exactly one file matches; no match gives -1, and several give
            ' one less than the count. Answering Yes ends the whole program with End; No skips
            ' this file and goes on.
            If UBound(sFiles2) <> 0 Then
                If MsgBox("Warning! " & sMatch & " matches " & UBound(sFiles2) & " files in " & sFolder2 & vbCrLf & vbCrLf & "Give up?",
                          MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then End
            Else
                ' sOutFolder is joined to the name with no separator added, so it must end with a
                ' path separator.
                MergeFile1WithFile2LineByLine(sFiles1(iCf),
                                              sFiles2(0),
                                              bFile2HasAHeader,
                                              sOutFolder & s_FileNameOfFileWithoutExtension(sFiles1(iCf)) & "_plus.txt")
            End If
        Next iCf
    End Sub
    ''' <summary>
    ''' Writes each line of sFile1 followed by a tab and the line at the same position in sFile2,
    ''' stopping at the end of the shorter file, and warns when lines are left over.
    ''' </summary>
    Public Sub MergeFile1WithFile2LineByLine(ByRef sFile1 As String,
                                             ByRef sFile2 As String,
                                             ByVal bFile2HasHeader As Boolean,
                                             ByRef sSaveFile As String)

        ' Static, so it keeps its value across calls for the life of the process. Answering No to
        ' either warning silences warnings for all later merges, such as the rest of a folder run.
        Static bShowLineMismatchWarningAgain As Boolean = True

        Dim sr1, sr2 As System.IO.StreamReader
        Dim sw As System.IO.StreamWriter
        Dim sIn1, sIn2 As String
        sr1 = New System.IO.StreamReader(sFile1)
        sr2 = New System.IO.StreamReader(sFile2)
        sw = New System.IO.StreamWriter(sSaveFile)
        sIn1 = sr1.ReadLine()
        sIn2 = sr2.ReadLine()
        ' With no header in file 2, its first line is used twice: once with "_dummy_header" beside
        ' file 1's header, and again as data, because only file 1 advances. File 1 lines H,a,b
        ' with file 2 lines x,y give H<tab>x_dummy_header, a<tab>x, b<tab>y. With a header, both
        ' headers are joined by the loop like any other line.
        If Not bFile2HasHeader Then
            sw.WriteLine(sIn1 &
                         vbTab &
                         sIn2 &
                         "_dummy_header")
            sIn1 = sr1.ReadLine()
        End If
        ' Both readers advance together, so lines pair by position. The longer file's remaining
        ' lines are dropped, and its first dropped line stays in sIn1 or sIn2 for the warning.
        Do While Not (sIn1 Is Nothing) And Not (sIn2 Is Nothing)
            sw.WriteLine(sIn1 &
                         vbTab &
                         sIn2)
            sIn1 = sr1.ReadLine()
            sIn2 = sr2.ReadLine()
        Loop
        sr1.Close()
        sr2.Close()
        sw.Close()
        If bShowLineMismatchWarningAgain Then
            Dim iL1, iL2 As Integer
            ' Line counts are taken after both readers are closed, only to fill the warning text.
            iL1 = i_CountLinesInFile(sFile1, False)
            iL2 = i_CountLinesInFile(sFile2, False)
            If (Not sIn1 Is Nothing) AndAlso MsgBox("First file" &
                                                    vbCrLf &
                                                    sFile1 &
                                                    vbCrLf &
                                                    vbCrLf &
                                                    "longer (" &
                                                    iL1 &
                                                    " lines) than second file (" &
                                                    iL2 &
                                                    " lines)" &
                                                    vbCrLf &
                                                    sFile2 &
                                                    vbCrLf &
                                                    vbCrLf &
                                                    " First line in first file ignored is " &
                                                    vbCrLf &
                                                    sIn1 &
                                                    vbCrLf &
                                                    "Show this message again?",
                                                    vbYesNo) = vbNo Then bShowLineMismatchWarningAgain = False

            If (Not sIn2 Is Nothing) AndAlso MsgBox("First file" &
                                                    vbCrLf &
                                                    sFile1 &
                                                    vbCrLf &
                                                    vbCrLf &
                                                    "shorter (" &
                                                    iL1 &
                                                    " lines) than second file (" &
                                                    iL2 &
                                                    " lines)" &
                                                    vbCrLf &
                                                    sFile2 &
                                                    vbCrLf &
                                                    vbCrLf &
                                                    " First line in second file ignored is " &
                                                    vbCrLf &
                                                    sIn2 &
                                                    vbCrLf &
                                                    "Show this message again?",
                                                    vbYesNo) = vbNo Then bShowLineMismatchWarningAgain = False

        End If
    End Sub
    ''' <summary>
    ''' The Integer result starts at 0, so a mismatch returns 0 with no explicit assignment.
    ''' </summary>
    Public Function i_TextEqual(ByRef sText1 As String,
                                ByRef sText2 As String) As Integer

        'Return 1 if the strings match; else 0
        If sText1 = sText2 Then i_TextEqual = 1
    End Function
#End Region 'Scopus files
#Region "Journal name lists"
    ''' <summary>
    ''' Merges iFileCount journal lists into one table with a row per distinct journal name and one
    ''' tab-separated info block per input file. The arrays are 1-based; each column list is a
    ''' comma-separated string of 1-based column numbers.
    ''' </summary>
    Public Sub MergeJournalLists(ByRef sInFiles() As String,
                                 ByRef sNameCols() As String,
                                 ByRef sIssnCols() As String,
                                 ByRef sInfoCols() As String,
                                 ByVal iFileCount As Integer,
                                 ByRef sSaveFile As String,
                                 ByRef frmSearch As Search)

        'Take a list of lists of journal names and, possibly, ISSN numbers, and take just the journal names plus "matching information" columns.

        'Brute force: Put in list #1. Then for each list find existing names that match and append their information to the information from that list.

        Const iBigListMax As Integer = 500000

        ' Journals are numbered from 1 because iJournalCount is incremented before use. Every
        ' array holds up to 500,000 entries.
        Dim sJournalInfo(iBigListMax), sJournalInfoThis() As String                                          'Info
        Dim iJournalCount As Integer = 0                                                                     'Master journal count
        Const iBigJournalListMax As Integer = 500000
        Dim sName(iBigJournalListMax), sNewHeader As String                                                  'Searchable names
        Dim iNameLessPtr(iBigJournalListMax), iNameMorePtr(iBigJournalListMax) As Integer
        Dim iNameCount As Integer = 0                                                                        'Trie pointers and count
        Dim iNameJournal(iBigJournalListMax) As Integer                                                      'Points to the journal number
        Dim sIssn(iBigJournalListMax) As String                                                              'Searchable ISSN numbers
        Dim iIssnLessPtr(iBigJournalListMax), iIssnMorePtr(iBigJournalListMax) As Integer
        Dim iIssnCount As Integer = 0
        Dim iIssnJournal(iBigJournalListMax) As Integer                                                      'Points to the journal number
        Dim sw As System.IO.StreamWriter
        Dim iCj As Integer
        Dim sHeaderTail As String
        ' Files are processed in order and share the name and ISSN tries and iJournalCount, so a
        ' row in a later file joins an earlier journal when any of its names or ISSNs already
        ' points to one. sJournalInfoThis is cleared per file so each file's block is gathered
        ' separately.
        For iCj = 1 To iFileCount

            ReDim sJournalInfoThis(iBigListMax)
            LookBusyAgain(sInFiles(iCj) & " reading...", frmSearch, 0, 0)
            AddJournalList(sInFiles(iCj),
                           sNameCols(iCj),
                           sIssnCols(iCj),
                           sInfoCols(iCj),
                           sJournalInfoThis,
                           iJournalCount,
                           sName,
                           iNameLessPtr,
                           iNameMorePtr,
                           iNameCount,
                           iNameJournal,
                           sIssn,
                           iIssnLessPtr,
                           iIssnMorePtr,
                           iIssnCount,
                           iIssnJournal,
                           sHeaderTail)
            ' Appends this file's block to every journal known so far, padding with tabs where a
            ' journal has no row in this file, so columns stay aligned across files.
            MergeJournalLists_AddNewInfoToOldInfo(sJournalInfo, sJournalInfoThis, iJournalCount)
            ' sHeaderTail is a tab plus the heading of only the first info column of that file, so
            ' the header gains one heading per file.
            If sNewHeader Is Nothing Then
                sNewHeader = sHeaderTail
            Else
                sNewHeader = sNewHeader & sHeaderTail
            End If
        Next iCj
        sw = New System.IO.StreamWriter(sSaveFile)
        sw.WriteLine("Journal name" & sNewHeader)
        ' Rows come from the name trie, not from the journals: a journal with three names is
        ' written three times with the same info. ISSNs are used only for matching.
        For iCj = 1 To iNameCount
            sw.WriteLine(sName(iCj) & sJournalInfo(iNameJournal(iCj)))
        Next iCj
        sw.Close()
    End Sub
    ''' <summary>
    ''' Appends each journal's block from one file to its accumulated info. A journal first met in
    ''' this file gets blank cells for earlier files, sized from journal 1, which exists from the
    ''' first file on and so holds a block for each earlier file. With earlier blocks of 2 and 3
    ''' columns, journal 1 holds 5 tabs, and a new journal gets 5 tabs before its own block. On the
    ''' first file, journal 1 is still empty, so the padding is empty.
    ''' </summary>
    Private Sub MergeJournalLists_AddNewInfoToOldInfo(ByRef sJournalInfo() As String,
                                                      ByRef sJournalInfoNew() As String,
                                                      ByVal iJournalCount As Integer)
        Dim iInfoCols As Integer
        Dim sMissing, sMissingNew As String
        Dim iCj As Integer
        If Not sJournalInfo(1) Is Nothing Then iInfoCols = i_CountMatchingCharsInString(sJournalInfo(1), vbTab)
        sMissing = s_RepeatedStrings(vbTab, iInfoCols)
        ' The width of this file's block is read from the highest-numbered journal that holds
        ' info from this file, since every entry from one file has the same number of columns.
        iInfoCols = 0
        For iCj = iJournalCount To 1 Step -1
            If Not sJournalInfoNew(iCj) Is Nothing AndAlso sJournalInfoNew(iCj) <> "" Then
                iInfoCols = i_CountMatchingCharsInString(sJournalInfoNew(iCj), vbTab)
                Exit For
            End If
        Next iCj
        sMissingNew = s_RepeatedStrings(vbTab, iInfoCols)
        For iCj = 1 To iJournalCount
            If sJournalInfo(iCj) Is Nothing OrElse sJournalInfo(iCj) = "" Then sJournalInfo(iCj) = sMissing
            ' A journal with no row in this file gets one tab per column of this file's block,
            ' because each info cell is stored with a leading tab.
            If sJournalInfoNew(iCj) Is Nothing OrElse sJournalInfoNew(iCj) = "" Then
                sJournalInfo(iCj) &= sMissingNew
            Else
                sJournalInfo(iCj) &= sJournalInfoNew(iCj)
            End If
        Next iCj
    End Sub
    Public Function s_RepeatedStrings(ByRef sChar As String,
                                       ByVal iCopies As Integer) As String

        'Return sChar repeated iCopies times
        Dim iCc As Integer

        ' An iCopies of zero or less returns an empty string.
        s_RepeatedStrings = ""
        For iCc = 1 To iCopies
            s_RepeatedStrings = s_RepeatedStrings & sChar
        Next iCc
    End Function
    ''' <summary>
    ''' Reads one journal list into the shared name and ISSN tries. Each row is assigned to an
    ''' existing journal when any of its names or ISSNs already points to one, otherwise to a new
    ''' journal number. The row's info cells are stored in sJournalInfoThis by journal number.
    ''' </summary>
    Private Sub AddJournalList(ByRef sInFile As String,
                               ByRef sNameCols As String,
                               ByRef sIssnCols As String,
                               ByRef sInfoCols As String,
                               ByRef sJournalInfoThis() As String,
                               ByRef iJournalCount As Integer,
                               ByRef sName() As String,
                               ByRef iNameLessPtr() As Integer,
                               ByRef iNameMorePtr() As Integer,
                               ByRef iNameCount As Integer,
                               ByRef iNameJournal() As Integer,
                               ByRef sIssn() As String,
                               ByRef iIssnLessPtr() As Integer,
                               ByRef iIssnMorePtr() As Integer,
                               ByRef iIssnCount As Integer,
                               ByRef iIssnJournal() As Integer,
                               ByRef sNewHeader As String)

        'Return iNameCount, number of Trie entries
        'Return sName(), Trie of searchable names (lowercase, trimmed, with no leading or trailing ")
        'Return iNameJournal(), the journals to which the names belong.
        'Return sIssn(), Trie of searchable ISSN numbers
        'Return iIssnJournal(), the journals to which the ISSNs belong.
        Dim sScrap, sScrapScrap() As String

        'Load name, ISSN and info arrays. ISSN and info are optional.
        sScrapScrap = sNameCols.Split(",")
        Dim iNameCols() As Integer
        ' The -1 turns the caller's 1-based column numbers into 0-based split indexes, so "2,5"
        ' gives 1 and 4. The ISSN and info arrays stay Nothing when their list is empty.
        MakeIntegerArray(sScrapScrap, iNameCols, -1)
        Dim iIssnCols() As Integer
        If (Not sIssnCols Is Nothing) AndAlso sIssnCols.Length > 0 Then
            sScrapScrap = sIssnCols.Split(",")
            MakeIntegerArray(sScrapScrap, iIssnCols, -1)
        End If
        Dim iInfoCols() As Integer
        If (Not sInfoCols Is Nothing) AndAlso sInfoCols.Length > 0 Then
            sScrapScrap = sInfoCols.Split(",")
            MakeIntegerArray(sScrapScrap, iInfoCols, -1)
        End If

        'Read one journal list.
        Dim iCp As Integer
        ' iJournalIdSet is filled from index 1 for each row. The reader is closed in Finally even
        ' when a row throws.
        Dim iJournalIdSet(100), iJournalIdSetCount As Integer
        Dim srInput As New System.IO.StreamReader(sInFile)
        Try
        sScrap = srInput.ReadLine
        Dim sScrap1() As String
        sNewHeader = ""
        If Not sScrap Is Nothing Then
            sScrap1 = sScrap.Split(vbTab)
            If UBound(iInfoCols) >= 0 Then sNewHeader = vbTab & sScrap1(iInfoCols(0))
            sScrap = srInput.ReadLine
        End If
        Do Until sScrap Is Nothing
            'Calculate the journal's id from the journals that share its names or ISSNs.
            sScrap1 = sScrap.Split(vbTab)
            iJournalIdSetCount = 0
            If UBound(sScrap1) >= 0 Then
                'Only add names/ISSNs that are at least 3 characters long.
                AddJournalList_MakeIdList(sScrap1,
                                          3,
                                          iNameCols,
                                          sName,
                                          iNameLessPtr,
                                          iNameMorePtr,
                                          iNameCount,
                                          iNameJournal,
                                          iJournalIdSet,
                                          iJournalIdSetCount)
                'Now do the same for ISSN numbers.
                AddJournalList_MakeIdList(sScrap1,
                                          3,
                                          iIssnCols,
                                          sIssn,
                                          iIssnLessPtr,
                                          iIssnMorePtr,
                                          iIssnCount,
                                          iIssnJournal,
                                          iJournalIdSet,
                                          iJournalIdSetCount)

                ' With several matching journals only the first is used. The names and ISSNs of
                ' this row are repointed to it below, while the other journal keeps its number,
                ' its other names and its info.
                If iJournalIdSetCount = 0 Then
                    'No journal of this name/ISSN combination exists, so create a new journal.
                    iJournalCount = iJournalCount + 1
                    iCp = iJournalCount
                Else
                    'A journal matching this name/ISSN combination exists, so use it's pointer for the file's journal.
                    iCp = iJournalIdSet(1)
                End If
                'Point the names and ISSNs in the cell name arrays to this journal.
                AddJournalList_RecordJournalID(sScrap1,
                                               3,
                                               iNameCols,
                                               sName,
                                               iNameLessPtr,
                                               iNameMorePtr,
                                               iNameCount,
                                               iNameJournal,
                                               iCp)
                AddJournalList_RecordJournalID(sScrap1,
                                               3,
                                               iIssnCols,
                                               sIssn,
                                               iIssnLessPtr,
                                               iIssnMorePtr,
                                               iIssnCount,
                                               iIssnJournal,
                                               iCp)

                'Add the info if no prior info exists for this journal.
                If sJournalInfoThis(iCp) Is Nothing OrElse sJournalInfoThis(iCp) = "" Then
                    ' Only the first row in this file that maps to a journal supplies its info.
                    ' Later rows for that journal add names and ISSNs only.
                    ' A cell missing from a short row is left empty.
                    sJournalInfoThis(iCp) = ""
                    Dim iCj As Integer
                    For iCj = 0 To UBound(iInfoCols)
                        If iInfoCols(iCj) <= UBound(sScrap1) Then sJournalInfoThis(iCp) &= vbTab & sScrap1(iInfoCols(iCj)) Else sJournalInfoThis(iCp) &= vbTab
                    Next iCj
                End If
            End If
            sScrap = srInput.ReadLine()
        Loop
        Finally
            srInput.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Points each name or ISSN of the row with at least iLengthMin characters to iJournalThis,
    ''' overwriting any journal it pointed to before.
    ''' </summary>
    Private Sub AddJournalList_RecordJournalID(ByRef sData() As String,
                                               ByVal iLengthMin As Integer,
                                               ByRef iNameCols() As Integer,
                                               ByRef sName() As String,
                                               ByRef iNameLessPtr() As Integer,
                                               ByRef iNameMorePtr() As Integer,
                                               ByRef iNameCount As Integer,
                                               ByRef iNameJournal() As Integer,
                                               ByRef iJournalThis As Integer)

        'Given a Trie of journal names and pointers to journals (iNameJournal), point all names in the current row to
        'the current journal (iJournalThis).

        Dim iCnDelete, iNamePtr As Integer
        ' Nothing means the list had no columns of this kind, such as no ISSN columns.
        If iNameCols Is Nothing Then Exit Sub
        For iCnDelete = 0 To UBound(iNameCols)
            If iNameCols(iCnDelete) <= UBound(sData) AndAlso sData(iNameCols(iCnDelete)).Length >= iLengthMin Then
                iNamePtr = i_GetTriePositionForString(sData(iNameCols(iCnDelete)),
                                                      sName,
                                                      iNameLessPtr,
                                                      iNameMorePtr,
                                                      iNameCount,
                                                      False)
                iNameJournal(iNamePtr) = iJournalThis
            End If
        Next iCnDelete
    End Sub
    ''' <summary>
    ''' Normalizes each qualifying cell in place by stripping double quotes and spaces and
    ''' lowercasing it, enters it in the trie, and adds the journal it points to, if any, to
    ''' iJournalIdSet.
    ''' </summary>
    Private Sub AddJournalList_MakeIdList(ByRef sData() As String,
                                          ByVal iLengthMin As Integer,
                                          ByRef iNameCols() As Integer,
                                          ByRef sName() As String,
                                          ByRef iNameLessPtr() As Integer,
                                          ByRef iNameMorePtr() As Integer,
                                          ByRef iNameCount As Integer,
                                          ByRef iNameJournal() As Integer,
                                          ByRef iJournalIdSet() As Integer,
                                          ByRef iJournalIdSetCount As Integer)

        'Return the set of different journals according to the given names. Usually this will only one.
        Dim iNamePtr As Integer
        Dim iCn As Integer
        If iNameCols Is Nothing Then Exit Sub
        For iCn = 0 To UBound(iNameCols)
            If iNameCols(iCn) <= UBound(sData) AndAlso sData(iNameCols(iCn)).Length >= iLengthMin Then
                ' The length test uses the raw cell, before quotes and spaces are removed.
                sData(iNameCols(iCn)) = sData(iNameCols(iCn)).Trim(Chr(34)).Trim.ToLower
                iNamePtr = i_GetTriePositionForString(sData(iNameCols(iCn)),
                                                      sName,
                                                      iNameLessPtr,
                                                      iNameMorePtr,
                                                      iNameCount,
                                                      False)
                ' A journal number of 0 means the entry was just added and belongs to no journal
                ' yet. Only the last id in the set is compared, so ids 3,3,5 give {3,5} but 3,5,3
                ' give {3,5,3}. AddJournalList uses only element 1 and the count.
                If iNameJournal(iNamePtr) > 0 AndAlso
                    (iJournalIdSetCount = 0 OrElse iJournalIdSet(iJournalIdSetCount) <> iNameJournal(iNamePtr)) Then
                    iJournalIdSetCount = iJournalIdSetCount + 1
                    iJournalIdSet(iJournalIdSetCount) = iNameJournal(iNamePtr)
                End If
            End If
        Next iCn
    End Sub
    ''' <summary>
    ''' Converts each string with Val and adds iAddNumber, so "3" with -1 gives 2, and a cell with
    ''' no leading digits gives 0 plus iAddNumber. A Nothing source leaves iTarget as it was.
    ''' </summary>
    Public Sub MakeIntegerArray(ByRef sSource() As String,
                                ByRef iTarget() As Integer,
                       Optional iAddNumber As Integer = 0)

        If sSource Is Nothing Then Exit Sub
        ReDim iTarget(UBound(sSource))
        Dim iCi As Integer
        For iCi = 0 To UBound(sSource)
            iTarget(iCi) = Val(sSource(iCi)) + iAddNumber
        Next iCi
    End Sub
    ''' <summary>
    ''' Appends to each line of each file in sFiles the info columns of the journal named in its
    ''' column iJCol (0-based), looked up in sJournalList. Each result is written beside its source
    ''' with the "_jInfo.txt" ending.
    ''' </summary>
    Public Sub MatchJournalNmesInScopusListsWithJournalLists(ByRef sJournalList As String,
                                                             ByRef sFiles() As String,
                                                             ByVal iJCol As Integer)
        Dim sJournalName(), sJournalInfo() As String
        Dim iJournalLessPtr() As Integer
        Dim iJournalMorePtr() As Integer
        Dim iJournalCount As Integer

        Dim iCf As Integer
        Dim sSaveFile As String

        'Load the Trie.
        Dim iJournalLHist As Integer = i_CountLinesInFile(sJournalList, False)
        ' Arrays are sized to the list's line count so the trie can hold every name, with index 0
        ' holding the info header. A list with fewer than two lines has no data rows, and nothing
        ' is written.
        If iJournalLHist < 2 Then Exit Sub
        ReDim sJournalName(iJournalLHist), sJournalInfo(iJournalLHist)
        ReDim iJournalLessPtr(iJournalLHist), iJournalMorePtr(iJournalLHist)
        LoadStringIntoTrieAndInfo(sJournalList,
                                  sJournalName,
                                  sJournalInfo,
                                  iJournalLessPtr,
                                  iJournalMorePtr,
                                  iJournalCount)
        ' The trie is built once and reused for every file.
        For iCf = 0 To UBound(sFiles)
            sSaveFile = modSiteNameExtractionAndSiteADMs.s_FilenameNewEnd(sFiles(iCf),
                                                                          "_jInfo.txt")
            If System.IO.File.Exists(sSaveFile) Then
                ' The message only informs; the file is overwritten once it is closed.
                MsgBox("About to overwrite " & sSaveFile)
            End If
            MatchJournalNmesInScopusListsWithJournalList(sFiles(iCf),
                                                         iJCol,
                                                         sJournalName,
                                                         sJournalInfo,
                                                         iJournalLessPtr,
                                                         iJournalMorePtr,
                                                         iJournalCount,
                                                         sSaveFile)
        Next iCf
    End Sub
    ''' <summary>
    ''' Copies sJournalFile to sSaveFile, appending to each line the info of the journal named in
    ''' column iJCol, or empty cells when the name is not in the list.
    ''' </summary>
    Private Sub MatchJournalNmesInScopusListsWithJournalList(ByRef sJournalFile As String,
                                                             ByVal iJCol As Integer,
                                                             ByRef sJournalName() As String,
                                                             ByRef sJournalInfo() As String,
                                                             ByRef iJournalLessPtr() As Integer,
                                                             ByRef iJournalMorePtr() As Integer,
                                                             ByRef iJournalCount As Integer,
                                                             ByRef sSaveFile As String)
        Dim srJournal As System.IO.StreamReader
        Dim swJournal As System.IO.StreamWriter
        Dim sIn As String
        Dim sLine() As String
        Dim sJournal As String
        Dim iCp As Integer
        Dim sMissing As String

        srJournal = New System.IO.StreamReader(sJournalFile)
        swJournal = New System.IO.StreamWriter(sSaveFile)
        sIn = srJournal.ReadLine

        ' Unmatched rows get as many tabs as the info header has: info header <tab>A<tab>B gives
        ' two tabs, so later columns stay aligned.
        sMissing = s_RepeatedStrings(vbTab,
                                     i_CountMatchingCharsInString(sJournalInfo(0), vbTab))

        If Not (sIn Is Nothing) Then
            swJournal.WriteLine(sIn & sJournalInfo(0))
            sIn = srJournal.ReadLine
        End If
        Do Until sIn Is Nothing
            'Split the line on tabs.
            sLine = sIn.Split(vbTab)
            ' Rows too short to have column iJCol are left out of the output.
            If UBound(sLine) >= iJCol Then
                ' Normalized the same way as the list names in LoadStringIntoTrieAndInfo, so
                ' quoting and case do not block a match.
                sJournal = sLine(iJCol).Trim(Chr(34)).Trim.ToLower
                'Find the point in the Trie of the journal name
                iCp = i_GetTriePositionForString(sJournal,
                                                 sJournalName,
                                                 iJournalLessPtr,
                                                 iJournalMorePtr,
                                                 iJournalCount,
                                                 True)
                If (iCp > 0) Then
                    swJournal.WriteLine(sIn & sJournalInfo(iCp))
                Else
                    swJournal.WriteLine(sIn & sMissing)
                End If
            End If
            sIn = srJournal.ReadLine
        Loop
        srJournal.Close()
        swJournal.Close()
    End Sub
    ''' <summary>
    ''' Fills the trie arrays from a tab-separated list whose first column is the journal name. Each
    ''' name is stored trimmed and lowercased, and its info is the rest of the line starting with
    ''' its tab, so it can be appended to another line as is.
    ''' </summary>
    Public Sub LoadStringIntoTrieAndInfo(ByRef sJournalList As String,
                                          ByRef sJournalName() As String,
                                          ByRef sJournalInfo() As String,
                                          ByRef iJournalLessPtr() As Integer,
                                          ByRef iJournalMorePtr() As Integer,
                                          ByRef iJournalCount As Integer)

        Dim srList As System.IO.StreamReader
        Dim sScrap As String
        Dim sName, sInfo As String
        Dim iCp, iTab As Integer

        'Open the journal name list file sJournalList.
        srList = New System.IO.StreamReader(sJournalList)


        'Read the header, then each journal name (trimmed of quotes and lowercased) and its info.
        sScrap = srList.ReadLine()
        If sScrap IsNot Nothing Then
            ' The info header goes to index 0. The header must contain a tab, since IndexOf
            ' returns -1 otherwise and Substring(-1) throws.
            sJournalInfo(0) = sScrap.Substring(sScrap.IndexOf(vbTab))
            sScrap = srList.ReadLine
        End If
        Do Until sScrap Is Nothing
            iTab = sScrap.IndexOf(vbTab)
            ' Lines without a tab are skipped. A name that appears twice keeps the info of its
            ' last line.
            If iTab >= 0 Then
                sName = sScrap.Substring(0, iTab).Trim(Chr(34)).Trim.ToLower
                sInfo = sScrap.Substring(iTab)
                'Find the point in the Trie of the name, entering it in the Trie, and record its info.
                iCp = i_GetTriePositionForString(sName,
                                                 sJournalName,
                                                 iJournalLessPtr,
                                                 iJournalMorePtr,
                                                 iJournalCount,
                                                 False)
                sJournalInfo(iCp) = sInfo
            End If
            sScrap = srList.ReadLine()
        Loop
        srList.Close()
    End Sub
#End Region 'Journal name lists
#End Region 'Form-filling procedure
End Module
