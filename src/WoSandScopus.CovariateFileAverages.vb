Option Strict Off
Option Explicit On

Partial Module WoSandScopus
    Private ln As Boolean

    ''' <summary>
    ''' Fills the covariates for one Scopus record whose columns have been augmented with gender
    ''' data. Positions 14 to 20 are read as authors, author genders, first author, affiliations and
    ''' countries. Counts are distinct non-empty entries split on "|".
    ''' </summary>
    Sub RegressionCovariatesForScopusArticles(ByRef sScopusRecord() As String, _
                                                ByRef sMaleNamesSorted() As String, _
                                                ByVal iMaleNamesCount As Integer, _
                                                ByRef sFemaleNamesSorted() As String, _
                                                ByVal iFemaleNamesCount As Integer, _
                                                ByRef iUniqueAuthors As Integer, _
                                                ByRef iUniqueInstitutions As Integer, _
                                                ByRef iUniqueCountries As Integer, _
                                                ByRef iFirstAuthorGender As Integer, _
                                                ByRef iLastAuthorGender As Integer, _
                                                ByRef fFemaleProportionOfKnown As Double, _
                                                ByRef fGenderKnownProportion As Double)

        'Also calculates the statistical "Covariates" used in regression.
        'The input record is a Scopus article record (the new Scopus format from 2013/4 or later)
        'More columns can be added at the end of the record by adding more entries at the end of the array.  These will be ignored by WA 
        'when it reads input data, but by then slower than columns inserted earlier in the record.

        Dim bWarnedOfMiscount As Boolean = False
        Dim i, iOffset As Integer
        Dim iAuthorsPosition As Integer = 14
        Dim iAuthorGendersPosition As Integer = 15
        Dim iFirstAuthorPosition As Integer = 16
        Dim iFirstAffiliationsPosition As Integer = 18
        Dim iAffiliationsPosition As Integer = 19
        Dim iFirstAuthorCountriesFromGenderAugmentedScopus As Integer = 20

        'Scopus 2015 records without added gender data ===================================================================================
        '0	EID 
        '1  Author(s) ID 
        '2	Authors 
        '3	Title 
        '4	Year 
        '5	Affiliations 
        '6  Author Affiliation IDs
        '7	Source title 
        '8	Volume 
        '9	Issue 
        '10	Art. No. 
        '11	Page start 
        '12	Page end 
        '13	Page count 
        '14	Cited by
        '15	DOI 
        '16	Link 
        '17	Affiliation unique IDs 
        '18	Affiliation unique names 
        '19	Affiliation unique countries 
        '20	First author unique affiliation 
        '21	First author unique affiliation ID 
        '22	First author unique affiliation country 
        '23	Corresponding author unique affiliation 
        '24	Corresponding author unique affiliation ID 
        '25	Corresponding author unique affiliation  country 
        '26	First affiliation position 
        '27	Last affiliation position 

        'Added columns:
        ' 0	Authors (+genders)  
        ' 1	Corresponding author 
        ' 2	Affiliations (+genders)
        ' 3	Addresses (+genders)  
        ' 4	First author 
        ' 5	Last author 
        ' 6	First author affiliations  
        ' 7	First author countries  
        ' 8	First author genders 
        ' 9	Last author affiliations 
        '10	Last author countries  
        '11	Last author genders  
        '12	Corresponding author affiliations  
        '13	Corresponding author countries  
        '14	Corresponding author genders 
        '15	Author gender abbreviation

        'Initialise values
        iUniqueAuthors = -1
        iUniqueInstitutions = -1
        iUniqueCountries = -1
        ' The first author defaults to unknown gender, but the last author stays -1 when there is
        ' no gender column.
        iFirstAuthorGender = igUnknownGender
        iLastAuthorGender = -1
        fFemaleProportionOfKnown = -1
        fGenderKnownProportion = -1

        'Cancel subroutine if record array has wrong number of columns

        If UBound(sScopusRecord) < iFirstAuthorCountriesFromGenderAugmentedScopus Then Exit Sub

        'number of unique authors
        If sScopusRecord(iFirstAuthorPosition) <> "" Then
            ' The first-choice column is preferred. The second column is used only when the first
            ' is empty.
            iUniqueAuthors = i_CountUniqueNonEmptyValuesInList(sScopusRecord(iFirstAuthorPosition), "|")
        Else : If sScopusRecord(iAuthorsPosition) <> "" Then
                iUniqueAuthors = i_CountUniqueNonEmptyValuesInList(sScopusRecord(iAuthorsPosition), "|")
            End If
        End If
        'number of unique institutions
        If sScopusRecord(iFirstAffiliationsPosition) <> "" Then
            iUniqueInstitutions = i_CountUniqueNonEmptyValuesInList(sScopusRecord(iFirstAffiliationsPosition), "|")
        Else : If sScopusRecord(iAffiliationsPosition) <> "" Then
                iUniqueInstitutions = i_CountUniqueNonEmptyValuesInList(sScopusRecord(iAffiliationsPosition), "|")
            End If
        End If
        'number of unique countries
        If sScopusRecord(iFirstAuthorCountriesFromGenderAugmentedScopus) <> "" Then
            ' The country count has no fallback column, so it stays -1 when this column is empty.
            iUniqueCountries = i_CountUniqueNonEmptyValuesInList(sScopusRecord(iFirstAuthorCountriesFromGenderAugmentedScopus), "|")
        End If
        'First and last author genders and gender proportions
        Dim iFemales As Integer, iMales As Integer, iUnknowns As Integer, iUniqueAuthorsFromGenders As Integer
        Dim sAuthor As String
        Dim iGender As Integer
        If sScopusRecord(iAuthorGendersPosition) <> "" Then
            Dim sAllAuthors() As String = sScopusRecord(iAuthorGendersPosition).Split("|")
            Dim sAllAffiliations() As String
            If sScopusRecord(iFirstAuthorPosition) <> "" Then
                sAllAffiliations = sScopusRecord(iFirstAuthorPosition).Split("|")
            Else : sAllAffiliations = sScopusRecord(iAuthorsPosition).Split("|")
            End If

            For i = 0 To UBound(sAllAuthors)

                ' An author is counted only at the first position or when the name list entry
                ' differs from the one before it, so consecutive repeats count once. Positions
                ' beyond the end of the name list are never counted after the first.
                If i = 0 OrElse (i <= UBound(sAllAffiliations) AndAlso sAllAffiliations(i) <> sAllAffiliations(i - 1)) Then

                    sAuthor = sAllAuthors(i)
                    iUniqueAuthorsFromGenders = iUniqueAuthorsFromGenders + 1
                    ' The first name is taken as the text before the first space. A leading space
                    ' gives index 0, and the text is then kept whole.
                    iOffset = sAuthor.IndexOf(" ")
                    If iOffset > 0 Then sAuthor = sAuthor.Substring(0, iOffset)
                    ' Lowercase is needed because the name lists are searched as lowercase sorted
                    ' arrays.
                    sAuthor = sAuthor.ToLower
                    iGender = i_Gender(sAuthor, sMaleNamesSorted, iMaleNamesCount, sFemaleNamesSorted, iFemaleNamesCount)
                    If i = 0 Then iFirstAuthorGender = iGender
                    Select Case iGender
                        Case Is = igFemaleGender : iFemales = iFemales + 1
                        Case Is = igMaleGender : iMales = iMales + 1
                        Case Is = igUnknownGender : iUnknowns = iUnknowns + 1
                    End Select
                End If
            Next
            If iUniqueAuthorsFromGenders > 0 Then

                ' Proportions use distinct authors only. With 3 female, 1 male and 2 unknown, the
                ' female share of known is 3/4 = 0.75 and the known share is 4/6 ≈ 0.667. The
                ' female share stays -1 when no gender is known.
                If iFemales + iMales > 0 Then fFemaleProportionOfKnown = iFemales / (iFemales + iMales)
                ' After the loop, iGender still holds the gender of the last author that was
                ' counted, so this is the last distinct author rather than simply the last list
                ' entry.
                iLastAuthorGender = iGender
                fGenderKnownProportion = (iMales + iFemales) / iUniqueAuthorsFromGenders
            End If
            If iUniqueAuthorsFromGenders <> iUniqueAuthors And bWarnedOfMiscount = False Then
                MsgBox("Warning! Unique authors not counted differently at" & vbNewLine & sScopusRecord(iFirstAuthorPosition) & vbNewLine & sScopusRecord(iAuthorsPosition))
                bWarnedOfMiscount = True
            End If
        End If
    End Sub

    Public Function i_Gender(ByRef sFirstNameWithBracketGender As String) As Integer
        'Expects name data to have an [M] or [F] gender designation mark somewhere in the string

        If sFirstNameWithBracketGender.IndexOf("[M]") >= 0 Then Return igMaleGender

        If sFirstNameWithBracketGender.IndexOf("[F]") >= 0 Then Return igFemaleGender

        Return igUnknownGender
    End Function

    Public Function i_Gender(ByRef sFirstNameOnlyLowercase As String, _
                             ByRef sMaleNamesSorted() As String, _
                             ByVal iMaleNamesCount As Integer, _
                             ByRef sFemaleNamesSorted() As String, _
                             ByVal iFemaleNamesCount As Integer) As Integer
        'Expects only the first name, in lowercase, without any other information or preceding spaces, or separate arrays of sorted male and female names.
        'Could have done this with one vector with the sex being either an m or f character, but this way may prove faster when matching lots of names.

        If i_FindStringPositionInSortedArray(sFirstNameOnlyLowercase, sMaleNamesSorted, 1, iMaleNamesCount) > 0 Then Return igMaleGender
        If i_FindStringPositionInSortedArray(sFirstNameOnlyLowercase, sFemaleNamesSorted, 1, iFemaleNamesCount) > 0 Then Return igFemaleGender
        Return igUnknownGender
    End Function

    ''' <summary>
    ''' For each M file, this writes a B file holding the M file's rows and then the data rows of
    ''' the matching F file.
    ''' </summary>
    Sub MatchArticlesWithScopusAPIFilesAddRegressionCovariates(ByRef sCovFiles() As String)

        'Adds Scopus cov2 files with regression covariates to the cov files with NLCS data to make complete cov files
        'This is a "one use" subroutine, written to fix a problem produced by use of the previous version of AddRegressionCovariatesToWoSortedCsv90
        '  which added three abbreviated gender columns to earlier generated cov2 Scopus files instead of the longer ones.

        Dim i As Integer
        Dim sComboCovFile As String
        Dim sNewScopusCovFile As String
        Dim st As System.IO.StreamReader, stOut As System.IO.StreamWriter
        Dim sInLine As String

        For i = 0 To UBound(sCovFiles)
            ' The character 13 from the end marks the file kind. The F and B names keep the same
            ' prefix and the same 12-character tail, so only that one letter changes.
            If sCovFiles(i).Substring(sCovFiles(i).Length - 13, 1) = "M" Then

                'File name handling
                sComboCovFile = sCovFiles(i).Substring(0, sCovFiles(i).Length - 13) & "F" & sCovFiles(i).Substring(sCovFiles(i).Length - 12)
                sNewScopusCovFile = sCovFiles(i).Substring(0, sCovFiles(i).Length - 13) & "B" & sCovFiles(i).Substring(sCovFiles(i).Length - 12)

                'Copy the cov file to the new file, renaming the NLCS column header
                st = New System.IO.StreamReader(sCovFiles(i))
                stOut = New System.IO.StreamWriter(sNewScopusCovFile)
                sInLine = st.ReadLine
                If sInLine IsNot Nothing Then
                    ' Only this exact header text is renamed. Any other header passes through
                    ' unchanged.
                    sInLine = sInLine.Replace("ln(1+c)/MLCS (NLCS: average for MNLCS)", "NLCS")
                    stOut.WriteLine(sInLine)
                    sInLine = st.ReadLine
                End If
                Do Until sInLine Is Nothing
                    stOut.WriteLine(sInLine)
                    sInLine = st.ReadLine
                Loop
                st.Close()
                ' DoEvents keeps the form responsive between files.
                System.Windows.Forms.Application.DoEvents()

                'Copy the cov files with the extra gender columns excepting the original header to the new file
                st = New System.IO.StreamReader(sComboCovFile)
                sInLine = st.ReadLine
                ' The combined file's header is skipped, so the output keeps only the renamed
                ' header from the first file, followed by the data rows of both files.
                If sInLine IsNot Nothing Then sInLine = st.ReadLine
                Do Until sInLine Is Nothing
                    stOut.WriteLine(sInLine)
                    sInLine = st.ReadLine
                Loop

                st.Close()
                stOut.Close()
                System.Windows.Forms.Application.DoEvents()
            End If
        Next i
    End Sub

    Sub AverageMNLCSandReportSampleSizesFromCovFiles(ByRef sCovFiles() As String, ByVal iFirstYear As Integer, ByVal iLastYear As Integer, _
                                                     ByVal iMaxCountries As Integer, _
                                                     ByVal iMaxAuthors As Integer, _
                                                     ByVal iGenderOptions As Integer, _
                                                     ByVal iCategoriseBy As Integer, _
                                                     ByVal iGroupYearsIntoBatchesOf As Integer, _
                                                     ByRef sSaveFilename As String, ByRef frmSearch As Search)
        'Run reports for year batches
        Dim iYear1 As Integer
        ' When the year range is exactly one batch, the report goes to the given file name.
        ' Otherwise each batch gets its own file, named from the base name plus its years. For
        ' example, batches of 5 starting at 2010 write "...2010-2014.text".
        If iLastYear - iFirstYear + 1 = iGroupYearsIntoBatchesOf Then
            AverageMNLCSandReportSampleSizesFromCovFilesOneBatch(sCovFiles, iFirstYear, iLastYear, iMaxCountries, iMaxAuthors, iGenderOptions, iCategoriseBy, sSaveFilename, frmSearch)
        Else
            Dim iYear2 As Integer
            Dim sYearsSaveFilename As String
            For iYear1 = iFirstYear To iLastYear - iYear1 Step iGroupYearsIntoBatchesOf
                iYear2 = iYear1 + iGroupYearsIntoBatchesOf - 1
                sYearsSaveFilename = s_ChopFileNameExtension(sSaveFilename) & iYear1 & "-" & iYear2 & ".text"
                AverageMNLCSandReportSampleSizesFromCovFilesOneBatch(sCovFiles, iYear1, iYear2, iMaxCountries, iMaxAuthors, iGenderOptions, iCategoriseBy, sYearsSaveFilename, frmSearch)
            Next iYear1
        End If
    End Sub

    ''' <summary>
    ''' Writes one header line, then one or more report rows for a single year range. iCategoriseBy
    ''' 0 gives all files together, 1 gives broad fields and 2 gives narrow fields. Any other value
    ''' writes headers only.
    ''' </summary>
    Sub AverageMNLCSandReportSampleSizesFromCovFilesOneBatch(ByRef sCovFiles() As String, ByVal iFirstYear As Integer, ByVal iLastYear As Integer, _
                                                     ByVal iMaxCountries As Integer, _
                                                     ByVal iMaxAuthors As Integer, _
                                                     ByVal iGenderOptions As Integer, _
                                                     ByVal iCategoriseBy As Integer, _
                                                     ByRef sSaveFilename As String, ByRef frmSearch As Search)
        'This is "one-use", designed to report subfield-level data for a selection of disciplines (or lab subject areas) 
        'from USA as input.  It obeys the same broad / narrow field code selection options, gender options and country limits as the regular 
        'MNLCS reports for fields.

        'Sort the input array so that files from the same field will be sequential 
        QuickSortStrings(sCovFiles, 0, UBound(sCovFiles), 0)

        'Create an array of file codes for each input file
        Dim iCovFileCodes() As Integer = New Integer(UBound(sCovFiles)) {}

        Dim i As Integer
        For i = 0 To UBound(sCovFiles)
            ' The 4-digit subject code sits 12 characters from the end of each file name. Val
            ' gives 0 when those characters are not numeric.
            iCovFileCodes(i) = Val(sCovFiles(i).Substring(sCovFiles(i).Length - 12, 4))
        Next

        'Open output file for report
        Dim swOut As System.IO.StreamWriter = New System.IO.StreamWriter(sSaveFilename)

        'Output column headers
        swOut.Write("Fields" & vbTab & "StartYear" & vbTab & "EndYear")
        ' There are iMaxAuthors + 1 count columns. The last one holds papers with more than
        ' iMaxAuthors authors.
        For i = 1 To iMaxAuthors + 1
            swOut.Write(vbTab & i & "Authors")
        Next
        For i = 1 To iMaxAuthors
            swOut.Write(vbTab & i & "MNLCS")
        Next
        swOut.Write(vbTab & iMaxAuthors + 1 & "+MNLCS")
        For i = 1 To iMaxAuthors
            swOut.Write(vbTab & i & "MNLCS L95")
        Next
        swOut.Write(vbTab & iMaxAuthors + 1 & "+MNLCS L95")
        For i = 1 To iMaxAuthors
            swOut.Write(vbTab & i & "MNLCS U95")
        Next
        swOut.Write(vbTab & iMaxAuthors + 1 & "+MNLCS U95")
        swOut.WriteLine(vbTab & "AuthorsGeomean")

        'Output rows
        Select Case iCategoriseBy
            Case 0
                AverageMNLCSandReportSampleSizesFromCovFilesAll(sCovFiles, iCovFileCodes, iFirstYear, iLastYear, _
                                                                iMaxCountries, iGenderOptions, iMaxAuthors, swOut, frmSearch)
            Case 1
                AverageMNLCSandReportSampleSizesFromCovFilesBroadFields(sCovFiles, iCovFileCodes, iFirstYear, iLastYear, _
                                                                        iMaxCountries, iGenderOptions, iMaxAuthors, swOut, frmSearch)
            Case 2
                AverageMNLCSandReportSampleSizesFromCovFilesNarrowFields(sCovFiles, iCovFileCodes, iFirstYear, iLastYear, _
                                                        iMaxCountries, iGenderOptions, iMaxAuthors, swOut, frmSearch)
        End Select

        swOut.Close()
    End Sub

    Sub AverageMNLCSandReportSampleSizesFromCovFilesAll(ByRef sCovFiles() As String, ByRef iCovFilesCode() As Integer, ByVal iFirstYear As Integer, ByVal iLastYear As Integer, _
                                                     ByVal iMaxCountries As Integer, _
                                                     ByVal iGenderOptions As Integer, _
                                                     ByVal iMaxAuthors As Integer, ByRef swOut As System.IO.StreamWriter, ByRef frmSearch As Search)

        'Report for all broad-field / subject areas combined 

        AverageMNLCSandReportSampleSizesFromCovFilesFieldSet(sCovFiles, iCovFilesCode, 0, UBound(sCovFiles), iFirstYear, iLastYear, _
                                                    iMaxCountries, iGenderOptions, iMaxAuthors, swOut, frmSearch)
    End Sub

    Sub AverageMNLCSandReportSampleSizesFromCovFilesBroadFields(ByRef sCovFiles() As String, ByRef iCovFilesCode() As Integer, ByVal iFirstYear As Integer, ByVal iLastYear As Integer, _
                                                     ByVal iMaxCountries As Integer, _
                                                     ByVal iGenderOptions As Integer, _
                                                     ByVal iMaxAuthors As Integer, ByRef swOut As System.IO.StreamWriter, ByRef frmSearch As Search)

        'Report for each broad-field / subject area
        Dim i As Integer
        Dim iFirstFile As Integer = 0
        ' Integer division by 100 gives the broad field, so codes 1203 and 1208 both fall in field
        ' 12. Grouping only works when equal codes sit next to each other after the name sort.
        Dim iFieldCode As Integer = iCovFilesCode(0) \ 100
        For i = 0 To UBound(sCovFiles)
            If iFieldCode <> iCovFilesCode(i) \ 100 Then
                'New field; time for a report
                AverageMNLCSandReportSampleSizesFromCovFilesFieldSet(sCovFiles, iCovFilesCode, iFirstFile, i - 1, iFirstYear, iLastYear, _
                                                    iMaxCountries, iGenderOptions, iMaxAuthors, swOut, frmSearch)
                iFirstFile = i
                iFieldCode = iCovFilesCode(i) \ 100
            End If
        Next

        'Report for last field
        AverageMNLCSandReportSampleSizesFromCovFilesFieldSet(sCovFiles, iCovFilesCode, iFirstFile, UBound(sCovFiles), iFirstYear, iLastYear, _
                                                    iMaxCountries, iGenderOptions, iMaxAuthors, swOut, frmSearch)
    End Sub

    Sub AverageMNLCSandReportSampleSizesFromCovFilesNarrowFields(ByRef sCovFiles() As String, ByRef iCovFilesCode() As Integer, ByVal iFirstYear As Integer, ByVal iLastYear As Integer, _
                                                     ByVal iMaxCountries As Integer, _
                                                     ByVal iGenderOptions As Integer, _
                                                     ByVal iMaxAuthors As Integer, ByRef swOut As System.IO.StreamWriter, ByRef frmSearch As Search)

        'Report for each narrow field / subject area
        Dim i As Integer
        ' Each file is reported on its own, one row per file.
        For i = 0 To UBound(sCovFiles)
            'Report for one field
            AverageMNLCSandReportSampleSizesFromCovFilesFieldSet(sCovFiles, iCovFilesCode, i, i, iFirstYear, iLastYear, _
                                                iMaxCountries, iGenderOptions, iMaxAuthors, swOut, frmSearch)
        Next
    End Sub

    ''' <summary>
    ''' Loads every file in the index range into shared arrays, then writes one report row for that
    ''' set.
    ''' </summary>
    Sub AverageMNLCSandReportSampleSizesFromCovFilesFieldSet(ByRef sCovFiles() As String, ByRef iCovFilesCode() As Integer, _
                                                ByVal iFirstFile As Integer, ByVal iLastFile As Integer, ByVal iFirstYear As Integer, ByVal iLastYear As Integer, _
                                                ByVal iMaxCountries As Integer, _
                                                ByVal iGenderOptions As Integer, _
                                                ByVal iMaxAuthors As Integer,
                                                ByRef swOut As System.IO.StreamWriter, ByRef frmSearch As Search)

        'Loop through covfiles for one (broad or narrow) field and average them as one set, writing the output data to the specified output file

        ' First create data variables
        Dim iMaxRecords As Integer = 1000000
        ' These arrays are created anew for each field set, so papers are only deduplicated within
        ' one set. Their upper bound is iMaxRecords, giving one more slot than the count.
        Dim iId(iMaxRecords) As String
        Dim iIdLeft(iMaxRecords) As Integer
        Dim iIdRight(iMaxRecords) As Integer
        Dim iYear(iMaxRecords) As Integer
        Dim iUniqueAuthors(iMaxRecords) As Integer
        Dim iIdCount As Integer
        Dim fNLCS(iMaxRecords) As Double

        Dim i As Integer
        For i = iFirstFile To iLastFile

            frmSearch.Text = "Reading " & sCovFiles(i)
            System.Windows.Forms.Application.DoEvents()

            'Import covfile data
            ReadCovFileData(sCovFiles(i), iFirstYear, iLastYear, iMaxCountries, iGenderOptions,
                            iId, iIdLeft, iIdRight, iYear, iUniqueAuthors, iIdCount, fNLCS, iMaxRecords)
        Next i

        'Average the results

        '    .. ..  Calculate the average values for each year and calculate average MNLCS for each number of authors

        Dim sCodeRange As String = iCovFilesCode(iFirstFile) & "-" & iCovFilesCode(iLastFile)
        ' The row label is the first and last code in the set, for example "1201-1212". A single
        ' narrow field gives "1203-1203".
        AverageCovFileDataByAuthorNumbers(sCodeRange, iFirstYear, iLastYear, iMaxAuthors,
                                          iId, iIdLeft, iIdRight, iYear, iUniqueAuthors, iIdCount, fNLCS, swOut)

    End Sub 'AverageMNLCSandReportSampleSizesFromCovFilesFieldSet

    ''' <summary>
    ''' Appends the rows that pass the gender, year and country filters to the arrays. iIdCount
    ''' carries over between files.
    ''' </summary>
    Sub ReadCovFileData(ByRef sCovFile As String, ByVal iFirstYear As Integer, ByVal iLastYear As Integer,
                        ByVal iMaxCountries As Integer,
                        ByVal iGenderOptions As Integer,
                        ByRef sId() As String, ByRef iIdLessPtr() As Integer, ByRef iIdMorePtr() As Integer, ByRef iYear() As Integer,
                        ByRef iUniqueAuthors() As Integer, ByRef iIdCount As Integer, ByRef fNLCS() As Double, ByRef iMaxRecords As Integer)

        'Read in the covfile data for average MNLCS calculations

        'Input variables
        Dim iNumberOfCountriesPosition As Integer = 10
        Dim iUniqueAuthorsPosition As Integer = 8
        Dim iPublicationYearPosition As Integer = 3
        Dim iNLCSvalue As Integer = 2
        Dim iIdPosition As Integer = 0
        Dim ifirstAuthorGenderPosition As Integer = 11
        Dim iLastAuthorGenderPosition As Integer = 12

        'Subroutine variables
        Dim sInRecord As String
        Dim sInArray() As String
        Dim sIdMore As String
        Dim iIdPtr As Integer
        Dim iYr As Integer

        ' bIsMatch is set only for gender options 1 to 4. With any other option it stays True from
        ' this line, so no gender screening happens.
        Dim bIsMatch As Boolean = True

        'Read the input file
        Dim st As System.IO.StreamReader = New System.IO.StreamReader(sCovFile)

        'Ignore the headers
        sInRecord = st.ReadLine
        ' The first line is a header and is discarded.
        If sInRecord IsNot Nothing Then sInRecord = st.ReadLine

        Do While sInRecord IsNot Nothing

            'Expand arrays if necessary
            If iIdCount = iMaxRecords Then
                ' Capacity doubles when full. The arrays are passed ByRef, so the caller's arrays
                ' grow too, and so does the capacity kept in iMaxRecords.
                iMaxRecords = iMaxRecords * 2
                ReDim Preserve sId(iMaxRecords), iIdLessPtr(iMaxRecords), iIdMorePtr(iMaxRecords), iYear(iMaxRecords), iUniqueAuthors(iMaxRecords), fNLCS(iMaxRecords)
            End If

            'Split the record data into the sInArray (input array)
            sInArray = sInRecord.Split(vbTab)

            ' Rows with fewer than 13 columns are skipped, since the gender columns could not be
            ' read.
            If UBound(sInArray) >= iLastAuthorGenderPosition Then

                ' Rows whose identifier is 9 characters or shorter are skipped.
                If sInArray(iIdPosition).Length > 9 Then

                    'Screen the input data for the restrictions based on country limits and author genders

                    Select Case iGenderOptions
                        Case 1
                            If sInArray(ifirstAuthorGenderPosition) = "1" Then
                                bIsMatch = True
                            Else : bIsMatch = False
                            End If
                        Case 2
                            If sInArray(ifirstAuthorGenderPosition) = "0" Then
                                bIsMatch = True
                            Else : bIsMatch = False
                            End If
                        Case 3
                            If sInArray(iLastAuthorGenderPosition) = "1" Then
                                bIsMatch = True
                            Else : bIsMatch = False
                            End If
                        Case 4
                            If sInArray(iLastAuthorGenderPosition) = "0" Then
                                bIsMatch = True
                            Else : bIsMatch = False
                            End If
                    End Select

                    If bIsMatch Then
                        iYr = Val(sInArray(iPublicationYearPosition))
                        If iYr >= iFirstYear AndAlso iYr <= iLastYear Then
                            ' A country limit below 1 turns off the country filter.
                            If iMaxCountries < 1 OrElse Val(sInArray(iNumberOfCountriesPosition)) <= iMaxCountries Then

                                ' Papers are keyed on the identifier after its first 10
                                ' characters. If a key is already in the trie, the values stored
                                ' the first time are kept, so duplicates across files in one field
                                ' set count once.
                                sIdMore = sInArray(iIdPosition).Substring(10)
                                iIdPtr = i_GetTriePositionForString(sIdMore, sId, iIdLessPtr, iIdMorePtr, iIdCount, False)
                                ' A returned position equal to the current count is treated as a
                                ' newly added paper. Any other position is an existing paper and
                                ' is left unchanged.
                                If iIdPtr = iIdCount Then
                                    ' New paper
                                    iYear(iIdPtr) = iYr
                                    iUniqueAuthors(iIdPtr) = Val(sInArray(iUniqueAuthorsPosition))
                                    fNLCS(iIdPtr) = Val(sInArray(iNLCSvalue))
                                End If
                            End If
                        End If
                    End If
                End If
            End If

            'Prepare for next loop
            sInRecord = st.ReadLine

        Loop

        st.Close()

    End Sub 'ReadCovFileData

    ''' <summary>
    ''' Groups NLCS values by number of distinct authors, computes the interval values for each
    ''' group and writes one tab-separated row.
    ''' </summary>
    Sub AverageCovFileDataByAuthorNumbers(ByRef sCodeRange As String, ByVal iFirstYear As Integer, ByVal iLastYear As Integer,
                                          ByRef iMaxAuthors As Integer,
                                          ByRef sId() As String, ByRef iIdLessPtr() As Integer, ByRef iIdMorePtr() As Integer, ByRef iYear() As Integer,
                                          ByRef iUniqueAuthors() As Integer, ByRef iIdCount As Integer, ByRef fNLCS() As Double, ByRef swOut As System.IO.StreamWriter)

        'Calculate the average values for each year and calculate average MNLCS for each number of authors

        Dim i As Integer
        Dim iPapersWithAuthors As Integer
        Dim iLogAuthorsTotal As Double
        Dim fGeometricMeanAuthors As Double

        ' Index 0 of each per-author array collects papers with more than iMaxAuthors authors. Its
        ' values are written last in each group, under the "N+" headers.
        Dim iPapersByAuthorNumbers(iMaxAuthors) As Integer
        Dim fGeometricMeanNLCSbyAuthorNumbers(iMaxAuthors) As Double
        Dim fConfidence95LowerNLCSbyAuthorNumbers(iMaxAuthors) As Double
        Dim fConfidence95UpperNLCSbyAuthorNumbers(iMaxAuthors) As Double
        Dim fData(iMaxAuthors, iIdCount) As Double
        Dim fGeometricMean As Double

        'Put NLCS data into an iMaxAuthor+1 x iIdCount array (zero trap)
        For i = 1 To iIdCount
            If iUniqueAuthors(i) > 0 Then 'should not happen; but it does
                If iUniqueAuthors(i) <= iMaxAuthors Then
                    iPapersByAuthorNumbers(iUniqueAuthors(i)) += 1
                    fData(iUniqueAuthors(i), iPapersByAuthorNumbers(iUniqueAuthors(i))) = fNLCS(i)
                Else
                    iPapersByAuthorNumbers(0) += 1
                    fData(0, iPapersByAuthorNumbers(0)) = fNLCS(i)
                End If

                'MNLCS for average number of authors
                iLogAuthorsTotal += Math.Log(iUniqueAuthors(i))
                iPapersWithAuthors += 1
            End If
        Next

        'Calculate the MNLCS values by number of authors
        For i = 0 To iMaxAuthors
            ConfidenceIntervalForRow(fData, i, iPapersByAuthorNumbers(i), fGeometricMeanNLCSbyAuthorNumbers(i), fGeometricMean, fConfidence95LowerNLCSbyAuthorNumbers(i), fConfidence95UpperNLCSbyAuthorNumbers(i))
        Next i

        '    .. .. Save data to the year by year output file
        swOut.Write(sCodeRange & vbTab & iFirstYear & vbTab & iLastYear)

        For i = 1 To iMaxAuthors
            swOut.Write(vbTab & iPapersByAuthorNumbers(i))
        Next i
        swOut.Write(vbTab & iPapersByAuthorNumbers(0))

        For i = 1 To iMaxAuthors
            swOut.Write(vbTab & Format(fGeometricMeanNLCSbyAuthorNumbers(i), "0.0000"))
        Next i
        swOut.Write(vbTab & Format(fGeometricMeanNLCSbyAuthorNumbers(0), "0.0000"))

        For i = 1 To iMaxAuthors
            swOut.Write(vbTab & Format(fConfidence95LowerNLCSbyAuthorNumbers(i), "0.0000"))
        Next i
        swOut.Write(vbTab & Format(fConfidence95LowerNLCSbyAuthorNumbers(0), "0.0000"))

        For i = 1 To iMaxAuthors
            swOut.Write(vbTab & Format(fConfidence95UpperNLCSbyAuthorNumbers(i), "0.0000"))
        Next i
        swOut.Write(vbTab & Format(fConfidence95UpperNLCSbyAuthorNumbers(0), "0.0000"))

        ' This is a geometric mean of author counts, exp(mean ln n). For papers with 1 and 4
        ' authors, exp((0 + ln 4)/2) = 2. It is written as 0 when no paper has authors.
        If iPapersWithAuthors > 0 Then fGeometricMeanAuthors = Math.Exp(iLogAuthorsTotal / iPapersWithAuthors)
        swOut.WriteLine(vbTab & Format(fGeometricMeanAuthors, "0.0000"))

    End Sub 'AverageCovFileDataByAuthorNumbers

    Public Sub ChooseAltmetricDataColumns(ByRef sInputFile As String, ByRef iAltmetricCols() As Integer, ByRef iYearCol As Integer, ByRef iJournalCol As Integer, ByRef iSubTypeCol As Integer, ByRef sDocumentType As String)
        Dim sColString As String
        Dim sOptions As String
        sColString = s_ColumnHeaders(sInputFile, 0, 13, 150)
        ' Input that is not a number gives 0 and falls to Case Else. sOptions is then unset, and
        ' the next prompt has no default.
        Select Case Val(InputBox("Is your file saved from:  (1) Web of Science; (2) Scopus; (3) Mendeley with Scopus; (4) Altmetric data saved by WA; (5) Dimensions, (6) Dimensions with Mendeley, or (7) other?", , "4"))
            Case 1
                ' Not implemented (citation count from WoS is only the final column to the right)
            Case 2
                ' Option Strict Off turns the number into the string "14", which becomes the
                ' default in the column prompt.
                sOptions = 14
                iYearCol = 11
                iJournalCol = 3
                iSubTypeCol = 9
                sDocumentType = "Article"
            Case 3
                sOptions = 40
                iYearCol = 11
                iJournalCol = 3
                iSubTypeCol = 9
                sDocumentType = "Article"
            Case 4
                sOptions = "7|8|9|10|11|12|13|14|15|16|17"
                iYearCol = 3
                iJournalCol = 4
                iSubTypeCol = 5
                sDocumentType = "article"
            Case 5
                sOptions = 14
                iYearCol = 11
                iJournalCol = 3
                iSubTypeCol = 9
                sDocumentType = "article"
            Case 6
                sOptions = 45
                iYearCol = 11
                iJournalCol = 3
                iSubTypeCol = 9
                sDocumentType = "article"
            Case Else
                ' Not implemented (no other external sources implemented)
        End Select
        sOptions = InputBox("Which columns contains the altmetric, citation or other counts? Use | to separate multiple columns" & vbNewLine & sColString, , sOptions)
        ' Spaces and any leading or trailing bars are removed before splitting. For example, " 7|
        ' 8|" gives "7" and "8".
        Dim sCols() As String = sOptions.Replace(" ", "").Trim("|"c).Split("|") 'Get all columns with values to include
        Dim iCol As Integer
        ReDim iAltmetricCols(UBound(sCols))
        For iCol = 0 To UBound(sCols)
            ' Columns are entered from 1 and stored from 0, so "7|8" becomes 6 and 7. An empty
            ' entry gives -1.
            iAltmetricCols(iCol) = Val(sCols(iCol)) - 1
        Next iCol
        ' The journal, year and subtype columns are kept as entered, with no adjustment of 1 as
        ' for the count columns.
        iJournalCol = Val(InputBox("Which column contains the journal names?" & vbNewLine & sColString, , iJournalCol))
        iYearCol = Val(InputBox("Which column contains the publication year or date?" & vbNewLine & sColString, , iYearCol))
        iSubTypeCol = Val(InputBox("Which column contains the publication subtype (e.g., Article, editorial etc.) if used? (enter -1 to ignore)" & vbNewLine & sColString, , iSubTypeCol))
        ' A subtype column of 0 or below skips the document type prompt, and the preset value is
        ' kept.
        If iSubTypeCol > 0 Then sDocumentType = InputBox("Which document subtypes should be included? (enter nothing to ignore; if more than one, separate them by | characters)", , sDocumentType)

    End Sub


    Sub EmailWosExtract(ByRef sFolder As String, ByVal iEmailCol As Integer, ByRef sSaveFile As String)

        'Get email addresses from WoS text files
        Dim sWosFiles() As String = System.IO.Directory.GetFiles(sFolder, "*.txt")

        Dim j As Integer
        ' The file is opened for appending, so each run adds another "Email" header after any
        ' existing content.
        Dim swOut As New System.IO.StreamWriter(sSaveFile, True, System.Text.Encoding.UTF8)
        swOut.WriteLine("Email") 'Header for Excel

        For j = 0 To UBound(sWosFiles)
            EmailWosExtractFromFile(sWosFiles(j), iEmailCol, swOut)
        Next j

        swOut.Close()

    End Sub

    Private Sub EmailWosExtractFromFile(ByRef sWosFile As String, ByVal iEmailCol As Integer, ByRef swOut As System.IO.StreamWriter)

        'Get email addresses from one WoS text file
        Dim stIn As New System.IO.StreamReader(sWosFile)
        Dim sWosRecord() As String, sSplitEmails() As String
        Dim iFirstEmail As Integer
        Dim sInLine As String = stIn.ReadLine
        ' The first line of each file is a header and is skipped.
        If sInLine IsNot Nothing Then sInLine = stIn.ReadLine

        Do While sInLine IsNot Nothing

            'Get the data into an array
            sWosRecord = sInLine.Split(vbTab)

            'Output any email addresses found in the data line
            If UBound(sWosRecord) >= iEmailCol AndAlso sWosRecord(iEmailCol) <> "" Then
                sSplitEmails = sWosRecord(iEmailCol).Split(";")
                ' iFirstEmail is never assigned, so it is 0 and only the first address in each
                ' record's list is written.
                If sSplitEmails(iFirstEmail) <> "" Then swOut.WriteLine(sSplitEmails(iFirstEmail).Trim)
            End If

            sInLine = stIn.ReadLine
        Loop

        stIn.Close()
    End Sub

End Module
