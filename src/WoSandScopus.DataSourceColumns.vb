' Works out which columns of a bibliographic or altmetric data file hold the fields the rest of
' the program needs, chiefly by asking the user through InputBox prompts and writing the answers
' back through ByRef parameters. SelectDataSource maps a chosen data source to author, source,
' year, title, ID, DOI, PubMed and query columns, and converts a Publish or Perish CSV to a
' tab-separated file when that source is picked. ChooseNormalisedImpactColumns does the same for
' citation and altmetric impact columns. GetEndMarkersAndCountries builds the end-marker and
' country word lists. ExtractMatchingReferencesFromScopus filters the semicolon-separated fields
' of each line into a new tab-separated file.
Imports System.IO

Partial Module WoSandScopus

    ''' <summary>
    ''' Asks which of 13 sources the file comes from and sets the column numbers for that source.
    ''' For header-based sources, each column starts from a fixed fallback number held in sChoice,
    ''' which FindHeaderInListOfColumnHeaders receives along with the expected header name. Whatever
    ''' sChoice holds afterwards is converted with Val, and an empty result leaves the caller's
    ''' existing value in place. Any answer outside 1 to 13 returns with the column arguments
    ''' unchanged.
    ''' </summary>
    Public Sub SelectDataSource(ByRef sSourceFile As String, ByRef sColumnHeaders As String, ByRef iAuthorCol As Integer,
                                ByRef iSourceCol As Integer, ByRef iYearCol As Integer, ByRef iTitleCol As Integer,
                                ByRef iScopusCol As Integer, ByRef iPubMedCol As Integer, ByRef iDoiCol As Integer,
                                ByRef iQueryCol As Integer, ByRef bIsPop As Boolean, ByRef sFileNamePattern As String, bMendeleyData As Boolean)

        Dim sBestHeader As String, sSearch As String, sChoice As String

        ' These two are reset before the prompt, so every answer except 6, including a cancelled
        ' prompt, leaves the caller with a non-PoP file and the *.txt pattern.
        bIsPop = False
        sFileNamePattern = "*.txt"
        ' Static, so the default is kept between calls. When neither header test below matches,
        ' the prompt offers whatever default the previous call left, not necessarily "9".
        Static sDfltDatasource As String = "9"

        If sColumnHeaders.IndexOf("DimensionsID") >= 0 Then sDfltDatasource = "4"
        ' Z9 is tested after DimensionsID, so a header list containing both defaults to 1 (WoS).
        If sColumnHeaders.IndexOf("Z9") >= 0 Then sDfltDatasource = "1"

        ' The query column is cleared on every call and is set again only by answer 12.
        iQueryCol = 0
        ' Only the prompt text and the suggested default differ for Mendeley data. The column
        ' assignments below do not read bMendeleyData.
        If bMendeleyData = True Then
            sSearch = "***Very important question***" & vbCrLf & vbCrLf & "CURRENTLY ONLY DOIs work in Mendeley queries, please ignore other options* Where does your data come from?" & vbCrLf &
                    "1:Web of Science" & vbCrLf &
                    "2:Scopus Web or email (DOI+title/author/year)" & vbCrLf &
                    "3:Scopus API (DOI+title/author/year)" & vbCrLf &
                    "4:Dimensions API (DOI+title/author/year)" & vbCrLf &
                    "5:Microsoft Academic (DOI+title/author/year)" & vbCrLf &
                    "6:Publish or Perish csv file" & vbCrLf &
                    "7:PubMed file" & vbCrLf &
                    "8:DOI" & vbCrLf &
                    "9:DOI from Scopus API" & vbCrLf &
                    "10:DOI from Dimensions" & vbCrLf &
                    "11:DOI from WoS" & vbCrLf &
                    "12:Query" & vbCrLf &
                    "13:Author,title,year,source or anything else"
            ' For Mendeley the default is recomputed from scratch, pointing at the DOI-only
            ' options 9, 10 and 11 rather than the full-record options.
            sDfltDatasource = "9"
            If sColumnHeaders.IndexOf("DimensionsID") >= 0 Then sDfltDatasource = "10"
            If sColumnHeaders.IndexOf("Z9") >= 0 Then sDfltDatasource = "11"
        Else
            sSearch = "***Very important question***" & vbCrLf & vbCrLf & "Where does your data come from?" & vbCrLf &
                     "1:Web of Science" & vbCrLf &
                     "2:Scopus Web or email (DOI+title/author/year)" & vbCrLf &
                     "3:Scopus API (DOI+title/author/year)" & vbCrLf &
                     "4:Dimensions API (DOI+title/author/year)" & vbCrLf &
                     "5:Microsoft Academic (DOI+title/author/year)" & vbCrLf &
                     "6:Publish or Perish csv file" & vbCrLf &
                     "7:PubMed file" & vbCrLf &
                     "8:DOI" & vbCrLf &
                     "9:DOI from Scopus API" & vbCrLf &
                     "10:DOI from Dimensions" & vbCrLf &
                     "11:DOI from WoS" & vbCrLf &
                     "12:Query" & vbCrLf &
                     "13:Author,title,year,source or anything else"
        End If

        ' The dialog title is the source file path. Cancel or a blank entry returns "", and
        ' Val("") is 0, which falls through to Exit Sub.
        Dim sDataSource As String = InputBox(sSearch, sSourceFile, sDfltDatasource, -1, -1)

        ' Val reads leading digits, so "6 " gives 6 and "12abc" gives 12, while text starting with
        ' a letter gives 0.
        If Val(sDataSource) = 1 Then 'WoS
            'find best header for title
            FindHeaderInListOfColumnHeaders(sColumnHeaders, "Source title", sBestHeader, sChoice)
            ' Each field follows the same pattern: the fallback column number is preset, the
            ' header is looked up, and the column is taken only if sChoice is non-empty.
            sChoice = "2"
            FindHeaderInListOfColumnHeaders(sColumnHeaders, "AU", sBestHeader, sChoice)
            If sChoice <> "" Then
                iAuthorCol = Val(sChoice)
            End If
            sChoice = "4"
            FindHeaderInListOfColumnHeaders(sColumnHeaders, "SO", sBestHeader, sChoice)
            If sChoice <> "" Then
                iSourceCol = Val(sChoice)
            End If
            sChoice = "43"
            FindHeaderInListOfColumnHeaders(sColumnHeaders, "PY", sBestHeader, sChoice)
            If sChoice <> "" Then
                iYearCol = Val(sChoice)
            End If
            sChoice = "9"
            FindHeaderInListOfColumnHeaders(sColumnHeaders, "TI", sBestHeader, sChoice)
            If sChoice <> "" Then
                iTitleCol = Val(sChoice)
            End If
            sChoice = "54"
            ' The WoS UT identifier is stored in the same ID slot that Scopus IDs use, so later
            ' code treats it as the record ID.
            FindHeaderInListOfColumnHeaders(sColumnHeaders, "UT", sBestHeader, sChoice)
            If sChoice <> "" Then
                iScopusCol = Val(sChoice)
            End If
            sChoice = "29"
            FindHeaderInListOfColumnHeaders(sColumnHeaders, "DI", sBestHeader, sChoice)
            If sChoice <> "" Then
                iDoiCol = Val(sChoice)
            End If
            ' Sources with no PubMed column set it to 0 so that a value from an earlier call does
            ' not survive.
            iPubMedCol = 0
        ElseIf Val(sDataSource) = 2 Then 'SCOPUS
            sChoice = "15"
            FindHeaderInListOfColumnHeaders(sColumnHeaders, "Authors", sBestHeader, sChoice)
            If sChoice <> "" Then
                iAuthorCol = Val(sChoice)
            End If
            sChoice = "4"
            FindHeaderInListOfColumnHeaders(sColumnHeaders, "Source title", sBestHeader, sChoice)
            If sChoice <> "" Then
                iSourceCol = Val(sChoice)
            End If
            sChoice = "3"
            FindHeaderInListOfColumnHeaders(sColumnHeaders, "Year", sBestHeader, sChoice)
            If sChoice <> "" Then
                iYearCol = Val(sChoice)
            End If
            sChoice = "2"
            FindHeaderInListOfColumnHeaders(sColumnHeaders, "Title", sBestHeader, sChoice)
            If sChoice <> "" Then
                iTitleCol = Val(sChoice)
            End If
            sChoice = "12"
            FindHeaderInListOfColumnHeaders(sColumnHeaders, "DOI", sBestHeader, sChoice)
            If sChoice <> "" Then
                iDoiCol = Val(sChoice)
            End If
            ' Scopus web exports get no ID column here, unlike the Scopus API branch.
            iScopusCol = 0
            iPubMedCol = 0
        ElseIf Val(sDataSource) = 3 Then 'Scopus API
            sChoice = "15"
            FindHeaderInListOfColumnHeaders(sColumnHeaders, "AuthorNames", sBestHeader, sChoice)
            If sChoice <> "" Then
                iAuthorCol = Val(sChoice)
            End If
            sChoice = "3"
            FindHeaderInListOfColumnHeaders(sColumnHeaders, "Publication", sBestHeader, sChoice)
            If sChoice <> "" Then
                iSourceCol = Val(sChoice)
            End If
            sChoice = "11"
            ' For the Scopus API the year comes from the column headed Date, with fallback column
            ' 11.
            FindHeaderInListOfColumnHeaders(sColumnHeaders, "Date", sBestHeader, sChoice)
            If sChoice <> "" Then
                iYearCol = Val(sChoice)
            End If
            sChoice = "2"
            FindHeaderInListOfColumnHeaders(sColumnHeaders, "Title", sBestHeader, sChoice)
            If sChoice <> "" Then
                iTitleCol = Val(sChoice)
            End If
            sChoice = "1"
            FindHeaderInListOfColumnHeaders(sColumnHeaders, "ScopusId", sBestHeader, sChoice)
            If sChoice <> "" Then
                iScopusCol = Val(sChoice)
            End If
            sChoice = "10"
            FindHeaderInListOfColumnHeaders(sColumnHeaders, "Doi", sBestHeader, sChoice)
            If sChoice <> "" Then
                iDoiCol = Val(sChoice)
            End If
            iPubMedCol = 0
        ElseIf Val(sDataSource) = 4 Then 'Dimensions API
            sChoice = "15"
            FindHeaderInListOfColumnHeaders(sColumnHeaders, "AuthorNames", sBestHeader, sChoice)
            If sChoice <> "" Then
                iAuthorCol = Val(sChoice)
            End If
            sChoice = "3"
            FindHeaderInListOfColumnHeaders(sColumnHeaders, "Journal", sBestHeader, sChoice)
            If sChoice <> "" Then
                iSourceCol = Val(sChoice)
            End If
            sChoice = "11"
            FindHeaderInListOfColumnHeaders(sColumnHeaders, "PubYear", sBestHeader, sChoice)
            If sChoice <> "" Then
                iYearCol = Val(sChoice)
            End If
            sChoice = "2"
            FindHeaderInListOfColumnHeaders(sColumnHeaders, "Title", sBestHeader, sChoice)
            If sChoice <> "" Then
                iTitleCol = Val(sChoice)
            End If
            sChoice = "1"
            ' The Dimensions identifier also goes into the ID slot held in iScopusCol.
            FindHeaderInListOfColumnHeaders(sColumnHeaders, "DimensionsID", sBestHeader, sChoice)
            If sChoice <> "" Then
                iScopusCol = Val(sChoice)
            End If
            sChoice = "10"
            FindHeaderInListOfColumnHeaders(sColumnHeaders, "Doi", sBestHeader, sChoice)
            If sChoice <> "" Then
                iDoiCol = Val(sChoice)
            End If
            iPubMedCol = 0
        ElseIf Val(sDataSource) = 5 Then 'Microsoft Academic
            sChoice = "16"
            ' The header names in this branch are matched exactly as written here. This branch
            ' does not assign iScopusCol, so the caller's previous value remains.
            FindHeaderInListOfColumnHeaders(sColumnHeaders, "FullAuthorNa", sBestHeader, sChoice)
            If sChoice <> "" Then
                iAuthorCol = Val(sChoice)
            End If
            sChoice = "14"
            FindHeaderInListOfColumnHeaders(sColumnHeaders, "JournalFullN", sBestHeader, sChoice)
            If sChoice <> "" Then
                iSourceCol = Val(sChoice)
            End If
            sChoice = "8"
            FindHeaderInListOfColumnHeaders(sColumnHeaders, "Year", sBestHeader, sChoice)
            If sChoice <> "" Then
                iYearCol = Val(sChoice)
            End If
            sChoice = "15"
            FindHeaderInListOfColumnHeaders(sColumnHeaders, "FullTitle", sBestHeader, sChoice)
            If sChoice <> "" Then
                iTitleCol = Val(sChoice)
            End If
            sChoice = "13"
            FindHeaderInListOfColumnHeaders(sColumnHeaders, "Doi", sBestHeader, sChoice)
            If sChoice <> "" Then
                iDoiCol = Val(sChoice)
            End If
            iPubMedCol = 0
        ElseIf Val(sDataSource) = 6 Then 'CSV from Publish or Perish
            ' Choosing PoP changes the caller's file state as well as the columns: bIsPop becomes
            ' True and the file pattern becomes *.csv.
            bIsPop = True
            sFileNamePattern = "*.csv"
            ' The tab-separated copy sits beside the original. If the chopped name is refs, the
            ' copy is refsTsv.txt.
            Dim sAlteredFile As String = s_ChopFileNameExtension(sSourceFile) & "Tsv.txt"
            modBasicFileOperations.ConvertCSVtoTabSeparated(sSourceFile, False, sAlteredFile)
            ' sSourceFile is ByRef, so the caller continues with the converted file rather than
            ' the CSV.
            sSourceFile = sAlteredFile
            ' Headers must be re-read from the converted file, because the header list passed in
            ' came from the CSV and the lookups below match against sColumnHeaders.
            sColumnHeaders = s_ColumnHeaders(sSourceFile, 0, 13, 150)
            sChoice = "2"
            FindHeaderInListOfColumnHeaders(sColumnHeaders, "Authors", sBestHeader, sChoice)
            If sChoice <> "" Then
                iAuthorCol = Val(sChoice)
            End If
            sChoice = "5"
            FindHeaderInListOfColumnHeaders(sColumnHeaders, "Source", sBestHeader, sChoice)
            If sChoice <> "" Then
                iSourceCol = Val(sChoice)
            End If
            sChoice = "4"
            FindHeaderInListOfColumnHeaders(sColumnHeaders, "Year", sBestHeader, sChoice)
            If sChoice <> "" Then
                iYearCol = Val(sChoice)
            End If
            sChoice = "3"
            FindHeaderInListOfColumnHeaders(sColumnHeaders, "Title", sBestHeader, sChoice)
            If sChoice <> "" Then
                iTitleCol = Val(sChoice)
            End If

            sChoice = "12"
            FindHeaderInListOfColumnHeaders(sColumnHeaders, "DOI", sBestHeader, sChoice)
            If sChoice <> "" Then
                iDoiCol = Val(sChoice)
            End If
            iPubMedCol = 0
        ElseIf Val(sDataSource) = 7 Then 'PubMed
            ' Single-identifier sources set every column to 0 except the one that carries data.
            ' Here that is PubMed in column 1.
            iAuthorCol = 0
            iSourceCol = 0
            iYearCol = 0
            iTitleCol = 0
            iScopusCol = 0
            iDoiCol = 0
            iPubMedCol = 1
        ElseIf Val(sDataSource) = 8 Then 'DOI
            iAuthorCol = 0
            iSourceCol = 0
            iYearCol = 0
            iTitleCol = 0
            iScopusCol = 0
            ' A plain DOI list is read from column 1.
            iDoiCol = 1
            iPubMedCol = 0
        ElseIf Val(sDataSource) = 9 Then 'DOI from Scopus API
            iAuthorCol = 0
            iSourceCol = 0
            iYearCol = 0
            iTitleCol = 0
            iScopusCol = 0
            ' Options 9 and 10 both take the DOI from column 10.
            iDoiCol = 10
            iPubMedCol = 0
        ElseIf Val(sDataSource) = 10 Then 'DOI from Dimensions
            iAuthorCol = 0
            iSourceCol = 0
            iYearCol = 0
            iTitleCol = 0
            iScopusCol = 0
            iDoiCol = 10
            iPubMedCol = 0
        ElseIf Val(sDataSource) = 11 Then 'DOI from WoS
            iAuthorCol = 0
            iSourceCol = 0
            iYearCol = 0
            iTitleCol = 0
            iScopusCol = 0
            ' A WoS export fed in as a DOI list takes the DOI from column 55, not from the column
            ' 29 fallback used by option 1.
            iDoiCol = 55
            iPubMedCol = 0
        ElseIf Val(sDataSource) = 12 Then 'Query
            iAuthorCol = 0
            iSourceCol = 0
            iYearCol = 0
            iTitleCol = 0
            iScopusCol = 0
            iDoiCol = 0
            iPubMedCol = 0
            ' Only option 12 switches on the query column, and every other column is zeroed.
            iQueryCol = 1
        ElseIf Val(sDataSource) = 13 Then 'Author,title,year,source
            sChoice = "1"
            FindHeaderInListOfColumnHeaders(sColumnHeaders, "Author", sBestHeader, sChoice)
            If sChoice <> "" Then
                iAuthorCol = Val(sChoice)
            End If
            sChoice = "4"
            FindHeaderInListOfColumnHeaders(sColumnHeaders, "Journal", sBestHeader, sChoice)
            If sChoice <> "" Then
                iSourceCol = Val(sChoice)
            End If
            sChoice = "3"
            FindHeaderInListOfColumnHeaders(sColumnHeaders, "Year", sBestHeader, sChoice)
            If sChoice <> "" Then
                iYearCol = Val(sChoice)
            End If
            sChoice = "2"
            FindHeaderInListOfColumnHeaders(sColumnHeaders, "Title", sBestHeader, sChoice)
            If sChoice <> "" Then
                iTitleCol = Val(sChoice)
            End If
            ' A fallback of "0" means the ID and DOI columns become 0 unless
            ' FindHeaderInListOfColumnHeaders supplies a column.
            sChoice = "0"
            FindHeaderInListOfColumnHeaders(sColumnHeaders, "ScopusId", sBestHeader, sChoice)
            If sChoice <> "" Then
                iScopusCol = Val(sChoice)
            End If
            sChoice = "0"
            FindHeaderInListOfColumnHeaders(sColumnHeaders, "Doi", sBestHeader, sChoice)
            If sChoice <> "" Then
                iDoiCol = Val(sChoice)
            End If
            iPubMedCol = 0
        Else
            ' Leaves all column arguments as they were, although bIsPop, sFileNamePattern and
            ' iQueryCol were already reset above.
            Exit Sub

        End If

    End Sub

    ''' <summary>
    ''' Picks the ID, citation, altmetric, year, author-country and subtype columns, plus the
    ''' document-type filter and the year to process. Answers 2 and 3 preset Scopus-style column
    ''' numbers. Every answer except 3 then prompts for each column, offering the current value as
    ''' the default. iAuthorCol is not prompted for, so it changes only under answers 2 and 3.
    ''' </summary>
    Sub ChooseNormalisedImpactColumns(ByRef sInputFile As String, ByRef iIDCol As Integer, ByRef iCitationCol As Integer, ByRef iAltmetricCol As Integer,
                                      ByRef iYearCol As Integer, ByRef sYear As String, ByRef iAuthorCol As Integer, ByRef iAuthorCountryCol As Integer, ByRef iSubTypeCol As Integer, ByRef sDocumentType As String)
        Dim sAllHeaders As String
        Dim sChoice As String
        Dim bNotMendeley As Boolean

        ' The header list is fetched once and appended to every column prompt so that the user can
        ' see the column numbers.
        sAllHeaders = s_ColumnHeaders(sInputFile, 0, 13, 150)

        bNotMendeley = False
        ' The suggested answer is 3, which sets everything without further prompts.
        sChoice = InputBox("Is your file saved from the Web of Science (1), Scopus (2), Mendeley with Scopus (3) - and accept defaults (including doctype=article), or other (4)?", , "3", -1, -1)
        ' Answer 1 presets nothing, so the prompts below offer the values the caller passed in.
        If Val(sChoice) = 1 Then

        ElseIf Val(sChoice) = 2 Then 'Scopus header labels

            iIDCol = 1
            iCitationCol = 14 ' Makes sense only the last 1/2 years
            iAltmetricCol = -1
            iYearCol = 11
            iAuthorCol = 15
            iAuthorCountryCol = 21
            iSubTypeCol = 9
            sDocumentType = "Article"
        ElseIf Val(sChoice) = 3 Then 'Mendeley header labels
            iIDCol = 1
            iCitationCol = 14 ' Makes sense only for the last 1/2 years
            iAltmetricCol = 40
            iYearCol = 11
            iAuthorCol = 15
            iAuthorCountryCol = 21
            iSubTypeCol = 9
            sDocumentType = "Article"
            ' This flag is set only here, so only answer 3 skips the column prompts below.
            bNotMendeley = True
        Else 'other
        End If
        If bNotMendeley = False Then
            ' Val turns a blank or non-numeric reply into 0.
            iIDCol = Val(InputBox("Which column contains the IDs of the articles?" & vbCrLf & sAllHeaders, , iIDCol, -1, -1))
            iCitationCol = Val(InputBox("Which column contains the citation counts?" & vbCrLf & sAllHeaders, , iCitationCol, -1, -1))
            iAltmetricCol = Val(InputBox("Which column contains the altmetric counts?" & vbCrLf & sAllHeaders, , iAltmetricCol, -1, -1))
            iAuthorCountryCol = Val(InputBox("Which column contains the author affiliation countries?" & vbCrLf & sAllHeaders, , iAuthorCountryCol, -1, -1))
            iYearCol = Val(InputBox("Which column contains the publication year or date?" & vbCrLf & sAllHeaders, , iYearCol, -1, -1))
            iSubTypeCol = Val(InputBox("Which column contains the publication subtype (e.g., Article, editorial etc.) if used? (enter -1 to ignore)" & vbCrLf & sAllHeaders, , iSubTypeCol, -1, -1))
            ' The document-type prompt appears only when a positive subtype column was given.
            ' Entering -1 or 0 keeps sDocumentType as it was.
            If iSubTypeCol > 0 Then
                sDocumentType = InputBox("Which document subtypes should be included? (enter nothing to ignore; if more than one, separate them by | characters)", , sDocumentType, -1, -1)
            End If
        End If

        ' Val returns a number that is stored in a string, so a blank reply gives sYear "0", not
        ' "". The year 2015 gives "2015".
        sYear = Val(InputBox("Which year should be processed? Leave blank to process all records." & vbCrLf & sAllHeaders, sInputFile, "", -1, -1))
    End Sub
    ''' <summary>
    ''' Fills two word arrays whose entries 1 to Count are all meaningful. Index 0 is copied to the
    ''' top slot so callers can loop from 1. The country list also gets upper-case copies, so its
    ''' count is twice the number of names entered.
    ''' </summary>
    Public Sub GetEndMarkersAndCountries(ByRef sEndMarker() As String, ByRef iEndMarkerCount As Integer,
                                         ByRef sCountry() As String, ByRef iCountryCount As Integer)

        Dim sEcCountries As String, sAssociatedCountries As String, sOtherCountries As String
        Dim iIndex As Integer
        Dim iUpperCountryCount As Integer
        Dim sChoice As String

        sEcCountries = "Austria,Belgium,Bulgaria,Cyprus,Czech Republic,Denmark,Estonia,Finland,France,Germany,Greece,Hungary,Ireland,Italy,Latvia,Lithuania,Luxembourg,Malta,Netherlands,Holland,Poland,Portugal,Romania,Slovakia,Slovenia,Spain,Sweden,United Kingdom,UK,England,Ireland,Wales,Scotland,Britain"
        sAssociatedCountries = "Albania,Bosnia,Herzegovina,Croatia,Faroe Islands,Iceland,Israel,Liechtenstein,Macedonia,Montenegro,Norway,Moldova,Serbia,Switzerland,Turkey"
        sOtherCountries = "Australia,Brazil,China,India,Japan,Mexico,New Zealand,Russia,Saudi Arabia,South Africa,South Korea,Taiwan,United States,USA"

        ' Default end markers list each word in three cases, because matching elsewhere may be
        ' case-sensitive.
        sChoice = "Journal,Publications,JOURNAL,PUBLICATIONS,journal,publications"

        sChoice = InputBox("Enter strings, below which should not be processed or blank to ignore", , sChoice, -1, -1)
        sEndMarker = Split(sChoice, ",")
        If sChoice = "" Then
            iEndMarkerCount = 0
        Else
            ' The array grows by one and element 0 is copied into the new top slot, so indices 1
            ' to Count hold every marker. For example, "A,B,C" becomes (A,B,C,A) with Count 3, and
            ' 1 to 3 read B, C, A.
            ReDim Preserve sEndMarker(0 To UBound(sEndMarker) + 1)
            iEndMarkerCount = UBound(sEndMarker)
            sEndMarker(iEndMarkerCount) = sEndMarker(0)
        End If

        ' The box is prefilled with the full EC name list rather than a code, so accepting the
        ' default uses that list directly.
        sChoice = InputBox("Enter 1 for EC, 2 for associated, 3 for US, Japan, BRIC etc or list names that must be present for email to be extracted: blank to ignore", "Can enter multiple numbers, e.g., 12 for both", sEcCountries, -1, -1)

        ' Digit codes combine lists. For example, "13" gives EC plus the other countries. Any
        ' unmatched reply, such as "21" or a typed list of names, is split as it stands.
        Select Case sChoice
            Case "1"
                sChoice = sEcCountries
            Case "2"
                sChoice = sAssociatedCountries
            Case "3"
                sChoice = sOtherCountries
            Case "12"
                sChoice = sEcCountries & "," & sAssociatedCountries
            Case "13"
                sChoice = sEcCountries & "," & sOtherCountries
            Case "23"
                sChoice = sAssociatedCountries & "," & sOtherCountries
            Case "123"
                sChoice = sEcCountries & "," & sAssociatedCountries & "," & sOtherCountries
        End Select
        sCountry = Split(sChoice, ",")
        If sChoice = "" Then
            iCountryCount = 0
        Else
            iUpperCountryCount = UBound(sCountry) + 1
            ' With N names the array becomes 0 to 2N+2. Slots 1 to N hold the names, N+1 to 2N
            ' hold upper-case copies, and the last two slots stay empty. For example,
            ' "Spain,Malta" gives 1 to 4 as Malta, Spain, MALTA, SPAIN.
            ReDim Preserve sCountry(0 To (iUpperCountryCount + 1) * 2)
            sCountry(iUpperCountryCount) = sCountry(0)
            iCountryCount = iUpperCountryCount * 2
            ' The copy of element 0 into slot N must happen before this loop, because the loop's
            ' last pass reads slot N to make its upper-case copy.
            For iIndex = 1 To iUpperCountryCount
                sCountry(iUpperCountryCount + iIndex) = sCountry(iIndex).ToUpper
            Next
        End If
    End Sub
    ''' <summary>
    ''' Copies matching semicolon-separated fields from each source line into a tab-separated output
    ''' line. iReferencesCol is not read, so every field on the line is searched. With bToLower only
    ''' the field is lower-cased, so the match text must already be lower case for case-insensitive
    ''' matching.
    ''' </summary>
    Sub ExtractMatchingReferencesFromScopus(ByRef sSourceFile As String, iReferencesCol As Integer, ByRef sMatchTextLc As String, ByRef bToLower As Boolean, ByRef sTargetFile As String)
        Dim sSourceLine As String
        Dim sSourceFields() As String
        Dim sReferencesLc As String
        Dim iIndex As Integer
        Dim oFileReader As StreamReader = Nothing
        Dim oFileWriter As StreamWriter = Nothing
        Try
        oFileReader = New StreamReader(sSourceFile)
        oFileWriter = New StreamWriter(sTargetFile)

        ' Reading stops when ReadLine returns Nothing at end of file. A blank line is not the end
        ' of the file.
        sSourceLine = oFileReader.ReadLine
        While Not sSourceLine Is Nothing
            If sSourceLine <> "" Then
                ' Every semicolon-delimited piece of the line is tested, not one column. For
                ' example, "x;Smith J;y" splits into three fields.
                sSourceFields = sSourceLine.Split(";"c)
                For iIndex = 0 To UBound(sSourceFields)
                    If bToLower Then
                        sReferencesLc = sSourceFields(iIndex).ToLower
                    Else
                        sReferencesLc = sSourceFields(iIndex)
                    End If
                    ' An empty match text matches every field, because IndexOf("") returns 0.
                    If sReferencesLc.IndexOf(sMatchTextLc) >= 0 Then
                        ' The original field is written, not the lower-cased copy, so the output
                        ' keeps the source's case. Double quotes become apostrophes and each kept
                        ' field ends with a tab.
                        oFileWriter.Write(sSourceFields(iIndex).Replace(Chr(34), "'").Trim & vbTab)
                    End If
                Next
            End If
            ' A line break is written for every input line, blank or not, so output line n always
            ' corresponds to input line n.
            oFileWriter.WriteLine()
            sSourceLine = oFileReader.ReadLine
        End While
        Finally
            ' Both streams are closed in Finally, so they are released even when opening or
            ' reading a file throws.
            If oFileReader IsNot Nothing Then oFileReader.Close()
            If oFileWriter IsNot Nothing Then oFileWriter.Close()
        End Try

    End Sub

End Module
