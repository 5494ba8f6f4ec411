Option Strict Off
Option Explicit On

Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports System.Text.RegularExpressions
Imports VB = Microsoft.VisualBasic

Partial Module WoSandScopus
    Private bFlag As Boolean

    ''' <summary>
    ''' Reads a tab-separated ScopusAPI export, skipping its heading line, and adds every positive
    ''' ID to the caller's trie arrays. Arrays and counters are ByRef, so repeated calls accumulate
    ''' IDs across files. A row that fails to parse is skipped without notice.
    ''' </summary>
    Private Sub ScopusApiGetAllPublicationIds(ByRef sScopusFile As String,
                                              ByRef iScopusID() As Long,
                                              ByRef iScopusIDLessPtr() As Integer,
                                              ByRef iScopusIDMorePtr() As Integer,
                                              ByRef iScopusIDCount As Integer,
                                              ByRef ScopusIdMax As Integer)

        'This gets the string column: igScopusApiIDCol, and converts it to a Int64 number which it returns in iScopusID() and iScopusIDCount
        Dim sReadText As String, sLineItem As String()
        Dim iCol As Integer
        Dim sScopusID As String
        Dim lScopusID As Long

        Dim sfilein As New System.IO.StreamReader(sScopusFile)

        'Read until the end of the file.

        sReadText = sfilein.ReadLine
        'Read second line as first line in file is titles
        If sReadText IsNot Nothing Then sReadText = sfilein.ReadLine


        While sReadText IsNot Nothing
            '------------------------------------------------------------------------------------------
            sLineItem = sReadText.Split(Chr(9))
            ' Rows with fewer than 17 tab-separated fields are skipped, including blank lines.
            If UBound(sLineItem) > (15) Then
                ' The ID is always taken from the first column of each row.
                sLineItem(0) = s_ScopusIDAsNumberNoTrailingZeros(sLineItem(0))

                'Ignore ID codes that have been repurposed or are not 10 digits long; these will not be among those found as they have no file
                'Find the ScopusID as a long
                Try
                    ' Val reads leading digits and stops at the first other character, so an ID
                    ' starting with a letter yields 0 and is dropped by the next test. A value too
                    ' large for Long throws on conversion, and the Catch drops the row.
                    lScopusID = Val(sLineItem(0))
                    If lScopusID > 0 Then 'if not a valid 11-digit number then ignore (most commonly repurposed codes with a letter at the start)
                        ' All parallel arrays are resized together because one trie position
                        ' indexes every one of them. Doubling needs a starting ScopusIdMax above
                        ' zero, since 0 doubled stays 0.
                        If iScopusIDCount = ScopusIdMax Then
                            ScopusIdMax = ScopusIdMax * 2
                            ReDim Preserve iScopusID(ScopusIdMax),
                                           iScopusIDLessPtr(ScopusIdMax),
                                           iScopusIDMorePtr(ScopusIdMax)
                        End If
                        Call i_GetTriePositionForInt64(lScopusID, iScopusID, iScopusIDLessPtr, iScopusIDMorePtr, iScopusIDCount, 0)
                    End If
                Catch ex As Exception
                    'do nothing
                End Try
            End If
            'if not a valid 11-digit number then ignore (most commonly repurposed codes with a letter at the start)

            ' Read the next line.
            sReadText = sfilein.ReadLine
        End While


        sfilein.Close()
        'Code Ends
        '----------------------------------------------------------------------

    End Sub

    ''' <summary>
    ''' Like ScopusApiGetAllPublicationIds, but also keeps in iScopusIDFreq how many rows give each
    ''' ID. Counts keep rising across repeated calls.
    ''' </summary>
    Private Sub ScopusApiGetAllPublicationIdsAndCount(ByRef sScopusFile As String,
                                                      ByRef iScopusID() As Long,
                                                      ByRef iScopusIDFreq() As Integer,
                                                      ByRef iScopusIDLessPtr() As Integer,
                                                      ByRef iScopusIDMorePtr() As Integer,
                                                      ByRef iScopusIDCount As Integer,
                                                      ByRef ScopusIdMax As Integer)

        'This gets the string column: igScopusApiIDCol, and converts it to a Int64 number which it returns in iScopusID() and iScopusIDCount with its frequency in iScopusIDFreq();
        Dim sReadText As String, sLineItem As String()
        Dim iCol As Integer
        Dim sScopusID As String
        Dim lScopusID As Long

        Dim sfilein As New System.IO.StreamReader(sScopusFile)

        'Read until the end of the file.

        sReadText = sfilein.ReadLine
        'Read second line as first line in file is titles
        If sReadText IsNot Nothing Then sReadText = sfilein.ReadLine


        While sReadText IsNot Nothing
            '------------------------------------------------------------------------------------------
            sLineItem = sReadText.Split(Chr(9))
            If UBound(sLineItem) > (15) Then
                sLineItem(0) = s_ScopusIDAsNumberNoTrailingZeros(sLineItem(0))

                'Ignore ID codes that have been repurposed or are not 10 digits long; these will not be among those found as they have no file
                'Find the ScopusID as a long
                Try
                    lScopusID = Val(sLineItem(0))

                    If lScopusID > 0 Then 'if it is not a valid number then ignore (most commonly repurposed codes with a letter at the start)
                        If iScopusIDCount = ScopusIdMax Then
                            ScopusIdMax = ScopusIdMax * 2
                            ReDim Preserve iScopusID(ScopusIdMax),
                                           iScopusIDFreq(ScopusIdMax),
                                           iScopusIDLessPtr(ScopusIdMax),
                                           iScopusIDMorePtr(ScopusIdMax)
                        End If
                        ' The frequency is incremented at whatever position the lookup returns, so
                        ' new and existing IDs are handled alike.
                        iScopusIDFreq(i_GetTriePositionForInt64(lScopusID, iScopusID, iScopusIDLessPtr, iScopusIDMorePtr, iScopusIDCount, 0)) += 1
                    End If
                Catch ex As Exception
                    'do nothing
                End Try

            End If
            ' Read the next line.
            sReadText = sfilein.ReadLine

        End While

        sfilein.Close()
        'Code Ends
        '----------------------------------------------------------------------


    End Sub

    ''' <summary>
    ''' Like the counting version, but also records in sCodeList, as a comma-separated list, the
    ''' sCode of each call whose file contained the ID.
    ''' </summary>
    Private Sub ScopusApiGetAllPublicationIdsAndCountAndRegisterCode(ByRef sScopusFile As String,
                                                                     ByRef sCode As String,
                                                                     ByRef iScopusID() As Long,
                                                                     ByRef iScopusIDFreq() As Integer,
                                                                     ByRef sCodeList() As String,
                                                                     ByRef iScopusIDLessPtr() As Integer,
                                                                     ByRef iScopusIDMorePtr() As Integer,
                                                                     ByRef iScopusIDCount As Integer,
                                                                     ByRef ScopusIdMax As Integer)

        'This gets the string column: igScopusApiIDCol, and converts it to a Int64 number which it returns in iScopusID() and iScopusIDCount with its frequency in iScopusIDFreq();
        Dim sReadText As String, sLineItem As String()
        Dim iCol As Integer
        Dim sScopusID As String
        Dim lScopusID As Long
        Dim iScopusIDPos As Integer

        Dim sfilein As New System.IO.StreamReader(sScopusFile)

        'Read until the end of the file.

        sReadText = sfilein.ReadLine
        'Read second line as first line in file is titles
        If sReadText IsNot Nothing Then sReadText = sfilein.ReadLine


        While sReadText IsNot Nothing
            '------------------------------------------------------------------------------------------
            sLineItem = sReadText.Split(Chr(9))
            If UBound(sLineItem) > (15) Then
                sLineItem(0) = s_ScopusIDAsNumberNoTrailingZeros(sLineItem(0))

                'Ignore ID codes that have been repurposed or are not 10 digits long; these will not be among those found as they have no file
                'Find the ScopusID as a long
                Try
                    lScopusID = Val(sLineItem(0))

                    If lScopusID > 0 Then 'if it is not a valid number then ignore (most commonly repurposed codes with a letter at the start)
                        If iScopusIDCount = ScopusIdMax Then
                            ScopusIdMax = ScopusIdMax * 2
                            ReDim Preserve iScopusID(ScopusIdMax),
                                           iScopusIDFreq(ScopusIdMax),
                                           sCodeList(ScopusIdMax),
                                           iScopusIDLessPtr(ScopusIdMax),
                                           iScopusIDMorePtr(ScopusIdMax)
                        End If
                        iScopusIDPos = i_GetTriePositionForInt64(lScopusID, iScopusID, iScopusIDLessPtr, iScopusIDMorePtr, iScopusIDCount, 0)
                        iScopusIDFreq(iScopusIDPos) += 1
                        ' New array slots hold Nothing, which VB compares equal to "", so the
                        ' first code is stored without a leading comma. A code is appended once
                        ' per occurrence, so an ID seen twice in one file lists that code twice.
                        If sCodeList(iScopusIDPos) = "" Then sCodeList(iScopusIDPos) = sCode Else sCodeList(iScopusIDPos) += "," & sCode
                    End If
                Catch ex As Exception
                    'do nothing
                End Try

            End If
            ' Read the next line.
            sReadText = sfilein.ReadLine

        End While

        sfilein.Close()
        'Code Ends
        '----------------------------------------------------------------------

    End Sub


    ''' <summary>
    ''' For each article in the input file, looks up its matched fields and year and averages the
    ''' field-year mean log citations (MLCS). It then writes MLCS and NLCS = ln(1 + citations) /
    ''' MLCS after the stored row text. Rows are written in input order, with the heading line
    ''' first.
    ''' </summary>
    Public Sub MatchArticlesWithScopusAPIFilesSaveFieldNormalised(ByRef sInputFileWithScopusIdCol As String,
                                                                  iScopusIdCol As Integer,
                                                                  ByRef sScopusArchiveRootFolder As String,
                                                                  iFirstYear As Integer,
                                                                  iLastYear As Integer,
                                                                  ByRef sSaveFileIdNlcsEtc As String,
                                                                  ByRef frmSearch As Search)

        'sInputFileWithScopusIdCol -The file to be processed with a column containing Scopus IDs
        'iScopusIdCol - The column containing the Scopus ID
        'sScopusArchiveRootFolder - The folder containing all the ScopusAPI download directories
        'iFirstYear - The first year to find in the ScopusAPI download directories (includes, e.g. 2000_May)
        'iLastYear - The last year to find in the ScopusAPI download directories
        'sSaveFileIdNlcsEtc - records the MLCS, NLCS, matched year and fields and citations for each publication
        Dim iMaxMatches As Integer = 20

        Dim sInputFileLineItem() As String,
            sInputFileHeading() As String,
            iScopusIDLessPtr() As Integer,
            iScopusIDMorePtr() As Integer,
            iSortCol As Integer() 'points in order to each column
        Dim iScopusIDCount As Integer
        frmSearch.Text = "Reading " & sInputFileWithScopusIdCol
        System.Windows.Forms.Application.DoEvents()
        ReadFileAndIndexSortColumn(sInputFileWithScopusIdCol, iScopusIdCol, sInputFileLineItem, sInputFileHeading, iScopusIDLessPtr, iScopusIDMorePtr, iSortCol, iScopusIDCount, True, True, False)

        'sInputFileLineItem and iSortCol combined points in order to each row while
        'sInputFileHeading does not need to be sorted as its order is constant.


        If iScopusIDCount < 1 Then Exit Sub
        'Big arrays are ordered by Scopus ID number for easy comparison with Scopus data files read in In Scopus ID order
        'iFY(i*).. is in the same order as row order in the input file and arrays: sInputFileHeading.
        Dim iMatchingFiledYearInt(iScopusIDCount, iMaxMatches) As Integer
        ' Row 0 and column 0 are unused. Articles run from 1, and matched fields from 1 up to at
        ' most iMaxMatches.
        Dim iMatchingFiledCategoryInt(iScopusIDCount, iMaxMatches) As Integer
        Dim FieldNormalisedCitationImpact(iScopusIDCount, iMaxMatches) As Double
        Dim iFieldMatchCount(iScopusIDCount) As Integer
        Dim iTotalCitations(iScopusIDCount) As Integer
        ' Indexed as (year - iFirstYear, category - 1000). Categories must lie between 1000 and
        ' 3616 and years between iFirstYear and iLastYear, or the lookup below throws. For
        ' example, category 1203 in 2015 with iFirstYear 2010 reads FieldYearMeanNLC(5, 203).
        Dim FieldYearMeanNLC(iLastYear - iFirstYear, 2616) As Double '2017 had the most 2616 fields
        frmSearch.Text = "Reading indicator files Result.txt from subfolders of " & sScopusArchiveRootFolder
        System.Windows.Forms.Application.DoEvents()
        Call ReadIndicatorStatisticsFromResultsFilesInSubfolders(sScopusArchiveRootFolder, iFirstYear, iLastYear, 7, FieldYearMeanNLC) '7 is NLC index

        frmSearch.Text = "Saving indicator files Result.txt from subfolders of " & sScopusArchiveRootFolder
        ' The fields file is written before matching starts, so it exists even if matching later
        ' stops.
        Call SaveIndicatorStatisticsFromResultsFilesInSubfolders(FieldYearMeanNLC, iFirstYear, iLastYear, s_ChopFileNameExtension(sSaveFileIdNlcsEtc) & "_fields.txt")
        frmSearch.Text = "Matching files with ScopusAPI complete data from:" & sScopusArchiveRootFolder
        System.Windows.Forms.Application.DoEvents()


        Call FindFieldAndYearOfFilesByScopusID(sScopusArchiveRootFolder,
                                               sInputFileLineItem,
                                               iSortCol,
                                               iScopusIDCount,
                                               iFirstYear,
                                               iLastYear,
                                               iMatchingFiledYearInt,
                                               iMatchingFiledCategoryInt,
                                               iFieldMatchCount,
                                               iTotalCitations,
                                               iMaxMatches,
                                               frmSearch)

        Dim swFileOut As New System.IO.StreamWriter(sSaveFileIdNlcsEtc)

        swFileOut.WriteLine(sInputFileHeading(1) &
                            vbTab & "MLCS (field mean log citation [average if multiple])" &
                            vbTab & "NLCS=ln(1+c)/MLCS (average for MNLCS)" &
                            vbTab & "YearMatched" &
                            vbTab & "OneFieldMatched" &
                            vbTab & "FieldsMatched" &
                            vbTab & "OneFieldName" &
                            vbTab & "Citations")

        Dim i, iFieldID As Integer
        Dim dMLCS, dNLCS As Double
        'Check to be sure publication was found in Field-Year files of Scopus articles

        For i = 2 To iScopusIDCount
            '2 is the first publication ID which starts below the title line
            If iFieldMatchCount(i) > 0 Then 'Article ws foud in Field-Year files of Scopus articles

                dMLCS = 0
                ' Each matched field contributes its own year's value. For example, two fields
                ' with MLCS 0.8 and 1.2 average to 1.0.
                For iFieldID = 1 To iFieldMatchCount(i)
                    dMLCS += FieldYearMeanNLC(iMatchingFiledYearInt(i, iFieldID) - iFirstYear, iMatchingFiledCategoryInt(i, iFieldID) - 1000)
                Next
                dMLCS /= iFieldMatchCount(i) 'If a multiple-field article then average the field MLCS values
                Try
                    ' With MLCS 1.0 and 9 citations, NLCS = ln(10) / 1.0 = 2.303. An uncited
                    ' article scores 0.
                    dNLCS = Math.Log(1 + iTotalCitations(i)) / dMLCS
                Catch ex As Exception
                    dNLCS = Double.NaN
                End Try

                ' Only the first matched year and category are written; FieldsMatched reports how
                ' many were averaged.
                swFileOut.WriteLine(sInputFileHeading(i) &
                                vbTab & Format(dMLCS, "0.000") &
                                vbTab & Format(dNLCS, "0.000") &
                                vbTab & iMatchingFiledYearInt(i, 1) &
                                vbTab & iMatchingFiledCategoryInt(i, 1) &
                                vbTab & iFieldMatchCount(i) &
                                vbTab & s_ScopusCategoryName(iMatchingFiledCategoryInt(i, 1)) &
                                vbTab & iTotalCitations(i))

            Else
                ' Unmatched rows keep the same seven extra columns so every row lines up with the
                ' heading. They have 0 fields matched and an empty field name.
                swFileOut.WriteLine(sInputFileHeading(i) &
                                    vbTab & "NA" & vbTab & "NA" & vbTab & "NA" & vbTab & "NA" & vbTab & "0" & vbTab & "" & vbTab & "NA")
            End If
        Next

        swFileOut.Close()
    End Sub

    ''' <summary>
    ''' Scans every ScopusAPI file for each year from iScopusApiFirstYear to iScopusApiLastYear,
    ''' accumulating first- and last-name counts per author country in memory. It then writes a
    ''' names × countries table for each. sCountries and sTextToMatch are "|"-separated, and an
    ''' empty sTextToMatch counts every record.
    ''' </summary>
    Public Sub CountAuthorNamesByCountry(ByRef sCountries As String,
                                         bFirstAuthorOnly As Boolean,
                                         bLastNameOnly As Boolean,
                                         bAllowMultipleEntriesPerAuthorId As Boolean,
                                         ByRef sTextToMatch As String,
                                         ByRef sScopusArchiveRootFolder As String,
                                         iScopusApiFirstYear As Integer,
                                         iScopusApiLastYear As Integer,
                                         ByRef sFirstNameCountrySaveFile As String,
                                         ByRef sLastNameCountrySaveFile As String,
                                         ByRef frmSearch As Search)

        'Tabulates the first names and last names of authors by country.

        '------------------------------------------------------------------------------------------------------------------------------
        'Read in all data into RAM
        '------------------------------------------------------------------------------------------------------------------------------
        'Create an array of countries
        Dim iCountryMax As Integer = 200
        Dim sCountry(iCountryMax) As String,
            iCountryLessPtr(iCountryMax) As Integer,
            iCountryMorePtr(iCountryMax) As Integer,
            iCountryCount As Integer
        Dim sTextToMatchLine() As String
        ' sTextToMatchLine stays Nothing when no text is given, and
        ' CountAuthorNamesByCountryOneFile treats Nothing as "match all". The log is opened and
        ' closed under the same test as this one, so these three conditions must stay in step: the
        ' log is written only when a list exists.
        If sTextToMatch <> "" Then sTextToMatchLine = sTextToMatch.Split("|"c)

        ' Countries listed in sCountries are registered before any file is read. Countries first
        ' met in the data are added after them.
        If sCountries <> "" Then
            Dim sCountryLine() As String = sCountries.Split("|"c)
            Dim iPtr As Integer
            For iPtr = 0 To UBound(sCountryLine)
                Call i_GetTriePositionForString(sCountryLine(iPtr), sCountry, iCountryLessPtr, iCountryMorePtr, iCountryCount, False)
            Next
        End If


        'Create an array of style author IDs to match with records
        Dim iAuthorIDMax As Integer = 2
        ' The author-ID arrays are enlarged only in single-entry mode, the only mode that
        ' registers IDs. There they start small and double on demand.
        If bAllowMultipleEntriesPerAuthorId = True Then iAuthorIDMax = 1000000
        Dim sAuthorId(iAuthorIDMax) As String,
            bAuthorIDTextMatch(iAuthorIDMax) As Boolean,
            iAuthorIdLessPtr(iAuthorIDMax) As Integer,
            iAuthorIdMorePtr(iAuthorIDMax) As Integer,
            iAuthorIdCount As Integer

        'Create an array of first names to add to and update with their country frequencies 
        Dim iFirstNameMax As Integer = 100000
        ' Each frequency table holds (iCountryMax + 1) × (iNameMax + 1) Integers. 201 × 100,001 ×
        ' 4 bytes is about 80 MB, so the two tables start at about 160 MB together.
        Dim sFirstName(iFirstNameMax) As String,
            iFirstNameLessPtr(iFirstNameMax) As Integer,
            iFirstNameMorePtr(iFirstNameMax) As Integer,
            iFirstNameCount As Integer,
            iFirstNameCountryFreq(iCountryMax, iFirstNameMax) As Integer
        'Create an array of last names to add to and update with their country frequencies 
        Dim iLastNameMax As Integer = 100000
        Dim sLastName(iLastNameMax) As String,
            iLastNameLessPtr(iLastNameMax) As Integer,
            iLastNameMorePtr(iLastNameMax) As Integer,
            iLastNameCount As Integer,
            iLastNameCountryFreq(iCountryMax, iLastNameMax) As Integer

        'Next need to be setup a separate file processing loop for each year starting with the first year, then after everything has been read in then write them all out.
        'Call subroutine it off to the side which opens and read all files of the year and calculates the statistics for all files for that year.
        Dim swbLog As System.IO.StreamWriter
        If sTextToMatch <> "" Then
            swbLog = New System.IO.StreamWriter(s_FilenameNewEnding(sLastNameCountrySaveFile, " matches.log"))
        End If
        Dim iYear As Integer
        Try
        For iYear = iScopusApiFirstYear To iScopusApiLastYear
            ' Only the first subfolder returned for each year is scanned. A year folder with no
            ' subfolders makes sScopusApiSubFolder(0) throw.
            Dim sScopusApiSubFolder() As String, sScopusApiFile() As String
            'Get the name of the ScopusAPI folder
            sScopusApiSubFolder = IO.Directory.GetDirectories(s_ScopusApiFolderMatchingYear(sScopusArchiveRootFolder, iYear), "*.*")
            'Create an array of all the folders and subfolders in the ScopusAPI folder
            sScopusApiFile = IO.Directory.GetFiles(sScopusApiSubFolder(0), "*.txt")
            LookBusyAgain("Matching files with ScopusAPI complete data from: " & iYear, frmSearch, iYear - iScopusApiFirstYear, iScopusApiLastYear - iScopusApiFirstYear + 1)
            Dim iFileCount As Integer
            For iFileCount = 0 To UBound(sScopusApiFile)
                LookBusyAgain(sTextToMatch & ": " & sScopusApiFile(iFileCount), frmSearch, 0, 0)
                frmSearch.sbrStatusBar.Text = sFirstName(iFirstNameCount) & " " & iFirstNameCount & " :" & sLastName(iLastNameCount) & " " & iLastNameCount
                ' All tables, counts and maxima are passed ByRef, so totals accumulate across
                ' files and years, and enlarged arrays come back to this routine.
                Call CountAuthorNamesByCountryOneFile(bFirstAuthorOnly, bLastNameOnly, bAllowMultipleEntriesPerAuthorId, sTextToMatchLine, sScopusApiFile(iFileCount), sCountry, iCountryLessPtr, iCountryMorePtr, iCountryCount, iCountryMax, sAuthorId, bAuthorIDTextMatch, iAuthorIdLessPtr, iAuthorIdMorePtr, iAuthorIdCount, iAuthorIDMax, sFirstName, iFirstNameLessPtr, iFirstNameMorePtr, iFirstNameCount, iFirstNameCountryFreq, iFirstNameMax, sLastName, iLastNameLessPtr, iLastNameMorePtr, iLastNameCount, iLastNameCountryFreq, iLastNameMax, swbLog)
            Next
        Next
        Finally
        If sTextToMatch <> "" Then
            swbLog.Close()
        End If
        End Try

        ' The last-name table is always written; the first-name table is written only when last
        ' names alone were not requested.
        If bLastNameOnly = False Then
            Call CountAuthorNamesByCountry_WriteNames(sCountry, iCountryCount, sFirstName, iFirstNameCount, iFirstNameCountryFreq, sFirstNameCountrySaveFile)
        End If
        Call CountAuthorNamesByCountry_WriteNames(sCountry, iCountryCount, sLastName, iLastNameCount, iLastNameCountryFreq, sLastNameCountrySaveFile)
    End Sub

    ''' <summary>
    ''' Writes a tab-separated table with one row per name and one column per country. Index 0 of
    ''' every array is skipped, as entries start at 1.
    ''' </summary>
    Private Sub CountAuthorNamesByCountry_WriteNames(ByRef sCountry() As String,
                                             iCountryCount As Integer,
                                             ByRef sName() As String,
                                             iNameCount As Integer,
                                             iCountryNameFreq(,) As Integer,
                                             ByRef sNameCountrySaveFile As String)

        Dim iCountryID, iNameID As Integer

        Dim swfile As New System.IO.StreamWriter(sNameCountrySaveFile)
        swfile.Write("Name\Country")
        For iCountryID = 1 To iCountryCount
            swfile.Write(vbTab & sCountry(iCountryID))
        Next
        swfile.WriteLine()

        For iNameID = 1 To iNameCount
            swfile.Write(sName(iNameID))
            For iCountryID = 1 To iCountryCount
                swfile.Write(vbTab & iCountryNameFreq(iCountryID, iNameID))
            Next
            swfile.WriteLine()
        Next
        swfile.Close()
    End Sub

    ''' <summary>
    ''' Adds the authors of one file to the running tables, skipping the heading line. Nothing is
    ''' returned; every table, count and maximum is updated in place.
    ''' </summary>
    Private Sub CountAuthorNamesByCountryOneFile(bFirstAuthorOnly As Boolean,
                                                 bLastNameOnly As Boolean,
                                                 bAllowMultipleEntriesPerAuthorId As Boolean,
                                                 ByRef sTextsToMatch() As String,
                                                 ByRef sScopusApiFile As String,
                                                 ByRef sCountry() As String,
                                                 ByRef iCountryLessPtr() As Integer,
                                                 ByRef iCountryMorePtr() As Integer,
                                                 ByRef iCountryCount As Integer,
                                                 ByRef iCountryMax As Integer,
                                                 ByRef sAuthorId() As String,
                                                 ByRef bAuthorIDTextMatch() As Boolean,
                                                 ByRef iAuthorIdLessPtr() As Integer,
                                                 ByRef iAuthorIdMorePtr() As Integer,
                                                 ByRef iAuthorIdCount As Integer,
                                                 ByRef iAuthorIdMax As Integer,
                                                 ByRef sFirstName() As String,
                                                 ByRef iFirstNameLessPtr() As Integer,
                                                 ByRef iFirstNameMorePtr() As Integer,
                                                 ByRef iFirstNameCount As Integer,
                                                 ByRef iFirstNameCountryFreq(,) As Integer,
                                                 ByRef iFirstNameMax As Integer,
                                                 ByRef sLastName() As String,
                                                 ByRef iLastNameLessPtr() As Integer,
                                                 ByRef iLastNameMorePtr() As Integer,
                                                 ByRef iLastNameCount As Integer,
                                                 ByRef iLastNameCountryFreq(,) As Integer,
                                                 ByRef iLastNameMax As Integer,
                                                 ByRef swLog As System.IO.StreamWriter)
        'This opens a file and processes it line by line, counting author names by country

        Dim sReadText As String, sLineItem As String(), sAuthor() As String, sAuthorFirstName() As String, sAuthorCountry() As String, sAuthorText() As String,
            sAuthorIDs() As String,
            sAuthorFullFirstName As String, sAuthorLastName As String
        Dim iCountryPtr, i, j, k, l As Integer
        Dim iAuthorID As Integer
        Dim ipos0 As Integer, ipos1 As Integer, ipos2 As Integer, ipos3 As Integer
        Dim bAuthorIDAllowed As Boolean

        Dim sfilein As New System.IO.StreamReader(sScopusApiFile)

        'Read until the end of the file.
        sReadText = sfilein.ReadLine
        Dim bFirstRecord As Boolean = True
        'Read title line which is not relevant here
        'Read first file line
        If sReadText IsNot Nothing Then sReadText = sfilein.ReadLine


        While sReadText IsNot Nothing
            '------------------------------------------------------------------------------------------
            sLineItem = sReadText.Split(Chr(9))

            ' Only the country column's presence is checked. The other ScopusApi columns read
            ' below must sit at lower indexes, or reading them throws.
            If UBound(sLineItem) >= igScopusApiCountryCol Then

                sAuthor = sLineItem(igScopusApiAuthorNamesCol).Split("|"c)
                sAuthorFirstName = sLineItem(igScopusApiAuthorFirstNamesCol).Split("|"c)
                sAuthorCountry = sLineItem(igScopusApiCountryCol).Split("|"c)

                'Reads in the IDs of every record if it is required
                If bAllowMultipleEntriesPerAuthorId = False Then sAuthorIDs = sLineItem(igScopusApiAuthorIdsCol).Split("|"c)


                ' Names, first names and countries are paired by position, so a record whose three
                ' lists differ in length is skipped entirely.
                If UBound(sAuthor) = UBound(sAuthorFirstName) And UBound(sAuthor) = UBound(sAuthorCountry) And UBound(sAuthorFirstName) >= 0 Then
                    'and only gather names if arrays are the same size and have at least one record in them.  
                    'Also for one author there appears to be no author name, which messes up the array lengths.

                    For iAuthorID = 0 To UBound(sAuthor)
                        'CountAuthorNamesByCountry
                        sAuthorFullFirstName = s_ScopusFirstFullFirstName(sAuthorFirstName(iAuthorID)) 'add null string if insufficient first name information
                        ScopusFirstNameStandardise(sAuthorFullFirstName)
                        sAuthorLastName = s_ScopusLastNameFromLastNameAndInitials(sAuthor(iAuthorID))
                        RetainOnlyFirstPartOfHyphenatedName(sAuthorLastName)

                        ' Country entries of two characters or fewer, including empty ones, are
                        ' skipped for this author.
                        If sAuthorCountry(iAuthorID).Length > 2 Then
                            'If the author has a country and it is of suitable length then see if it need to be added
                            If iCountryCount = iCountryMax Then
                                ' The country arrays and the first dimension of both frequency
                                ' tables are never enlarged, so iCountryMax caps the number of
                                ' countries. Once the count reaches it, the lookup is made with
                                ' the last argument True instead of False.
                                iCountryPtr = i_GetTriePositionForString(sAuthorCountry(iAuthorID), sCountry, iCountryLessPtr, iCountryMorePtr, iCountryCount, True)
                            Else
                                iCountryPtr = i_GetTriePositionForString(sAuthorCountry(iAuthorID), sCountry, iCountryLessPtr, iCountryMorePtr, iCountryCount, False)
                            End If

                            If iCountryPtr > 0 Then


                                'If the country is found (which it always should be) then: 

                                If iFirstNameCount = iFirstNameMax Then
                                    ' Both name tables are enlarged before the lookups below, so a
                                    ' newly added name always has a slot. This happens even when
                                    ' this author ends up not being counted.
                                    iFirstNameMax = CInt(iFirstNameMax * 1.5)
                                    ' ReDim Preserve can change only the last dimension of a
                                    ' multi-dimensional array. That is why names are the second
                                    ' index and countries the first, and the country dimension
                                    ' must stay iCountryMax here. Growth is by half each time:
                                    ' 100000 becomes 150000, then 225000.
                                    ReDim Preserve sFirstName(iFirstNameMax),
                                                   iFirstNameLessPtr(iFirstNameMax),
                                                   iFirstNameMorePtr(iFirstNameMax),
                                                   iFirstNameCountryFreq(iCountryMax, iFirstNameMax)
                                End If
                                If iLastNameCount = iLastNameMax Then
                                    iLastNameMax = CInt(iLastNameMax * 1.5)
                                    ReDim Preserve sLastName(iLastNameMax),
                                                   iLastNameLessPtr(iLastNameMax),
                                                   iLastNameMorePtr(iLastNameMax),
                                                   iLastNameCountryFreq(iCountryMax, iLastNameMax)
                                End If
                                Dim bTextMatch As Boolean
                                ' The filter is evaluated once per author rather than once per
                                ' record, so a matching record writes one log line for each author
                                ' with a usable country. A Nothing list, which the caller passes
                                ' when no text was given, accepts every record.
                                If sTextsToMatch Is Nothing Then
                                    bTextMatch = True
                                Else
                                    bTextMatch = False
                                End If
                                If Not sTextsToMatch Is Nothing Then
                                    Dim iTextsToMatch As Integer
                                    For iTextsToMatch = 0 To UBound(sTextsToMatch)
                                        ' IndexOf(String) is case-sensitive and uses the current
                                        ' culture. An empty search term, such as one produced by a
                                        ' doubled or trailing "|", is found at position 0 and so
                                        ' matches every record. The abstract is tested before the
                                        ' title and keywords, and only the first hit is logged.
                                        If sLineItem(igScopusApiAbstractCol).IndexOf(sTextsToMatch(iTextsToMatch)) >= 0 Then
                                            bTextMatch = True
                                            swLog.WriteLine(sTextsToMatch(iTextsToMatch) & vbTab & sLineItem(igScopusApiAbstractCol))
                                            Exit For
                                        End If
                                        If sLineItem(igScopusApiTitleCol).IndexOf(sTextsToMatch(iTextsToMatch)) >= 0 Then
                                            bTextMatch = True
                                            swLog.WriteLine(sTextsToMatch(iTextsToMatch) & vbTab & sLineItem(igScopusApiTitleCol))
                                            Exit For
                                        End If
                                        If sLineItem(igScopusApiKeywordsCol).IndexOf(sTextsToMatch(iTextsToMatch)) >= 0 Then
                                            bTextMatch = True
                                            swLog.WriteLine(sTextsToMatch(iTextsToMatch) & vbTab & sLineItem(igScopusApiKeywordsCol))
                                            Exit For
                                        End If
                                    Next
                                End If
                                ' In single-entry mode each author ID is counted only with its
                                ' first text-matching record. An author with no ID in the record,
                                ' or an empty ID, is never counted.
                                If bTextMatch = True And bAllowMultipleEntriesPerAuthorId = False Then
                                    'Find a pointer (so can mark it as used)

                                    If UBound(sAuthorIDs) >= iAuthorID Then
                                        'If the author ID exists then act on it

                                        If sAuthorIDs(iAuthorID) = "" Then
                                            'no usable author ID - this condition should never activate but here for robustness
                                            bAuthorIDAllowed = False
                                        Else

                                            ' The ID arrays are grown before the lookup, so a
                                            ' newly registered ID always has a slot.
                                            If iAuthorIdCount = iAuthorIdMax Then
                                                iAuthorIdMax *= 2
                                                ReDim Preserve sAuthorId(iAuthorIdMax),
                                                               bAuthorIDTextMatch(iAuthorIdMax),
                                                               iAuthorIdLessPtr(iAuthorIdMax),
                                                               iAuthorIdMorePtr(iAuthorIdMax)
                                            End If
                                            ipos1 = iAuthorIdCount
                                            ipos2 = i_GetTriePositionForString(sAuthorIDs(iAuthorID), sAuthorId, iAuthorIdLessPtr, iAuthorIdMorePtr, iAuthorIdCount, False)

                                            ' The count is read before and after the lookup. An
                                            ' unchanged count is taken to mean this ID was
                                            ' registered earlier, so the record is not counted
                                            ' again. IDs are only registered for text-matched
                                            ' records, so an author whose earlier records failed
                                            ' the filter can still be counted on a later one.
                                            If ipos1 = iAuthorIdCount Then
                                                'then the ID is not unique
                                                bAuthorIDAllowed = False
                                            Else
                                                'then the ID is unique so this record is part of the text encoded author identifier module
                                                bAuthorIDAllowed = True
                                            End If
                                        End If

                                    Else
                                        'If there is no author ID for this author (which happens a lot) then set bAuthorIDAllowed = False
                                        bAuthorIDAllowed = False
                                    End If
                                End If

                                'If 
                                '       Either the author ID can be used (e.g. it has been encoded or it is not used last check)
                                '       And the author ID is set and the First name exists

                                'Does the AuthorID  not exist?
                                If (bAllowMultipleEntriesPerAuthorId = True Or bAuthorIDAllowed = True) And bTextMatch = True Then
                                    'then flag this AuthorID as used. Only flag the first record of that ID. e.g. if the ID is encoded record but it has two records 
                                    'the second entry should alos be counted if this is the first author flagged.

                                    bAuthorIDTextMatch(ipos2) = True
                                    'Add the country and name frequencies to a new or preexisting FirstnameCountryList and LastnameCountryList, respectively


                                    If sAuthorFullFirstName.Length > 1 Then 'There have been some entries of one or two characters - maybe they are Chinese names or old-style first names ('R S' say)

                                        ' Only names of two or more characters are tabulated, so
                                        ' an empty first name is skipped. Name case is applied
                                        ' before the lookup, so the stored key is the converted
                                        ' form.
                                        TextProcessing.ConvertToNameCase(sAuthorFullFirstName)
                                        'Find the pointer to the index to be incremented
                                        j = i_GetTriePositionForString(sAuthorFullFirstName, sFirstName, iFirstNameLessPtr, iFirstNameMorePtr, iFirstNameCount, False)

                                        ' The table is indexed (country, name), matching the
                                        ' layout read by CountAuthorNamesByCountry_WriteNames.
                                        iFirstNameCountryFreq(iCountryPtr, j) += 1
                                    End If
                                    ' The same two-character minimum applies to last names.
                                    If sAuthorLastName.Length > 1 Then
                                        TextProcessing.ConvertToNameCase(sAuthorLastName)
                                        'Find the pointer to the index to be incremented
                                        k = i_GetTriePositionForString(sAuthorLastName, sLastName, iLastNameLessPtr, iLastNameMorePtr, iLastNameCount, False)

                                        iLastNameCountryFreq(iCountryPtr, k) += 1
                                    End If
                                End If
                            End If
                        End If
                        ' This exit runs whether or not the first author was counted, so a record
                        ' whose first author lacks a country or a name contributes nothing.
                        If bFirstAuthorOnly = True Then Exit For
                    Next iAuthorID
                End If
            End If

            'Read the next line.
            sReadText = sfilein.ReadLine
        End While
        sfilein.Close()
    End Sub



End Module
