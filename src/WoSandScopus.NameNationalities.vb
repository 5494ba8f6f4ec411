Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports System.Math
Imports System.IO
Imports Microsoft.VisualBasic.FileIO.FileSystem


Partial Module WoSandScopus
    Public Sub ProportionOfNamesByPercentile(ByRef sAuthorCountriesFile As String, ByRef sSaveFile As String)
        'This compares the name totals and the number of names that correspond most
        'to each country: these represent different interpretations of the probability
        'of a name occuring in a specific country.
        '
        'sAuthorCountriesFile contains for each author the number of times (s)he was found
        'to have a given nationality: the headers are country names.
        ' 
        'This analysis provides, for each country, the name Totals found for the country
        'as a proportion of all Totals, within sSaveFile, at specified percentiles -
        'i.e. for each percentile the proportion of the name totals that belongs to the 
        'country.  
        Dim iCol, iWoSCount, iScopusCount As Integer
        Dim iWoSPercentilePerYear(,) As Integer
        Dim iWoSPercentileTotalsPerYear() As Integer
        Dim iScopusPercentileTotalsPerYear() As Integer
        Dim dScopusPercentilePerYear() As Double
        Dim streamRead As StreamReader
        Dim sHeaders() As String
        Dim sLine As String
        Dim sOut() As String
        Dim iPercentile As Integer

        streamRead = New StreamReader(sAuthorCountriesFile)
        sLine = streamRead.ReadLine
        If sLine Is Nothing Then
            streamRead.Close()
            Exit Sub
        End If
        sHeaders = Split(sLine, vbTab)
        ReDim iWoSPercentilePerYear(UBound(sHeaders), 100)
        ReDim iWoSPercentileTotalsPerYear(UBound(sHeaders))
        ReDim iScopusPercentileTotalsPerYear(UBound(sHeaders))
        ReDim dScopusPercentilePerYear(UBound(sHeaders))

        sLine = streamRead.ReadLine
        Do While Not sLine Is Nothing
            sOut = Split(sLine, vbTab)
            ' Rows with fewer fields than the header are skipped. Column 0 holds the name and
            ' columns 1 onward hold per-country counts.
            If UBound(sOut) >= UBound(sHeaders) Then
                iWoSCount = 0
                For iCol = 1 To UBound(sHeaders)
                    iWoSCount = iWoSCount + Val(sOut(iCol))
                Next iCol
                ' Names with a zero total are skipped so the proportion below never divides by
                ' zero.
                If iWoSCount > 0 Then
                    For iCol = 1 To UBound(sHeaders)
                        iScopusCount = CInt(Val(sOut(iCol)))
                        If iScopusCount > 0 Then
                            ' Floor puts every proportion in 0..100, and 100 is reached only when
                            ' one country holds all of a name's counts. Example: 3 of 4 gives 75.
                            ' The bucket grows by the count itself, not by 1.
                            iPercentile = CInt(CLng(iScopusCount) * 100 \ iWoSCount)
                            iWoSPercentilePerYear(iCol, iPercentile) = iWoSPercentilePerYear(iCol, iPercentile) + iScopusCount
                            iScopusPercentileTotalsPerYear(iCol) = iScopusPercentileTotalsPerYear(iCol) + iScopusCount
                            ' Adds count * (count / row total), so dividing by the column total
                            ' gives a count-weighted mean proportion. With counts 3 and 1, the
                            ' first country adds 3 * 3/4 = 2.25.
                            dScopusPercentilePerYear(iCol) = dScopusPercentilePerYear(iCol) + iScopusCount / iWoSCount * iScopusCount
                        End If
                    Next iCol
                End If
            End If
            sLine = streamRead.ReadLine
        Loop
        streamRead.Close()

        Dim streamWrite As StreamWriter
        streamWrite = New StreamWriter(sSaveFile)
        streamWrite.Write("Percentile\Country")
        For iCol = 1 To UBound(sHeaders)
            streamWrite.Write(vbTab & sHeaders(iCol))
        Next iCol
        streamWrite.WriteLine()
        For iPercentile = 100 To 0 Step -1
            streamWrite.Write(iPercentile)
            For iCol = 1 To UBound(sHeaders)
                ' Percentiles are walked from 100 down and summed, so each row is the share of the
                ' country's total at that percentile or above. The 0 row is therefore always 1 for
                ' a column with any counts.
                iWoSPercentileTotalsPerYear(iCol) = iWoSPercentileTotalsPerYear(iCol) + iWoSPercentilePerYear(iCol, iPercentile)
                streamWrite.Write(vbTab & Format(iWoSPercentileTotalsPerYear(iCol) / iScopusPercentileTotalsPerYear(iCol), "0.000000"))
            Next iCol
            streamWrite.WriteLine()
        Next iPercentile
        streamWrite.Write("Total")
        For iCol = 1 To UBound(sHeaders)
            streamWrite.Write(vbTab & iScopusPercentileTotalsPerYear(iCol))
        Next iCol
        streamWrite.WriteLine()
        streamWrite.Write("Average percent")
        For iCol = 1 To UBound(sHeaders)
            streamWrite.Write(vbTab & Format(dScopusPercentilePerYear(iCol) / iScopusPercentileTotalsPerYear(iCol), "0.000000"))
        Next iCol
        streamWrite.WriteLine()
        streamWrite.Close()
    End Sub

    Public Sub SummariseCountryMentionsByAuthorNationality(ByRef sGeneralFile As String, ByRef sCountryMentionFile As String, ByRef sCountry As String, ByRef sSaveFile As String)
        'This uses CountryMentionsAddToFirstNames to find for every authorname the number of times
        'that [author, country] is mentioned in theparentheses after author names, whether the
        'mention is correct or not. This procedure divides all names into percentiles by the 
        'percent of their mentions that correspond to the country given by sCountry. Within each
        'percentile it lists the proportion of names mentioning the country and the proportion
        'of names not indicating membership of the country (note that they can't mention a different
        'country).  Names indicating other countries are excluded.
        'See AuthorNationalityReporting() for relevance of numbers reported
        'To do this it reads in sGeneralFile, sCountryMentionFile.
        'Create variables, and size assuming there are no more than 10,000 more lines
        'in the two files
        Dim iLineCount As Integer = modBasicFileOperations.i_CountLinesInFile(sGeneralFile, False) + 10000

        'sName contains names to summarise
        'iCountryNameFreq, iNotCountryNameFreq refer to mentions of the country
        'name, not other country names, not correct mentions.
        Dim sFName(iLineCount) As String, iCountryNameFreq(iLineCount) As Integer, iNotCountryNameFreq(iLineCount) As Integer
        Dim iExcludeCountryNameFreq(iLineCount) As Integer, iExcludeNotCountryNameFreq(iLineCount) As Integer
        Dim iNameCount As Integer
        ' Both reads share sFName and the two link arrays, so a name keeps one index across both
        ' files and the mention arrays line up with the general ones. The link arrays must not be
        ' changed between the calls.
        AuthorNameByCountryFileRead(sGeneralFile, sCountry, sFName, iExcludeCountryNameFreq, iExcludeNotCountryNameFreq, iCountryNameFreq, iNotCountryNameFreq, iNameCount, iLineCount)
        'Now read in the mentions file and do the same thing, storing the results in a different array
        'sName contains names to summarise
        'iCountryNameFreq, iNotCountryNameFreq refer to mentions of the country
        'name, not other country names, not correct mentions.
        Dim iNameMinFreq As Integer
        Dim iCountryNameMentionFreq(iLineCount) As Integer, iNotCountryNameMentionFreq(iLineCount) As Integer
        AuthorNameByCountryFileRead(sCountryMentionFile, sCountry, sFName, iExcludeCountryNameFreq, iExcludeNotCountryNameFreq, iCountryNameMentionFreq, iNotCountryNameMentionFreq, iNameCount, iLineCount)
        'Now generate output from iCountryNameFreq(), iNotCountryNameFreq(), iNotCountryNameMentionFreq() divided by percentiles,
        'generated from iCountryNameFreq()/(iCountryNameFreq() + iNotCountryNameFreq())
        iNameMinFreq = 100
        ' Two tables are written, one keeping names with at least 100 occurrences and one with at
        ' least 10. The file name ending is built from the threshold.
        SummariseCountryMentionsByAuthorNationalitySavePercentiles(sFName, iCountryNameFreq, iNotCountryNameFreq, iNotCountryNameMentionFreq, iNameCount, iNameMinFreq, sCountry, s_FilenameNewEnding(sSaveFile, " " & CStr(iNameMinFreq) & "f.txt"))
        iNameMinFreq = 10
        SummariseCountryMentionsByAuthorNationalitySavePercentiles(sFName, iCountryNameFreq, iNotCountryNameFreq, iNotCountryNameMentionFreq, iNameCount, iNameMinFreq, sCountry, s_FilenameNewEnding(sSaveFile, " " & CStr(iNameMinFreq) & "f.txt"))

    End Sub
    Private Sub SummariseCountryMentionsByAuthorNationalitySavePercentiles(ByRef sName() As String, ByRef iCountryNameFreq() As Integer, ByRef iNotCountryNameFreq() As Integer,
                                                                           ByRef iNotCountryNameMentionFreq() As Integer, iNameCount As Integer, iNameMinFreqToUse As Integer, ByRef sCountry As String, ByRef sSaveFile As String)
        'Divides names into percentiles defined by
        '100*iCountryNameFreq()/(iCountryNameFreq() + iNotCountryNameFreq())
        'and below a given minimum summed frequency removes the remainder from consideration.
        'sName is the array of names
        'iCountryNameFreq() is the frequency of correct mentions of the country name 
        'iNotCountryNameFreq() is the frequency of mentions that include the name, but where the person is rightly 
        'associated with a different country or name
        'sSaveFile is the file into which percentile information shall be placed.
        Dim sPercentileExemplar(100) As String, iName, iPercentile As Integer
        Dim iPercentileNameFrequency(100) As Integer, iPercentileTotalFrequency(100) As Integer
        Dim iPercentileNonCountryFrequency(100) As Integer, iPercentileNonCountryMentionedFrequency(100) As Integer
        For iPercentile = 0 To 100
            sPercentileExemplar(iPercentile) = ""
        Next iPercentile
        'Sort names into percentiles
        For iName = 1 To iNameCount
            ' The denominator below is at least iNameMinFreqToUse. Names with no counts in the
            ' general file, including names seen only in the mentions file, are left out whenever
            ' the minimum is above 0.
            If iCountryNameFreq(iName) + iNotCountryNameFreq(iName) >= iNameMinFreqToUse Then
                ' CInt rounds to nearest, with halves going to the even value, unlike the Floor
                ' used in ProportionOfNamesByPercentile. So 2 of 3 gives 67 and 1 of 8 (12.5)
                ' gives 12.
                iPercentile = CInt(100 * iCountryNameFreq(iName) / (iCountryNameFreq(iName) + iNotCountryNameFreq(iName)))
                ' The exemplar is the first qualifying name met in index order.
                If sPercentileExemplar(iPercentile) = "" Then sPercentileExemplar(iPercentile) = sName(iName)
                iPercentileNameFrequency(iPercentile) = iPercentileNameFrequency(iPercentile) + 1
                iPercentileTotalFrequency(iPercentile) = iPercentileTotalFrequency(iPercentile) + iCountryNameFreq(iName) + iNotCountryNameFreq(iName)
                iPercentileNonCountryFrequency(iPercentile) = iPercentileNonCountryFrequency(iPercentile) + iNotCountryNameFreq(iName)
                iPercentileNonCountryMentionedFrequency(iPercentile) = iPercentileNonCountryMentionedFrequency(iPercentile) + iNotCountryNameMentionFreq(iName)
            End If
        Next iName

        'Write out percentiles
        Dim sWoSPaperPerYear As StreamWriter = New StreamWriter(sSaveFile), dValue As Double, sValue As String
        sWoSPaperPerYear.WriteLine(sCountry & " percentile" & vbTab & "Example" & vbTab & "Unique names" & vbTab & "Total names" & vbTab & "Non-country names" & vbTab & "Non-country names mentioning country" & vbTab & "Percent of non-country names that mention the country")
        For iPercentile = 0 To 100
            Try
                dValue = iPercentileNonCountryMentionedFrequency(iPercentile) / iPercentileNonCountryFrequency(iPercentile)
                If iPercentileNonCountryFrequency(iPercentile) = 0 Then sValue = "" Else sValue = Format(dValue, "0.000000")
            Catch ex As Exception
                sValue = ""
            End Try
            sWoSPaperPerYear.WriteLine(CStr(iPercentile) & vbTab &
                sPercentileExemplar(iPercentile) & vbTab & CStr(iPercentileNameFrequency(iPercentile)) & vbTab &
                CStr(iPercentileTotalFrequency(iPercentile)) & vbTab & CStr(iPercentileNonCountryFrequency(iPercentile)) & vbTab & CStr(iPercentileNonCountryMentionedFrequency(iPercentile)) & vbTab & sValue)
        Next iPercentile
        sWoSPaperPerYear.Close()

    End Sub
    Private Sub AuthorNameByCountryFileRead(ByRef sAuthorCountryFile As String, ByRef sCountry As String, ByRef sName() As String,
                                            ByRef iNameLessPtr() As Integer, ByRef iNameMorePtr() As Integer,
                                            ByRef iCountryNameFreq() As Integer, ByRef iNotCountryNameFreq() As Integer, ByRef iNameCount As Integer, ByRef iNameMax As Integer)
        'Reads sAuthorCountryFile to find name-associated c country associations, updating 
        'sName()  - a sorted author name vetor
        'iNameLessPtr, iNameMorePtr - a binary search tree giving links between the indices of arrays to sName with alphabetically lesser/greater values
        'iCountryNameFreq() - a vector giving the frequency of the name  corresponding to the country that it has been assigned in sAuthorCountryFile
        ' - note that names corresponding to no country are excluded.
        'iNotCountryNameFreq() - a vector giving the frequency of people 
        'having the name that do not come from the country
        'iNameCount gives the largest index position in the array used so far
        'iNameMax is the maximum index to the arrays passed, and the size of the arrays minus 1.
        'The routine takes no account of middle names: names with
        'different middle names are accumulated as separate names.
        '
        'sCountry is the nationality whose name frequencies are to be summarised.
        Dim iRow, iNameIdent, iCol, iCountryCol As Integer, bExcludeCol(1000) As Boolean
        Dim streamRead As StreamReader
        Dim sHeaders() As String
        Dim sLine As String
        Dim sOut() As String

        streamRead = New StreamReader(sAuthorCountryFile)
        sLine = streamRead.ReadLine
        'Find the column of the country and the columns to exclude.
        If Not sLine Is Nothing Then
            sHeaders = Split(sLine, vbTab)
            For iCol = 1 To UBound(sHeaders)
                Select Case sHeaders(iCol)
                    ' Columns headed "", "None" or "NA" never add to iNotCountryNameFreq. A
                    ' sCountry equal to one of these can never be found, because those headers
                    ' take this branch.
                    Case "", "None", "NA"
                        bExcludeCol(iCol) = True
                    Case Else
                        If sHeaders(iCol) = sCountry Then iCountryCol = iCol
                End Select
            Next iCol
            If iCountryCol = 0 Then
                MsgBox("Country name " & sCountry & " not found in headers for " & sAuthorCountryFile & vbCrLf & vbCrLf & "Giving up!")
                streamRead.Close()
                End
            End If
            sLine = streamRead.ReadLine
        End If

        Do While Not sLine Is Nothing
            sOut = Split(sLine, vbTab)
            ' Rows ending before the country column are ignored. Shorter rows that do reach it are
            ' counted only for the columns they have.
            If UBound(sOut) >= iCountryCol Then

                iNameIdent = i_GetTriePositionForString(sOut(0), sName, iNameLessPtr, iNameMorePtr, iNameCount, False)

                For iCol = 1 To iCountryCol - 1
                    If Not sOut(iCol) = "0" And Not bExcludeCol(iCol) Then iNotCountryNameFreq(iNameIdent) = iNotCountryNameFreq(iNameIdent) + Val(sOut(iCol))
                Next iCol
                ' Counts add to whatever the arrays already hold, so a second file adds to the
                ' first. A "0" is skipped as text, and other text goes through Val.
                If Not sOut(iCountryCol) = "0" Then iCountryNameFreq(iNameIdent) = iCountryNameFreq(iNameIdent) + Val(sOut(iCountryCol))
                For iCol = iCountryCol + 1 To UBound(sOut)
                    If Not sOut(iCol) = "0" And Not bExcludeCol(iCol) Then iNotCountryNameFreq(iNameIdent) = iNotCountryNameFreq(iNameIdent) + Val(sOut(iCol))
                Next iCol

            End If
            sLine = streamRead.ReadLine

            ' This inner loop reads every remaining row, so the outer loop body runs only for the
            ' first data row. Both blocks must apply the same counting rules.
            Do While Not sLine Is Nothing
                sOut = Split(sLine, vbTab)

                If UBound(sOut) >= iCountryCol Then
                    iNameIdent = i_GetTriePositionForString(sOut(0), sName, iNameLessPtr, iNameMorePtr, iNameCount, False)
                    For iCol = 1 To iCountryCol - 1
                        If Not sOut(iCol) = "0" And Not bExcludeCol(iCol) Then iNotCountryNameFreq(iNameIdent) = iNotCountryNameFreq(iNameIdent) + Val(sOut(iCol))
                    Next iCol
                    If Not sOut(iCountryCol) = "0" Then iCountryNameFreq(iNameIdent) = iCountryNameFreq(iNameIdent) + Val(sOut(iCountryCol))
                    For iCol = iCountryCol + 1 To UBound(sOut)
                        If Not sOut(iCol) = "0" And Not bExcludeCol(iCol) Then iNotCountryNameFreq(iNameIdent) = iNotCountryNameFreq(iNameIdent) + Val(sOut(iCol))
                    Next iCol
                End If
                sLine = streamRead.ReadLine
            Loop
        Loop
        streamRead.Close()

    End Sub

    Public Sub ListNamesAssociatingWithCountry(ByRef sAuthorCountriesFile As String, ByRef sCountry As String, ByRef sSaveFile As String)
        'Read in name, country file and record names where the country of interest is non-zero.  This populates three arrays
        'sNames(), iCountryness(), aiTotalAuthors() (for the total number of authors with that name, including those otherwise unassigned)
        'which are saved sorted by the degree of proportion of countryness.
        Dim iRows As Integer, iRowCount As Integer, iNamecount As Integer = modBasicFileOperations.i_CountLinesInFile(sAuthorCountriesFile, False)
        Dim sName(iNamecount) As String, iCountryness(iNamecount) As Integer, iTotalAuthors(iNamecount) As Integer, idx(), iIdx As Integer
        Dim iTotalAuthorCountOverCountries(200) As Integer, dProportion(iNamecount) As Double, iCol, iCountryCol As Integer
        Dim streamRead As StreamReader = New StreamReader(sAuthorCountriesFile), sLine As String = streamRead.ReadLine, sHeaders() As String
        If Not sLine Is Nothing Then
            sHeaders = Split(sLine, vbTab)
            For iCol = 1 To UBound(sHeaders)
                ' The first header equal to sCountry is used.
                If sCountry = sHeaders(iCol) Then
                    iCountryCol = iCol
                    Exit For
                End If
            Next iCol
            If iCountryCol = 0 Then
                MsgBox(sCountry & " not found in " & sAuthorCountriesFile)
                streamRead.Close()
                Exit Sub
            End If
            sLine = streamRead.ReadLine
        End If

        Dim sOut() As String, streamWrite As StreamWriter

        Do While Not sLine Is Nothing
            sOut = Split(sLine, vbTab)
            If UBound(sOut) >= iCountryCol Then
                If Not sOut(iCountryCol) = "0" Then
                    iRowCount = iRowCount + 1
                    sName(iRowCount) = sOut(0)
                    ' Only names with a non-zero count for the country are kept. The total sums
                    ' every column, including unassigned ones, so the proportion is at most 1 for
                    ' non-negative counts. For example 6 here and 2 elsewhere gives 0.750.
                    iCountryness(iRowCount) = CInt(Val(sOut(iCountryCol)))
                    For iCol = 1 To UBound(sOut)
                        If Not sOut(iCol) = "0" Then iTotalAuthors(iRowCount) = iTotalAuthors(iRowCount) + CInt(Val(sOut(iCol)))
                    Next iCol
                    dProportion(iRowCount) = iCountryness(iRowCount) / iTotalAuthors(iRowCount)
                End If
            End If
            If UBound(sOut) > UBound(iTotalAuthorCountOverCountries) Then ReDim Preserve iTotalAuthorCountOverCountries(UBound(sOut))
            For iCol = 1 To UBound(sOut)
                If Not sOut(iCol) = "0" Then iTotalAuthorCountOverCountries(iCol) = iTotalAuthorCountOverCountries(iCol) + CInt(Val(sOut(iCol)))
            Next iCol
            sLine = streamRead.ReadLine
        Loop
        streamRead.Close()

        ReDim idx(iRowCount)
        For iRows = 1 To iRowCount
            idx(iRows) = iRows
        Next iRows

        ' Only idx is reordered by descending proportion, and every output column is read through
        ' idx so the fields of a row stay together.
        QuickSortDoubleViaIndexDescending(dProportion, idx, 1, iRowCount)
        streamWrite = New StreamWriter(sSaveFile)
        streamWrite.WriteLine(sCountry & vbTab & "Authors in " & sCountry & vbTab & "Proportion in " & sCountry & vbTab & "Authors total")
        For iRows = 1 To iRowCount
            streamWrite.WriteLine(sName(idx(iRows)) & vbTab & iCountryness(idx(iRows)) & vbTab & Format(dProportion(idx(iRows)), "0.000") & vbTab & iTotalAuthors(idx(iRows)))
        Next iRows
        streamWrite.Close()

    End Sub

    Private Sub FindScopusIDsOfArticlesMatchingQueryFirstNames(ByRef sQueryCountry As String, ByRef sQueryGender As String, ByRef sGenderFileF As String, ByRef sGenderFileM As String,
                                                     iQueryFieldCode As String, ByRef sQueryKeywords As String, ByRef sScopusArchiveRootFolder As String, ByVal iFirstYear As Integer,
                                                     ByVal iLastYear As Integer, ByRef sFirstNamesFile As String, ByRef frmSearch As Search)
        'Read through sScopusArchiveRootFolder looking for articles in the given years that match the query.  Save
        'the lower case first name of the first author of each match in sFirstNamesFile, one name to a line after a header.
        Dim sText As String, iPos, iFieldCode As Integer
        ' These are fixed tab-separated field positions within each archive line. The author name
        ' field is the one held in iAuthorFirstNames.
        Dim iAuthorFirstNames As Integer = igScopusApiAuthorFirstNamesCol, iScopusId As Integer = igScopusApiIdCol, iAddress As Integer = igScopusApiCountryCol, iTitle As Integer = igScopusApiTitleCol, iAbstract As Integer = igScopusApiAbstractCol, iKeywords As Integer = igScopusApiKeywordsCol
        Dim iCount As Integer, sQueryKeywordList() As String
        Dim sFemaleNames(), sMaleNames() As String, iFemaleNameMax, iMaleNameMax As Integer

        'Read in list of names for known males and females of Scopus authors for whom first names are known.
        If sQueryGender = "" Then
        Else
            Call ReadAndSortTextFileLcTrim(sGenderFileF, sFemaleNames, iFemaleNameMax)
            Call ReadAndSortTextFileLcTrim(sGenderFileM, sMaleNames, iMaleNameMax)
        End If

        'Split the keyword list for searching
        If sQueryKeywords = "" Then
        Else
            sQueryKeywordList = Split(sQueryKeywords, "|")
        End If

        Dim q As Integer, r, s As Integer, sScopusFolders() As String, sFiles() As String, streamReadScopus As StreamReader, streamWriteFirstNames As StreamWriter
        Dim sContent() As String, sNameWorking As String, bCopy As Boolean, iGen As Integer, bMatchingKeyword As Boolean
        Dim sName As String, iAt As Integer

        streamWriteFirstNames = New StreamWriter(sFirstNamesFile)
        streamWriteFirstNames.WriteLine("Name")
        For q = iFirstYear To iLastYear
            sScopusFolders = Directory.GetDirectories(s_ScopusApiFolderMatchingYear(sScopusArchiveRootFolder, q), "*.*")
            ' Each year folder must hold at least one subfolder, and only the first one returned
            ' is read.
            sFiles = Directory.GetFiles(sScopusFolders(0), "*.txt")
            frmSearch.Text = "Matching files with ScopusAPI complete data from: " & q
            ' DoEvents lets the form repaint its status text during the long scan.
            Application.DoEvents()
            For r = 0 To UBound(sFiles)
                iFieldCode = Val(s_FileNameOfFile(sFiles(r)).Substring(0, 4))
                s = CInt(Floor(iFieldCode / 100))
                ' A file passes when the query code is 0 (all fields), equals the file's
                ' four-digit code, or is below 40 and equals the code's first two digits. For
                ' example file 1702 gives s = 17, so a query of 17 takes every 17xx file while
                ' 1702 takes only that file.
                If (Not CDbl(iQueryFieldCode) = 0 AndAlso Not iQueryFieldCode = iFieldCode) AndAlso Not (iQueryFieldCode < 40 AndAlso CDbl(iQueryFieldCode) = s) Then Continue For
                streamReadScopus = New StreamReader(sFiles(r))
                frmSearch.Text = iCount & " matches so far. " & iFieldCode & "/3616: " & q
                Application.DoEvents()

                sText = streamReadScopus.ReadLine
                ' The first line of each file is a header and is skipped.
                If Not sText Is Nothing Then sText = streamReadScopus.ReadLine
                'Pick up all lines that match the query 
                Do While Not sText Is Nothing
                    sContent = Split(sText, vbTab)
                    'Lines without an address are skipped
                    If Not UBound(sContent) < iAddress Then

                        'Check whether matched-Country
                        bCopy = True
                        If Not sQueryCountry = "" Then
                            ' The address must be exactly the query country, or start with it
                            ' followed by "|", so only the first listed address counts. For query
                            ' "UK": "UK" and "UK|USA" pass, while "UKR" and "USA|UK" fail. The
                            ' match is case-sensitive.
                            If sContent(iAddress).IndexOf(sQueryCountry) = 0 Then
                                If Not sContent(iAddress).Length = sQueryCountry.Length Then
                                    If Not sContent(iAddress).IndexOf(sQueryCountry & "|") = 0 Then bCopy = False
                                End If
                            Else
                                bCopy = False
                            End If
                        End If

                        'Check whether matched to gender
                        If Not sQueryGender = "" Then
                            ' Only the first author's entry before "|" is checked. An empty field,
                            ' or one starting with "|", rejects the row.
                            iPos = sContent(iAuthorFirstNames).IndexOf("|")
                            If Not sContent(iAuthorFirstNames) = "" AndAlso Not iPos = 0 Then
                                If iPos > 0 Then sContent(iAuthorFirstNames) = sContent(iAuthorFirstNames).Substring(0, iPos)
                                sNameWorking = sContent(iAuthorFirstNames).ToLower.Trim
                                iAt = sNameWorking.IndexOf(" ")
                                ' The gender lookup uses the lower-case first word, and the sorted
                                ' lists are searched from position 1. A gender code other than "M"
                                ' or "F" leaves bCopy unchanged.
                                If iAt > 0 Then sNameWorking = sNameWorking.Substring(0, iAt)
                                Select Case sQueryGender
                                    Case "M"
                                        If Not (i_FindStringPositionInSortedArray(sNameWorking, sMaleNames, 1, iMaleNameMax) > 0) Then bCopy = False
                                    Case "F"
                                        If Not (i_FindStringPositionInSortedArray(sNameWorking, sFemaleNames, 1, iFemaleNameMax) > 0) Then bCopy = False
                                End Select
                            Else
                                bCopy = False
                            End If

                        End If
                        'check whether matched-keyword
                        If Not sQueryKeywords = "" Then
                            bMatchingKeyword = False
                            ' The row matches when any "|"-separated keyword occurs as a
                            ' case-sensitive substring of the title, keywords or abstract.
                            For iGen = 0 To UBound(sQueryKeywordList)
                                'For each keyword check title, keywords and abstract
                                If sContent(iTitle).IndexOf(sQueryKeywordList(iGen)) >= 0 Then
                                    bMatchingKeyword = True
                                    Exit For
                                ElseIf sContent(iAbstract).IndexOf(sQueryKeywordList(iGen)) >= 0 Then
                                    bMatchingKeyword = True
                                    Exit For
                                ElseIf sContent(iKeywords).IndexOf(sQueryKeywordList(iGen)) >= 0 Then
                                    bMatchingKeyword = True
                                    Exit For
                                End If
                            Next iGen
                            If Not bMatchingKeyword Then bCopy = False
                        End If
                        If bCopy Then
                            If sContent(iAuthorFirstNames).Length > 0 Then
                                'We have a match
                                iPos = sContent(iAuthorFirstNames).IndexOf("|")
                                If iPos > 0 Then sContent(iAuthorFirstNames) = sContent(iAuthorFirstNames).Substring(0, iPos)
                                sName = sContent(iAuthorFirstNames).ToLower
                                iAt = sName.IndexOf(" ")
                                If iAt > 0 Then
                                    sName = sName.Substring(0, iAt)
                                End If

                                ' One line is written per matching article, so a name repeats once
                                ' per article.
                                streamWriteFirstNames.WriteLine(sName)
                                iCount = iCount + 1
                            End If
                        End If
                    End If
                    sText = streamReadScopus.ReadLine
                Loop
                streamReadScopus.Close()

            Next r
        Next q
        streamWriteFirstNames.Close()

    End Sub

End Module
