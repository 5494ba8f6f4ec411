Option Strict Off
Option Explicit On
Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports VB = Microsoft.VisualBasic
Imports System.IO
Imports PelneRel.TextProcessing
Imports PelneRel.Stats
Imports PelneRel.Trie
Imports PelneRel.ArrayOperations
Imports PelneRel.modSiteNameExtractionAndSiteADMs
Imports System.Text.RegularExpressions
Imports System.Text


Partial Module WoSandScopus

    Public Sub ScopusApiConvertToAiFriendly(ByRef sSourceScopusApiFolder As String, iStartYear As Integer, iEndYear As Integer, bOverwrite As Boolean, bAsciiOnly As Boolean, ByRef sTargetFolder As String, ByRef frmSearch As Search)

        '----------------------------------------------------------------------------------
        '   Convert the Scopus API full records to an AI-friendly format
        '           - Removes unwanted metadata terms from abstracts and keyword lists
        '           - Removes non-ascii characters if bAsciiOnly is TRUE
        '           - Replaces the author, country and institution columns with log transformed counts

        Dim sScopusApiSubFolders() As String
        Dim iFolder As Integer
        Dim sSourceScopusApiFiles() As String
        Dim iFile As Integer
        Dim sYear As String
        Dim sTargetDataFolder As String
        Dim sAiFile As String

        ScopusApiSubSubFoldersList(sSourceScopusApiFolder, iStartYear, iEndYear, sScopusApiSubFolders)

        'Make target, data and file folders if don't already exist
        For iFolder = 0 To UBound(sScopusApiSubFolders)
            ' The year folder name becomes the target subfolder name, so the target tree mirrors
            ' the year folders.
            sYear = s_FolderPenultimateOfDirectory(sScopusApiSubFolders(iFolder))
            sTargetDataFolder = sTargetFolder & "\" & sYear
            If Not Directory.Exists(sTargetDataFolder) Then Directory.CreateDirectory(sTargetDataFolder)
            'now files
            sSourceScopusApiFiles = Directory.GetFiles(sScopusApiSubFolders(iFolder), "*ScopusResults.txt")

            For iFile = 0 To UBound(sSourceScopusApiFiles)
                sAiFile = sTargetDataFolder & "\" & s_FileNameOfFile(sSourceScopusApiFiles(iFile))

                frmSearch.Text = sSourceScopusApiFiles(iFile) & ">" & sAiFile
                ' DoEvents lets the form repaint its title while the long conversion runs on the
                ' UI thread.
                System.Windows.Forms.Application.DoEvents()

                ' Existing AI files are kept unless bOverwrite is set, so a rerun without it
                ' resumes where the last run stopped.
                If bOverwrite OrElse Not File.Exists(sAiFile) Then
                    '   Convert the Scopus API full records to an AI-friendly format
                    ScopusApiConvertToAiFriendlyFile(sSourceScopusApiFiles(iFile), bAsciiOnly, sAiFile)

                End If
            Next iFile

        Next iFolder

    End Sub


    ''' <summary>
    ''' Converts one tab-separated Scopus API results file. The heading and all 22-field records are
    ''' written with cleaned text and count columns.
    ''' </summary>
    Public Sub ScopusApiConvertToAiFriendlyFile(ByRef sSourceScopusApiFile As String, bAsciiOnly As Boolean, ByRef sTargetFile As String)

        '   Convert the records in a Scopus API file to an AI-friendly format
        Dim iAuthorGramCol As Integer = 7, iScopusApiAuthorsCol As Integer = igScopusApiAuthorIdsCol, iCountryGramCol As Integer = 8
        Dim iScopusApiCountryCol As Integer = igScopusApiCountryCol, iInstitutionGramCol As Integer = 17, iNlcsGramCol As Integer = 18
        Dim iScopusApiAbstractCol As Integer = igScopusApiAbstractCol
        Dim iCountryCount As Integer, iAuthorCount As Integer, iInstitutionCount As Integer
        Dim iTitleCol As Integer = igScopusApiTitleCol, iKeywordsCol As Integer = igScopusApiKeywordsCol

        Dim sr As StreamReader
        Dim sw As StreamWriter
        Dim sAllLines As String

        Dim sFields() As String
        Dim iLine As Integer

        'Open files and output first line
        sr = New StreamReader(sSourceScopusApiFile)
        ' StreamWriter replaces any existing target. The heading is written even if no records
        ' follow; an empty result is deleted at the end.
        sw = New StreamWriter(sTargetFile)

            'read first line and rename the count column headings
            sAllLines = sr.ReadLine
            ' Only the four count columns (indices 7, 8, 17 and 18) are renamed, so the heading
            ' must have at least 19 fields. All other names are kept.
            sFields = sAllLines.Split(Microsoft.VisualBasic.ChrW(9))
            sFields(iAuthorGramCol) = "Authors"
            sFields(iCountryGramCol) = "Countries"
            sFields(iNlcsGramCol) = "Nlcs"
            sFields(iInstitutionGramCol) = "Institutions"
            WriteArrayToTabSeparatedFile(sFields, sw)

            'Read and write each record
            sAllLines = sr.ReadLine
            Do Until sAllLines Is Nothing
                sFields = sAllLines.Split(Microsoft.VisualBasic.ChrW(9))
                ' Only lines that split into exactly 22 fields are converted. Other lines are
                ' dropped without notice but are still counted in iLine.
                If UBound(sFields) = 21 Then

                'change Production Year to include file date: 2008(Jan-01-2014)
                sFields(21) = sFields(21).Replace("subjmain(", "").Replace(")%20AND%20DOCTYPE(ar)%20AND%20SRCTYPE(j)&date=", ":")

                'Clean abstract and keywords
                RemoveStandardHeadingsFromAbstract(sFields(iScopusApiAbstractCol))
                RemoveAbstractCopyrightStatement(sFields(iScopusApiAbstractCol))
                RemoveMetadataKeywordsFromKeywordList(sFields(iKeywordsCol))

                If bAsciiOnly Then
                    'remove non-ascii characters
                    'From: http://stackoverflow.com/questions/2811147/remove-non-ascii-characters-from-different-language-string
                    sFields(iScopusApiAbstractCol) = Regex.Replace(sFields(iScopusApiAbstractCol), "[^\u0000-\u007F]", String.Empty)
                    ' Any character above U+007F is deleted, not transliterated: "café" becomes
                    ' "caf".
                    sFields(iTitleCol) = Regex.Replace(sFields(iTitleCol), "[^\u0000-\u007F]", String.Empty)
                    sFields(iKeywordsCol) = Regex.Replace(sFields(iKeywordsCol), "[^\u0000-\u007F]", String.Empty)

                End If
                '1=log transformed number of authors
                iAuthorCount = i_CountUniqueNonEmptyValuesInList(sFields(iScopusApiAuthorsCol), "|")
                If iAuthorCount < 0 Then iAuthorCount = 1
                ' Counts become ln(n + 1) to three decimals: 0 gives 0.000, 1 gives 0.693, 3 gives
                ' 1.386. A negative count is treated as one.
                sFields(iAuthorGramCol) = Format(Math.Log(iAuthorCount + 1), "0.000")

                '2=log transformed number of countries
                iCountryCount = i_CountUniqueNonEmptyValuesInListIgnoringNA(sFields(iScopusApiCountryCol), "|")
                If iCountryCount < 0 Then iCountryCount = 1
                sFields(iCountryGramCol) = Format(Math.Log(iCountryCount + 1), "0.000")

                '3=log transformed number of institutions
                iInstitutionCount = i_CountUniqueNonEmptyValuesInList(sFields(iInstitutionGramCol), "|")
                If iInstitutionCount < 0 Then iInstitutionCount = 1
                sFields(iInstitutionGramCol) = Format(Math.Log(iInstitutionCount + 1), "0.000")

                '4=Nlcs set to 1
                sFields(iNlcsGramCol) = CStr(1)

                'output
                WriteArrayToTabSeparatedFile(sFields, sw)
                End If
                sAllLines = sr.ReadLine
                ' iLine counts every line read after the heading, including dropped ones. The
                ' target is therefore deleted only when the source has no data lines at all, not
                ' when every line was dropped.
                iLine = iLine + 1

            Loop
            sr.Close()
            sw.Close()

        'if no records read, delete whole file
        If iLine = 0 Then File.Delete(sTargetFile)
    End Sub

    ''' <summary>
    ''' Converts matching files in this folder, then recurses into every subfolder with the same
    ''' settings.
    ''' </summary>
    Public Sub ScopusApiConvertScopusFolderAndSubfoldersToLibsvm(ByRef sSourceFolder As String, ByRef sFilenameEnding As String, iMinimumAbstractLengthChars As Integer, ByRef iClassAndOtherCols() As Integer, iNgramMaxLength As Integer, iWordFreqMin As Integer, bIncludeJournalNamesAsFeatures As Boolean, bConvertRefScoresToTrinary As Boolean, ByRef frmSearch As Search)

        'convert all Scopus API results files to libsvm format and save in a single folder
        Dim sa() As String = Directory.GetFiles(sSourceFolder, sFilenameEnding)
        Dim i As Integer
        Dim sTargetFolder As String
        Dim sClassAndOtherCols As String = s_ConvertArrayToList(iClassAndOtherCols, 0, UBound(iClassAndOtherCols), ",")
        Dim sTargetSubFolder As String
        Dim sSubsubFolder() As String
        Dim sTargetFile As String

        'make names of target folders
        If bIncludeJournalNamesAsFeatures Then sClassAndOtherCols = sClassAndOtherCols & "J"
        ' Example: 100 minimum characters, n-grams up to 3, minimum frequency 5, columns {5,7},
        ' journal features on, trinary off gives the folder "libsvmCh100Ng3WdM5 5,7J4".
        If Not bConvertRefScoresToTrinary Then sClassAndOtherCols = sClassAndOtherCols & "4"

        'parent folder
        sTargetSubFolder = "\libsvmCh" & iMinimumAbstractLengthChars & "Ng" & iNgramMaxLength & "WdM" & iWordFreqMin & " " & sClassAndOtherCols

        'process files in parent folder
        If UBound(sa) >= 0 Then
            'copy all the Scopus files into a parent folder
            sTargetFolder = sSourceFolder & sTargetSubFolder

            'create target sub-folder, or ask for it to be emptied if it already exists
            If Not Directory.Exists(sTargetFolder) Then
                Directory.CreateDirectory(sTargetFolder)
            Else
                ' The dialog only pauses. After OK, conversion proceeds into the existing folder,
                ' and files with the same names are overwritten.
                VB.MsgBox(sTargetFolder & " exists! Empty it before clicking OK")
            End If

            'write a conversion of all the scopus files in the parent folder
            For i = 0 To UBound(sa)
                ' Substring(1) drops the leading backslash for display.
                frmSearch.Text = sa(i) & " > " & sTargetSubFolder.Substring(1)
                System.Windows.Forms.Application.DoEvents()

                sTargetFile = sTargetFolder & "\" & s_ChopFileNameExtension(s_FileNameOfFile(sa(i))) & "Libsvm.txt"
                ScopusApiConvertScopusAiFileToLibsvm(sa(i), iMinimumAbstractLengthChars, iNgramMaxLength, iWordFreqMin, iClassAndOtherCols, bIncludeJournalNamesAsFeatures, bConvertRefScoresToTrinary, sTargetFile)
                LookBusyAgain(s_FileNameOfFile(sa(i)), frmSearch, i + 1, UBound(sa) + 1)
            Next i
        End If

        'get list of all subfolders and loop back now on each subfolder - skip folders with "libsvm" in name
        sSubsubFolder = Directory.GetDirectories(sSourceFolder)
        For i = 0 To UBound(sSubsubFolder)
            ' Output folders sit inside the source folder and contain "libsvm" in their names.
            ' This case-sensitive test keeps the recursion from converting its own output.
            If s_FileNameOfFile(sSubsubFolder(i)).IndexOf("libsvm") < 0 Then ScopusApiConvertScopusFolderAndSubfoldersToLibsvm(sSubsubFolder(i), sFilenameEnding, iMinimumAbstractLengthChars, iClassAndOtherCols, iNgramMaxLength, iWordFreqMin, bIncludeJournalNamesAsFeatures, bConvertRefScoresToTrinary, frmSearch)
        Next i

    End Sub

    Public Sub ScopusApiConvertScopusAiFileToLibsvm(ByRef sSourceFile As String, iMinimumAbstractLengthChars As Integer, iNgramMaxLength As Integer, iWordFreqMin As Integer, ByRef iClassAndOtherCols() As Integer, bIncludeJournalNamesAsFeatures As Boolean, bConvertRefScoresToTrinary As Boolean, ByRef sTargetLibsvmFile As String)

        Dim iTitleCol1 As Integer = 1, iAbstractCol2 As Integer = 11, iKeywordsCol3 As Integer = 12, iJournalCol As Integer = -1
        'Ngram arrays
        Dim iNgramMax As Integer = 1000000
        Dim sNgram(iNgramMax) As String, iNgramLessPtr(iNgramMax) As Integer, iNgramMorePtr(iNgramMax) As Integer
        Dim iNgramFreq(iNgramMax) As Integer, iNgramCount As Integer
        Dim iNgramUseID() As Integer, iNgramUseCount As Integer
        Dim sClassAndOtherColsNames() As String
        Dim iNgram As Integer

        'Make the Ngram arrays for the source Scopus file
        If bIncludeJournalNamesAsFeatures Then iJournalCol = igScopusApiPublicationCol
        ' First pass: only counts n-gram frequencies over the whole file. iJournalCol stays -1
        ' unless journal names are requested as features.
        ExtractNgramsFromFileColumns(sSourceFile, iMinimumAbstractLengthChars, iTitleCol1, iAbstractCol2, iKeywordsCol3, iNgramMaxLength, iJournalCol, sNgram, iNgramLessPtr, iNgramMorePtr, iNgramFreq, iNgramCount, iNgramMax)

        ' With no n-grams counted, neither the key nor the libsvm file is written.
        If iNgramCount = 0 Then Exit Sub 'no file data

        'Choose which Ngrams will be used as libsvm key
        'use only Ngrams of high enough frequency and number from 1to count
        ReDim iNgramUseID(iNgramMax)
        ' Only n-grams with frequency at or above iWordFreqMin get a use ID, numbered densely from
        ' 1 in array order. An ID of 0 means the n-gram is left out of the key and out of the
        ' libsvm lines. Index 0 of the n-gram arrays is never read here.
        For iNgram = 1 To iNgramCount
            If iNgramFreq(iNgram) >= iWordFreqMin Then
                iNgramUseCount = iNgramUseCount + 1
                iNgramUseID(iNgram) = iNgramUseCount
            End If
        Next iNgram

        ReDim sClassAndOtherColsNames(UBound(iClassAndOtherCols))
        ColumnNamesFromFile(sSourceFile, iClassAndOtherCols, sClassAndOtherColsNames)

        ' The key is written before the second pass. That pass rereads the file with the same
        ' columns, length filter and n-gram length as the first, which is what lets its n-grams
        ' find the counted entries and their use IDs.
        SaveLibsvmKey(sNgram, iNgramCount, iNgramUseID, sClassAndOtherColsNames, s_ChopFileNameExtension(sTargetLibsvmFile) & "_key.text")

        'extract ngrams, convert to libsvm and save libsvm file
        ExtractNgramsFromFileColumnsAndSaveLibsvm(sSourceFile, iMinimumAbstractLengthChars, iTitleCol1, iAbstractCol2, iKeywordsCol3, iNgramMaxLength, iJournalCol, sNgram, iNgramLessPtr, iNgramMorePtr, iNgramFreq, iNgramCount, iNgramMax, iNgramUseID, iClassAndOtherCols, bConvertRefScoresToTrinary, sTargetLibsvmFile)
    End Sub

    Private Sub SaveLibsvmKey(ByRef sNgram() As String, ByRef iNgramCount As Integer, ByRef iNgramUseID() As Integer, ByRef sClassAndOtherColsNames() As String, ByRef sTargetFile As String)

        'save libsvm key in file.
        Dim sw As StreamWriter = New StreamWriter(sTargetFile)
        Dim i As Integer

        'write column names from original tab-separated file (ex: Refs, NumbAddresses)
        For i = 0 To UBound(sClassAndOtherColsNames)
            sw.WriteLine(i & vbTab & sClassAndOtherColsNames(i))
        Next i

        'write Ngrams in iNgramUseID array
        For i = 1 To iNgramCount
            If iNgramUseID(i) > 0 Then
                ' Key IDs continue after the class and other columns. With three entries in
                ' iClassAndOtherCols (UBound 2), the other features are 1 and 2, and the n-gram
                ' with use ID 1 is written as 3. The libsvm writer gets the same UBound as its
                ' offset, so both files must keep this arithmetic in step.
                sw.WriteLine(iNgramUseID(i) + UBound(sClassAndOtherColsNames) & vbTab & sNgram(i))
            End If
        Next i
        sw.Close()

    End Sub

    Private Sub ExtractNgramsFromFileColumns(ByRef sSourceFile As String, iMinimumAbstractLengthChars As Integer, iTitleCol1 As Integer, iAbstractCol2 As Integer, iKeywordsCol3 As Integer, iNgramMaxLength As Integer, ByRef iJournalCol As Integer, ByRef sNgram() As String, ByRef iNgramLessPtr() As Integer, ByRef iNgramMorePtr() As Integer, ByRef iNgramFreq() As Integer, ByRef iNgramCount As Integer, ByRef iNgramCountMax As Integer)
        'read and convert each line in a Scopus API full record file. Convert to Ngram arrays


        Dim sr As StreamReader = New StreamReader(sSourceFile)
        Dim fields() As String
        Dim sAllData As String
        Dim sLine As String
        Dim sJournalName As String = ""
        Dim iMaxCol As Integer = Math.Max(Math.Max(iTitleCol1, iAbstractCol2), iKeywordsCol3)
        Dim bIgnoreAllAsciiNgrams As Boolean = True

        'dump the first line, which has the headings
        sAllData = sr.ReadLine

        'convert each data line
        If Not sAllData Is Nothing Then sAllData = sr.ReadLine
        ' A record is skipped when it has fewer than iMaxCol + 1 fields, or when
        ' iMinimumAbstractLengthChars is non-zero and the abstract is shorter than that. The
        ' libsvm pass applies the same tests.
        Do Until sAllData Is Nothing
            fields = sAllData.Split(Microsoft.VisualBasic.ChrW(9))

            'only analyse records with required number of columns
            If UBound(fields) >= iMaxCol Then
                'only process records having minimum length abstracts (optional)
                If iMinimumAbstractLengthChars = 0 OrElse fields(iAbstractCol2).Length >= iMinimumAbstractLengthChars Then

                    'prepare and analyse the file's lines

                    'choose text fields to analyse
                    sLine = fields(iTitleCol1)
                    ' Fields of length 0 or 1 are not appended. Title, abstract and keywords are
                    ' joined with ". ".
                    If iAbstractCol2 > 0 AndAlso fields(iAbstractCol2).Length > 1 Then sLine = sLine & ". " & fields(iAbstractCol2)
                    ' Keyword separators " | " become the same ". " joiner, so each keyword reads
                    ' as its own sentence.
                    If iKeywordsCol3 > 0 AndAlso fields(iKeywordsCol3).Length > 1 Then sLine = sLine & ". " & fields(iKeywordsCol3).Replace(" | ", ". ")

                    'add @ to end of journal name which is the last ngram analysed
                    If iJournalCol >= 0 Then sJournalName = fields(iJournalCol).Trim & "@"

                    'extract Ngrams from sLine and save Ngrams frequencies in Ngram frequency array
                    NgramsReadTextIntoFrequencyArrayAndRecordCounts(sLine, iNgramMaxLength, bIgnoreAllAsciiNgrams, sJournalName, sNgram, iNgramLessPtr, iNgramMorePtr, iNgramFreq, iNgramCount, iNgramCountMax)
                End If
            End If

            'next line
            sAllData = sr.ReadLine

        Loop

        'close file
        sr.Close()
    End Sub

    Private Sub ExtractNgramsFromFileColumnsAndSaveLibsvm(ByRef sSourceFile As String, iMinimumAbstractLengthChars As Integer, iTitleCol1 As Integer, iAbstractCol2 As Integer, iKeywordsCol3 As Integer, iNgramMaxLength As Integer, iJournalCol As Integer, ByRef sNgram() As String, ByRef iNgramLessPtr() As Integer, ByRef iNgramMorePtr() As Integer, ByRef iNgramFreq() As Integer, ByRef iNgramCount As Integer, ByRef iNgramCountMax As Integer, ByRef iNgramUseID() As Integer, ByRef iClassAndOtherCols() As Integer, bConvertRefScoresToTrinary As Boolean, ByRef sTargetLibsvmFile As String)

        'first, convert each line in a Scopus API file to NGrams and match all NGrams hit to the libsvm key
        'second, convert the matched ngrams and class and other features to libsvm format for that record
        'save the new libsvm lines of using the class and other features and NGrams hit in the file
        Dim sr As StreamReader = New StreamReader(sSourceFile)
        Dim fields() As String
        Dim sAllData As String
        Dim sLine As String
        Dim sJournalName As String = ""
        Dim iMaxCol As Integer = Math.Max(Math.Max(iTitleCol1, iAbstractCol2), iKeywordsCol3)
        Dim swLibsvmWriter As StreamWriter = New StreamWriter(sTargetLibsvmFile)
        Dim srKeyWriter As StreamWriter = New StreamWriter(s_ChopFileNameExtension(sTargetLibsvmFile) & "_ScopusIDs.txt")
        Dim bIgnoreAllAsciiNgrams As Boolean = True

        'skip the first line, which has the headings
        sAllData = sr.ReadLine

        'convert each data line
        If Not sAllData Is Nothing Then sAllData = sr.ReadLine
        Do Until sAllData Is Nothing
            fields = sAllData.Split(Microsoft.VisualBasic.ChrW(9))

            'only analyse records with required number of columns
            If UBound(fields) >= iMaxCol Then

                'only process records having minimum length abstracts (optional)
                If iMinimumAbstractLengthChars = 0 OrElse fields(iAbstractCol2).Length >= iMinimumAbstractLengthChars Then


                    'choose text fields to analyse
                    sLine = fields(iTitleCol1)
                    If iAbstractCol2 > 0 AndAlso fields(iAbstractCol2).Length > 1 Then sLine = sLine & ". " & fields(iAbstractCol2)
                    If iKeywordsCol3 > 0 AndAlso fields(iKeywordsCol3).Length > 1 Then sLine = sLine & ". " & fields(iKeywordsCol3).Replace(" | ", ". ")

                    'Convert scores 0,1,2 to 1, 3 to 2 and 4 to 3
                    'Line fields must be delimited by single spaces, not a variable number of spaces
                    If bConvertRefScoresToTrinary Then ConvertRefScoresToTrinary(fields(iClassAndOtherCols(0)))

                    'write libsvm class and other features to the libsvm file
                    swLibsvmWriter.Write(fields(iClassAndOtherCols(0)))
                    ' The class value comes first, then the other columns as 1:value, 2:value and
                    ' so on, matching the numbering in the key file.
                    For i As Integer = 1 To UBound(iClassAndOtherCols)
                        swLibsvmWriter.Write(" " & i & ":" & fields(iClassAndOtherCols(i)))
                    Next i

                    'add @ to end of journal name which is the last ngram analysed
                    If iJournalCol >= 0 Then sJournalName = fields(iJournalCol).Trim & "@"

                    'extract Ngrams from sLine and save Ngrams frequencies in Ngram frequency array
                    NgramsReadTextIntoFrequencyArrayAndSaveLibsvm(sLine, iNgramMaxLength, bIgnoreAllAsciiNgrams, sJournalName, sNgram, iNgramLessPtr, iNgramMorePtr, iNgramFreq, iNgramCount, iNgramCountMax, iNgramUseID, UBound(iClassAndOtherCols), swLibsvmWriter)

                    ' One Scopus ID is written per libsvm record, after the same filters, so line
                    ' n of the _ScopusIDs file belongs to line n of the libsvm file. Any new skip
                    ' rule must come before both writes.
                    srKeyWriter.WriteLine(fields(0))

                End If
            End If

            'next line
            sAllData = sr.ReadLine

        Loop

        'close file
        sr.Close()
        swLibsvmWriter.Close()
        srKeyWriter.Close()
    End Sub

    Public Sub ConvertRefScoresToTrinary(ByRef sText As String)
        ' Scores 0, 1 and 2 become 1, 3 becomes 2 and 4 becomes 3. Any other text, such as "5" or
        ' "", is left unchanged.
        Select Case sText
            Case "0", "1", "2"
                sText = "1"
            Case "3"
                sText = "2"
            Case "4"
                sText = "3"
        End Select

    End Sub

    Public Sub ScopusApiRecalculateQuantiles(ByRef sSourceFolder As String, ByRef sFileNameEndingPattern As String, iNlcsCol As Integer, iJifCol As Integer, iNlcsQuantileCol As Integer, iJifQuantileCol As Integer, iQuantiles As Integer, ByRef frmSearch As Search)

        ' Recalculates the quantiles for Scopus API AI files, based on the full set of articles being compared
        Dim saFileNames() As String = Directory.GetFiles(sSourceFolder, sFileNameEndingPattern)
        Dim iFile As Integer
        Dim saSubFolders() As String

        '--- first, recalculate quantiles for all files in this folder
        For iFile = 0 To UBound(saFileNames)
            frmSearch.Text = saFileNames(iFile)
            System.Windows.Forms.Application.DoEvents()
            ' Files in this folder are processed before subfolders, depth first, with the same
            ' column settings.
            ScopusApiRecalculateQuantilesFile(saFileNames(iFile), iNlcsCol, iJifCol, iNlcsQuantileCol, iJifQuantileCol, iQuantiles)
        Next iFile

        '--node next, deal with subfolders recusively
        'loop through  subfolders
        saSubFolders = Directory.GetDirectories(sSourceFolder)
        For iFile = 0 To UBound(saSubFolders)
            ScopusApiRecalculateQuantiles(saSubFolders(iFile), sFileNameEndingPattern, iNlcsCol, iJifCol, iNlcsQuantileCol, iJifQuantileCol, iQuantiles, frmSearch)
        Next iFile

    End Sub

    Public Sub ScopusApiRecalculateQuantilesFile(ByRef sFile As String, iNlcsCol As Integer, iJifCol As Integer, iNlcsQuantileCol As Integer, iJifQuantileCol As Integer, iQuantiles As Integer)
        'See coreTS.vb  "Public Sub TrendProfilesForSubfolders(ByRef sSourceFolder As String"
        '   for how these quantiles were calculated for Scimago data

        '-----Add a Jif quantile column comparing journals by Jif
        AddQuantileColumn(sFile, iJifCol, iQuantiles, iJifQuantileCol, "JifQ", False)
        System.Windows.Forms.Application.DoEvents()

        '-----Add a Nlcs quantile column comparing journals by Nlcs
        AddQuantileColumn(sFile, iNlcsCol, iQuantiles, iNlcsQuantileCol, "NlcsQ", False)
        System.Windows.Forms.Application.DoEvents()

    End Sub

    Public Sub ScopusApiAddNlcsColAndMnlcsJif(ByRef sSourceFolder As String, ByRef sFileNameEndingPattern As String, iScopusIdCol As Integer, iJournalNameCol As Integer, iNlcsCol As Integer, iJifCol As Integer, iNlcsQuantileCol As Integer, iJifQuantileCol As Integer, iQuantiles As Integer, ByRef sScopusApiSourceFolder As String, iFirstYear As Integer, iLastYear As Integer, ByRef frmSearch As Search)

        ' Each of the four arrays holds 10,000,001 slots. They are filled once from all years and
        ' shared by every file in the folder tree.
        Dim iScopusIdReversedMax As Integer = 10000000, iScopusIdReversedCount As Integer
        Dim sScopusIdReversed(iScopusIdReversedMax) As String, iScopusIdReversedLessPtr(iScopusIdReversedMax) As Integer, iScopusIdReversedMorePtr(iScopusIdReversedMax) As Integer
        Dim fNlcs(iScopusIdReversedMax) As Single

        ScopusApiReadNlcsReversedAllYears(sScopusApiSourceFolder, iFirstYear, iLastYear, sScopusIdReversed, iScopusIdReversedLessPtr, iScopusIdReversedMorePtr, iScopusIdReversedCount, iScopusIdReversedMax, fNlcs, frmSearch)

        ScopusApiAddNlcsColAndMnlcsJifWithIdsFolder(sSourceFolder, sFileNameEndingPattern, iScopusIdCol, iJournalNameCol, iNlcsCol, iJifCol, iNlcsQuantileCol, iJifQuantileCol, iQuantiles, sScopusIdReversed, iScopusIdReversedLessPtr, iScopusIdReversedMorePtr, iScopusIdReversedCount, fNlcs, frmSearch)

        ' The marker file is written only after every folder and subfolder has been processed.
        SaveTextToFile("NLCS added", sSourceFolder & "\nlcs added to files", False)

    End Sub

    ''' <summary>
    ''' Example: "SCOPUS_ID:123" gives "321". The upper-case prefix is stripped only when the ID
    ''' starts with "S", so "Scopus_id:123" keeps its prefix and is reversed whole. Nothing or ""
    ''' gives "".
    ''' </summary>
    Private Function s_ScopusIdReverse(ByRef sScopusID As String) As String

        If sScopusID Is Nothing OrElse sScopusID = "" Then
            s_ScopusIdReverse = ""
        ElseIf sScopusID.Substring(0, 1) = "S" Then
            s_ScopusIdReverse = StrReverse(sScopusID.Replace("SCOPUS_ID:", ""))
        Else
            'lower case
            s_ScopusIdReverse = StrReverse(sScopusID.Replace("scopus_id:", ""))
        End If

    End Function

    ''' <summary>
    ''' Processes files in this folder first, then recurses into subfolders, reusing the same ID
    ''' arrays.
    ''' </summary>
    Public Sub ScopusApiAddNlcsColAndMnlcsJifWithIdsFolder(ByRef sSourceFolder As String, ByRef sFileNameEndingPattern As String, iScopusIdCol As Integer, iJournalNameCol As Integer, iNlcsCol As Integer, iJifCol As Integer, iNlcsQuantileCol As Integer, iJifQuantileCol As Integer, iQuantiles As Integer, ByRef sScopusIdReversed() As String, ByRef iScopusIdReversedLessPtr() As Integer, ByRef iScopusIdReversedMorePtr() As Integer, ByRef iScopusIdReversedCount As Integer, ByRef fNlcs() As Single, frmSearch As Search)

        '==========================================================================================================================================
        '   Adds an Nlcs column based on matching Scopus Ids in files to the data in the Nlcs array 
        '   Recalculates Jif and Nlcs quantiles for Scopus API AI files, based on the full set of articles being compared

        Dim saFileNames() As String = Directory.GetFiles(sSourceFolder, sFileNameEndingPattern)
        Dim iFile As Integer
        Dim saSubFolders() As String


        '--- first, add Nlcs to all files in this folder
        For iFile = 0 To UBound(saFileNames)
            ' For each file, the NLCS and Jif columns are written first, so the quantile columns
            ' below are computed from filled columns.
            ScopusApiAddNlcsColAndMnlcsJifWithIdsFile(saFileNames(iFile), iScopusIdCol, iJournalNameCol, iNlcsCol, iJifCol, sScopusIdReversed, iScopusIdReversedLessPtr, iScopusIdReversedMorePtr, iScopusIdReversedCount, fNlcs, frmSearch)

            '----recalculate the journal Jif and Nlcs quantiles for all files in this folder
            System.Windows.Forms.Application.DoEvents()

            '-----Add a Jif quantile column comparing journals by Jif
            AddQuantileColumn(saFileNames(iFile), iJifCol, iQuantiles, iJifQuantileCol, "JifQ", False)
            System.Windows.Forms.Application.DoEvents()

            '-----Add a Nlcs quantile column comparing journals by Nlcs
            AddQuantileColumn(saFileNames(iFile), iNlcsCol, iQuantiles, iNlcsQuantileCol, "NlcsQ", False)
            System.Windows.Forms.Application.DoEvents()
        Next iFile


        '--node next, deal with subfolders recusively
        'loop through  subfolders
        saSubFolders = Directory.GetDirectories(sSourceFolder)
        For iFile = 0 To UBound(saSubFolders)
            ScopusApiAddNlcsColAndMnlcsJifWithIdsFolder(saSubFolders(iFile), sFileNameEndingPattern, iScopusIdCol, iJournalNameCol, iNlcsCol, iJifCol, iNlcsQuantileCol, iJifQuantileCol, iQuantiles, sScopusIdReversed, iScopusIdReversedLessPtr, iScopusIdReversedMorePtr, iScopusIdReversedCount, fNlcs, frmSearch)
        Next iFile

    End Sub

    Public Sub ScopusApiAddNlcsColAndMnlcsJifWithIdsFile(ByRef sSourceFile As String, iScopusIdCol As Integer, iJournalNameCol As Integer, iNlcsCol As Integer, iJifCol As Integer,
                                                       ByRef sScopusIdReversed() As String, ByRef iScopusIdReversedLessPtr() As Integer, ByRef iScopusIdReversedMorePtr() As Integer, ByRef iScopusIdReversedCount As Integer, ByRef fNlcs() As Single, frmSearch As Search)

        '==========================================================================================================================================
        '   Adds an Nlcs column based on matching Scopus Ids in files to the data in the Nlcs array 
        Dim sTempFile As String = sSourceFile & "temp"
        Dim sr As StreamReader
        Dim sw As StreamWriter
        Dim sFields() As String
        Dim sLine As String
        Dim iNlcsPos As Integer
        Dim bNoErrYet As Boolean = True

        frmSearch.Text = "Adding Nlcs: " & sSourceFile
        System.Windows.Forms.Application.DoEvents()

        'rename original file and open old file for reading and new file for writing
        File.Move(sSourceFile, sTempFile)
        ' The original data now lives at sSourceFile & "temp". File.Move throws if that name
        ' already exists.
        Try
        sr = New StreamReader(sTempFile)
        sw = New StreamWriter(sSourceFile)

        'read and write heading line and add nlcs to the heading line
        sLine = sr.ReadLine
        If Not sLine Is Nothing Then
            sFields = sLine.Split(Microsoft.VisualBasic.ChrW(9))
            ' If the heading has no column at iNlcsCol, "Nlcs" is appended; otherwise that column
            ' is renamed. Data lines are checked one by one, and an appended value lands at index
            ' iNlcsCol only when the line has exactly iNlcsCol fields.
            If UBound(sFields) < iNlcsCol Then
                sw.WriteLine(sLine & vbTab & "Nlcs")
            Else
                sFields(iNlcsCol) = "NLCS"
                WriteArrayToTabSeparatedFile(sFields, sw)
            End If
            sLine = sr.ReadLine
        End If

        'read, modify and write each line after heading
        Do Until sLine Is Nothing

            'split into fields
            sFields = sLine.Split(Microsoft.VisualBasic.ChrW(9))

            'find data line's reversed Scopus ID in the Scopus ID trie and get its position
            iNlcsPos = i_GetTriePositionForString(StrReverse(sFields(iScopusIdCol).ToLower.Replace("scopus_id:", "")), sScopusIdReversed, iScopusIdReversedLessPtr, iScopusIdReversedMorePtr, iScopusIdReversedCount, True)

            ' The ID is lower-cased so either prefix case is removed, then reversed to match the
            ' keys in sScopusIdReversed. Only the first unmatched ID in a file is reported.
            If iNlcsPos < 0 AndAlso bNoErrYet Then
                MsgBox("Can't match scopus id [" & sFields(iScopusIdCol) & "]")
                bNoErrYet = False
            End If

            'if there is no Nlcs column
            If UBound(sFields) < iNlcsCol Then
                'write extended line to file
                sw.WriteLine(sLine & vbTab & Format(fNlcs(iNlcsPos), "0.000"))
            Else
                sFields(iNlcsCol) = Format(fNlcs(iNlcsPos), "0.000")
                WriteArrayToTabSeparatedFile(sFields, sw)
            End If

            'read next line
            sLine = sr.ReadLine
        Loop
        Catch
            'close files and put the original data back under its own name
            If sr IsNot Nothing Then sr.Close()
            If sw IsNot Nothing Then sw.Close()
            File.Delete(sSourceFile)
            File.Move(sTempFile, sSourceFile)
            Throw
        End Try

        'save and delete temp file with original data
        sr.Close()
        sw.Close()

        ' The temp copy is deleted only once the rewritten file exists.
        If File.Exists(sSourceFile) Then File.Delete(sTempFile)

        ' The Jif column is added only after the NLCS values are written and the file is closed.
        AddJifColumn(sSourceFile, iJournalNameCol, iNlcsCol, iJifCol, frmSearch)

    End Sub

    Public Function i_RemoveNegativesFromLibsvmFiles(ByRef sSourceFolder As String, ByRef sFilenamePattern As String, ByRef frmSearch As Search) As Integer

        Dim iReturn As Integer

        Dim saFileNames() As String = Directory.GetFiles(sSourceFolder, sFilenamePattern)
        Dim iFile As Integer
        Dim saSubFolders() As String


        '--- first, remove negatives from all files in this folder
        For iFile = 0 To UBound(saFileNames)
            ' The total counts the files changed across this folder and all subfolders.
            iReturn += i_RemoveNegativesFromLibsvmFile(saFileNames(iFile))
            LookBusyDoingArray(iFile, saFileNames, frmSearch)
        Next iFile


        '--now deal with subfolders recusively
        'loop through  subfolders
        saSubFolders = Directory.GetDirectories(sSourceFolder)
        For iFile = 0 To UBound(saSubFolders)
            iReturn += i_RemoveNegativesFromLibsvmFiles(saSubFolders(iFile), sFilenamePattern, frmSearch)
        Next iFile

        'return the number of files in which negative values were changed to positives
        Return iReturn

    End Function
    ''' <summary>
    ''' Returns 1 if the file was rewritten without minus signs, otherwise 0.
    ''' </summary>
    Public Function i_RemoveNegativesFromLibsvmFile(ByRef sFile As String) As Integer
        'Returns 1 if minus signs were removed from the file, otherwise 0

        Dim sr As StreamReader = New StreamReader(sFile)
        Dim sw As StreamWriter
        Dim bNeedConversion As Boolean = False
        Dim sLine As String

        '-----scan line, if minus sign found at all
        ' then remove minus signs in file

        sLine = sr.ReadLine
        Do While Not sLine Is Nothing
            ' The first pass only reads, so files without any "-" are neither rewritten nor
            ' counted.
            If sLine.IndexOf("-") >= 0 Then
                bNeedConversion = True
                Exit Do
            End If
            sLine = sr.ReadLine
        Loop
        sr.Close()
        Application.DoEvents()

        '----negative values of some kind found
        ' if conversion needed, make the conversion
        If Not bNeedConversion Then Return (0)

        ' The file is moved to this name while the rewritten copy takes the original name.
        Dim sTempFile As String = sFile & "_backup"


        '----temporarily rename file and make a new file with original name

        Application.DoEvents()
        File.Move(sFile, sTempFile)
        Application.DoEvents()

        sw = New StreamWriter(sFile)
        sr = New StreamReader(sTempFile)

        '---save file without "-" values
        sLine = sr.ReadLine
        Do While Not sLine Is Nothing
            If sLine.IndexOf("-") >= 0 Then
                ' Every "-" on the line is removed, not only leading signs: "2 1:-0.5 7:1" becomes
                ' "2 1:0.5 7:1".
                sLine = sLine.Replace("-", "")
            End If
            sw.WriteLine(sLine)
            sLine = sr.ReadLine
        Loop

        '----delete temp file
        sr.Close()
        sw.Close()

        Application.DoEvents()
        File.Delete(sTempFile)
        Application.DoEvents()

        Return (1)

    End Function

    Public Sub ScopusApiAiCalculateChisquareForLibsvm(ByRef sSourceFolder As String, ByRef sFilenamePattern As String, iQuantiles As Integer, ByRef frmSearch As Search)
        'Calculate quantiles lift chi-sq for all libsvm formatted scopusapi files in the  folders and subfolders
        Dim saFileNames() As String = Directory.GetFiles(sSourceFolder, sFilenamePattern)
        Dim iFile As Integer
        Dim saSubFolders() As String


        '--- first, calculate chi-sq for all files in this folder
        For iFile = 0 To UBound(saFileNames)

            'Calculate quantiles chi-sq for requested file
            ScopusApiAiCalculateChisquareForLibsvmFile(saFileNames(iFile), s_ChopFileNameExtension(saFileNames(iFile)) & "_key.text", iQuantiles, s_ChopFileNameExtension(saFileNames(iFile)) & "chisq.text")

            ' The key file name is built as in SaveLibsvmKey (chopped name & "_key.text"). Results
            ' go to the chopped name & "chisq.text".
            LookBusyDoingArray(iFile, saFileNames, frmSearch)
        Next iFile


        '--now deal with subfolders recusively
        'loop through  subfolders
        saSubFolders = Directory.GetDirectories(sSourceFolder)
        For iFile = 0 To UBound(saSubFolders)
            ScopusApiAiCalculateChisquareForLibsvm(saSubFolders(iFile), sFilenamePattern, iQuantiles, frmSearch)
        Next iFile

    End Sub


End Module
