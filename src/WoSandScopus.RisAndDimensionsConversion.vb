' Converts exported bibliographic data into tab-delimited tables: it splits lines that run a
' journal name into a subject category, flattens RIS tagged records into one row each, and drives
' Dimensions JSON conversion for a single file, a bulk file or a whole folder tree. Each public
' routine opens its own output writer, writes a header row, then either streams the input line by
' line or hands the open writer to a per-file converter, closing the writer when done. The folder
' routines pass one writer through the recursion, so every file in the tree ends up in a single
' table. The two private helpers at the end find where publication objects start and end inside a
' long JSON line.
Partial Module WoSandScopus

#Region "Routines for Scopus"

    ''' <summary>
    ''' Copies each line and appends a Journal and a Category column, cut where the line's case
    ''' pattern suggests a category name was glued onto the journal name. Lines where no cut is
    ''' found are written unchanged, with no extra columns.
    ''' </summary>
    Public Sub SplitJournalAndCategory(ByRef sSourceFile As String, ByRef sTargetFile As String)

        Dim srSourceFile As New System.IO.StreamReader(sSourceFile)
        Dim swTargetFile As New System.IO.StreamWriter(sTargetFile)
        Dim sLine As String
        Dim iCharacter As Integer
        Dim bCapitalCharacterDetected, bCharacterClassificationCompleted As Boolean


        'Write out header line
        sLine = srSourceFile.ReadLine
        ' The first input line is taken as the header and must exist, since the rest of the file
        ' is read as data rows.
        swTargetFile.WriteLine(sLine & vbTab & "Journal" & vbTab & "Category")

        sLine = srSourceFile.ReadLine
        Do While Not sLine Is Nothing
            bCapitalCharacterDetected = False
            bCharacterClassificationCompleted = False
            ' Scans right to left from the second-last character down to index 1, so the first and
            ' last characters can never start a cut; an empty line gives no iterations and is
            ' written unchanged.
            For iCharacter = Len(sLine) - 2 To 1 Step -1
                Select Case sLine.Substring(iCharacter, 1)
                    ' The flag is only true when the character just to the right is a capital, so
                    ' this splits at the rightmost lower-case letter, digit, closing bracket or
                    ' full stop that is directly followed by a capital. Example: "Journal of
                    ' ChemistryOrganic Chemistry" splits after the "y", giving "Journal of
                    ' Chemistry" and "Organic Chemistry"; the space before "Chemistry" resets the
                    ' flag.
                    Case "a" To "z", ")", "]", ".", "0" To "9"
                        If bCapitalCharacterDetected = True Then
                            swTargetFile.WriteLine(sLine & vbTab & sLine.Substring(0, iCharacter + 1) & vbTab & sLine.Substring(iCharacter + 1))
                            bCharacterClassificationCompleted = True
                            Exit For
                        End If
                    Case "A" To "Z"
                        bCapitalCharacterDetected = True
                    Case Else
                        bCapitalCharacterDetected = False
                End Select
            Next iCharacter
            ' Second pass for all-capital journal names: it cuts between the rightmost pair of
            ' adjacent capitals. Example: "ACS NANOMaterials Science" has no lower-case letter
            ' followed by a capital, so it splits after "O" into "ACS NANO" and "Materials
            ' Science".
            If bCharacterClassificationCompleted = False Then
                bCapitalCharacterDetected = False
                For iCharacter = Len(sLine) - 2 To 1 Step -1
                    Select Case sLine.Substring(iCharacter, 1)
                        Case "a" To "z", ")"
                            bCapitalCharacterDetected = False
                        Case "A" To "Z"
                            If bCapitalCharacterDetected = True Then
                                swTargetFile.WriteLine(sLine & vbTab & sLine.Substring(0, iCharacter + 1) & vbTab & sLine.Substring(iCharacter + 1))
                                bCharacterClassificationCompleted = True
                                Exit For
                            Else
                                bCapitalCharacterDetected = True
                            End If
                        Case Else
                            bCapitalCharacterDetected = False
                    End Select
                Next iCharacter
            End If
            ' Neither pass found a cut, so only the original text is written, leaving this row two
            ' columns shorter than the header.
            If bCharacterClassificationCompleted = False Then
                swTargetFile.WriteLine(sLine)
            End If

            sLine = srSourceFile.ReadLine
        Loop

        srSourceFile.Close()
        swTargetFile.Close()

    End Sub

#End Region

#Region "Routines for WoS"

    ''' <summary>
    ''' Reads RIS records as tag lines and writes one tab-delimited row per record when its ER line
    ''' arrives. Fields gathered after the last ER are never written.
    ''' </summary>
    Public Sub ConvertRisToTabDelimited(ByRef sRISFile As String, ByRef sTabDelimitedFile As String)

        Dim srRisFile As New System.IO.StreamReader(sRISFile)
        Dim swTabDelimitedFile As New System.IO.StreamWriter(sTabDelimitedFile)
        Dim sLine, sTag, sValue As String
        Dim sID As String = ""
        Dim sTitle As String = ""
        Dim sJournal As String = ""
        Dim sISSN As String = ""
        Dim sVol As String = ""
        Dim sIssue As String = ""
        Dim sPages As String = ""
        Dim sType As String = ""
        Dim sSubtype As String = ""
        Dim sDoi As String = ""
        Dim sPubYear As String = ""
        Dim sAbstract As String = ""
        Dim sKeywords As String = ""
        Dim sCitedBy As String = ""
        Dim sAuthorNames As String = ""
        Dim sSavedLine As String = ""

        'Write out header line
        swTabDelimitedFile.WriteLine("ID" & vbTab & "Title" & vbTab & "Journal" & vbTab & "ISSN" & vbTab & "Vol" & vbTab & "Issue" & vbTab & "Pages" & vbTab & "Type" & vbTab & "Subtype" & vbTab & "Doi" & vbTab & "PubYear" & vbTab & "Abstract" & vbTab & "Keywords" & vbTab & "CitedBy" & vbTab & "AuthorNames")

        sLine = srRisFile.ReadLine()

        Do While Not sLine Is Nothing
            ' Lines of three characters or fewer are skipped. Longer lines are read as a
            ' two-letter tag plus a value from position 5 on, matching the RIS "TY  - value"
            ' layout; a line of length 4 or 5 still counts, with an empty value.
            If sLine.Length > 3 Then
                sTag = sLine.Substring(0, 2).ToUpper()
                If sLine.Length > 5 Then
                    sValue = sLine.Substring(5).Trim()
                Else
                    sValue = ""
                End If
                Select Case sTag
                    Case "TY"
                        sType = sValue
                    Case "AU"
                        If sAuthorNames = "" Then
                            sAuthorNames = sValue
                        Else
                            sAuthorNames = sAuthorNames & "|" & sValue
                        End If
                    Case "T1"
                        sTitle = sValue
                    Case "T2"
                        ' A T2 line is always joined with "|", so a record with a T2 but no T1
                        ' gets a title that starts with "|".
                        sTitle = sTitle & "|" & sValue
                    Case "JO"
                        sJournal = sValue
                    Case "JF"
                        If sJournal = "" Then
                            sJournal = sValue
                        Else
                            ' A full journal title is added only when it differs from the
                            ' abbreviation already stored, so identical JO and JF values are not
                            ' doubled.
                            If sJournal <> sValue Then
                                sJournal = sJournal & "|" & sValue
                            End If
                        End If
                    Case "Y1"
                        ' Keeps just the leading four characters, so a date such as "2019/05/01/"
                        ' becomes "2019".
                        If sValue.Length > 4 Then
                            sPubYear = sValue.Substring(0, 4)
                        Else
                            sPubYear = sValue
                        End If
                    Case "VL"
                        sVol = sValue
                    Case "IS"
                        sIssue = sValue
                    Case "M3"
                        sSubtype = sValue
                    Case "SP"
                        sPages = sValue
                    Case "EP"
                        ' Builds a page range from the start page, e.g. SP 12 then EP 19 gives
                        ' "12-19"; an EP without an SP gives "-19".
                        sPages = sPages & "-" & sValue
                    Case "SN"
                        sISSN = sValue
                    Case "AB"
                        If sAbstract = "" Then
                            sAbstract = sValue
                        Else
                            If sValue.ToLower().IndexOf("copyright") < 0 Then
                                sAbstract = sAbstract & " " & sValue
                            End If
                        End If
                    Case "KW"
                        If sKeywords = "" Then
                            sKeywords = sValue
                        Else
                            sKeywords = sKeywords & "|" & sValue
                        End If
                    Case "L3"
                        sDoi = sValue
                    Case "UR"
                        ' When the URL carries an "&AN=" parameter, the text between it and the
                        ' next "&" is used as the ID; otherwise the whole URL is kept.
                        If sValue.IndexOf("&AN=") > 0 Then
                            sID = s_TextInMiddle(sValue, "&AN=", "&")   'WoS ID
                        Else
                            sID = sValue
                        End If
                    Case "ER"
                        ' Column order must match the header written above; all fields are then
                        ' cleared so values do not carry over into the next record.
                        swTabDelimitedFile.WriteLine(sID & vbTab & sTitle & vbTab & sJournal & vbTab & sISSN & vbTab & sVol & vbTab & sIssue & vbTab & sPages & vbTab & sType & vbTab & sSubtype & vbTab & sDoi & vbTab & sPubYear & vbTab & sAbstract & vbTab & sKeywords & vbTab & sCitedBy & vbTab & sAuthorNames)
                        sID = ""
                        sTitle = ""
                        sJournal = ""
                        sISSN = ""
                        sVol = ""
                        sIssue = ""
                        sPages = ""
                        sType = ""
                        sSubtype = ""
                        sDoi = ""
                        sPubYear = ""
                        sAbstract = ""
                        sKeywords = ""
                        sCitedBy = ""
                        sAuthorNames = ""
                        sSavedLine = ""
                    Case Else
                End Select
            End If

            sLine = srRisFile.ReadLine()
        Loop

        srRisFile.Close()
        swTabDelimitedFile.Close()

    End Sub

#End Region

#Region "Routines for Dimensions"

    ''' <summary>
    ''' Writes the Dimensions header, then leaves the JSON parsing to
    ''' i_DimensionsConvertJsonToTabDelimited, passing a publication counter that starts at zero.
    ''' The Finally block closes the writer even when parsing throws.
    ''' </summary>
    Public Sub DimensionsConvertJsonToTabDelimited(ByRef sDimJsonFile As String, ByRef sQuery As String, ByRef sTabDelimitedFile As String, bOneResultPerQuery As Boolean, ByRef frmSearch As Search)

        Dim swSaveFile As System.IO.StreamWriter
        swSaveFile = New System.IO.StreamWriter(sTabDelimitedFile)
        Try
            DimensionsWriteHeader(swSaveFile)

            Dim iResults, iPublicationsLoadedSoFar As Integer
            iResults = i_DimensionsConvertJsonToTabDelimited(sDimJsonFile, sQuery, swSaveFile, bOneResultPerQuery, iPublicationsLoadedSoFar, frmSearch)
        Finally
            swSaveFile.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Bulk variant: it uses the bulk header, and the per-file work goes to the overload of the
    ''' same name that takes an open StreamWriter instead of a file name.
    ''' </summary>
    Public Sub DimensionsConvertJsonToTabDelimitedBulk(ByRef sDimJsonFile As String, ByRef sTabDelimitedFile As String, ByRef frmSearch As Search)

        Dim swSaveFile As System.IO.StreamWriter
        swSaveFile = New System.IO.StreamWriter(sTabDelimitedFile)
        Try
            DimensionsWriteHeaderBulk(swSaveFile)

            Dim iPubsSoFar As Integer
            DimensionsConvertJsonToTabDelimitedBulk(sDimJsonFile, swSaveFile, iPubsSoFar, frmSearch)
        Finally
            swSaveFile.Close()
        End Try

    End Sub


    ''' <summary>
    ''' Opens one output file for a whole folder tree, so all matching JSON files beneath sDimFolder
    ''' land in one table under a single header.
    ''' </summary>
    Public Sub DimensionsConvertJsonToTabDelimitedBulkAllFilesInFolderAndSubfolders(ByRef sDimFolder As String, ByRef sTabDelimitedSaveFile As String, ByRef frmSearch As Search)

        Dim swSaveFile As System.IO.StreamWriter
        swSaveFile = New System.IO.StreamWriter(sTabDelimitedSaveFile)
        Try
            DimensionsWriteHeaderBulk(swSaveFile)

            DimensionsConvertJsonToTabDelimitedBulkAllFilesInFolderAndSubfolders(sDimFolder, swSaveFile, frmSearch)
        Finally
            swSaveFile.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Recursive worker: converts this folder's files into the shared writer, then descends into
    ''' each subfolder depth first. The counter is declared per call, so it starts from zero in
    ''' every folder.
    ''' </summary>
    Private Sub DimensionsConvertJsonToTabDelimitedBulkAllFilesInFolderAndSubfolders(ByRef sDimFolder As String, ByRef swOut As System.IO.StreamWriter, ByRef frmSearch As Search)

        Dim i, iPubsSoFar As Integer
        Dim sFiles() As String
        sFiles = System.IO.Directory.GetFiles(sDimFolder, "records*.jsonl")
        ' UBound of an empty array is -1, so the plain "*.json" pattern is only tried when no
        ' "records*.jsonl" file exists in this folder.
        If UBound(sFiles) < 0 Then 'Try simply name files "*.json" if they are not named "records*.jsonl"
            sFiles = System.IO.Directory.GetFiles(sDimFolder, "*.json")
        End If
        For i = 0 To UBound(sFiles)
            DimensionsConvertJsonToTabDelimitedBulk(sFiles(i), swOut, iPubsSoFar, frmSearch)

            ' Showing progress in the form caption and calling DoEvents lets the window repaint
            ' between files of a long run.
            frmSearch.Text = CStr(iPubsSoFar)
            Application.DoEvents()
        Next i

        Dim sSubfolders() As String
        sSubfolders = System.IO.Directory.GetDirectories(sDimFolder, "*.*")
        For i = 0 To UBound(sSubfolders)
            DimensionsConvertJsonToTabDelimitedBulkAllFilesInFolderAndSubfolders(sSubfolders(i), swOut, frmSearch)
            ' The caption is set after the subfolder and all of its descendants are finished, so
            ' it names the last folder completed.
            frmSearch.Text = sSubfolders(i)
            Application.DoEvents()
        Next i

    End Sub

    ''' <summary>
    ''' Writes 28 tab-separated column names; any row meant for this header needs the same columns
    ''' in the same order.
    ''' </summary>
    Public Sub DimensionsWriteHeader(ByRef swSaveFile As System.IO.StreamWriter)

        swSaveFile.WriteLine("DimensionsID" & vbTab & "Title" & vbTab & "Journal" & vbTab & "J.ID" & vbTab & "Vol" & vbTab & "Issue" & vbTab & "Pages" & vbTab & "Type" & vbTab & "Subtype" & vbTab & "Doi" & vbTab & "PubYear" & vbTab & "Abstract" & vbTab & "Keywords" & vbTab & "CitedBy" & vbTab & "AuthorNames" & vbTab & "AuthorFirstNames" & vbTab & "AuthorIDs" & vbTab & "AuthorAffilIDs" & vbTab & "AffiliationIDs" & vbTab & "AffiliationNames" & vbTab & "AffiliationCountries" & vbTab & "RCR" & vbTab & "Altmetric" & vbTab & "OpenAccess" & vbTab & "FOR" & vbTab & "FunderNames" & vbTab & "FunderIDs" & vbTab & "Query")

    End Sub

    ''' <summary>
    ''' Looks for the first marker kind that occurs at or after iPreviousRecordStart, checking kinds
    ''' in a fixed order rather than taking the nearest. For example, a "title" marker at 500 wins
    ''' over an "id" marker at 100. Returns -1 when none is found.
    ''' </summary>
    Private Function i_DimensionsNextPublicationRecordStart(ByRef sLine As String, ByRef iPreviousRecordStart As Integer) As Integer

        ' Static, so the marker strings are set up once and reused across calls.
        Static sJournalMarker As String = "{""title"": "
        Static sCountryMarker As String = "{""research_org_country_names"":"
        Static sStateMarker As String = "{""research_org_state_names"":"
        Static sIDmarker As String = "{""id"": ""pub."
        Static sOpenAccessMarker As String = "{""open_access"":"
        Static sAffiliationMarker As String = "{""author_affiliations"":"
        Dim sReturn As String

        sReturn = sLine.IndexOf(sJournalMarker, iPreviousRecordStart)
        If sReturn < 0 Then
            sReturn = sLine.IndexOf(sCountryMarker, iPreviousRecordStart)
        End If
        If sReturn < 0 Then
            sReturn = sLine.IndexOf(sStateMarker, iPreviousRecordStart)
        End If
        If sReturn < 0 Then
            sReturn = sLine.IndexOf(sIDmarker, iPreviousRecordStart)
        End If
        If sReturn < 0 Then
            sReturn = sLine.IndexOf(sOpenAccessMarker, iPreviousRecordStart)
        End If
        If sReturn < 0 Then
            sReturn = sLine.IndexOf(sAffiliationMarker, iPreviousRecordStart)
        End If

        Return CInt(sReturn)

    End Function

    ''' <summary>
    ''' Returns the bounds of the next brace-delimited object at or after iPreviousRecordStart
    ''' through the ByRef arguments, or -1 for both when none is left.
    ''' </summary>
    Private Sub DimensionsPublicationStartAndEnd(ByRef sLine As String, ByRef iPreviousRecordStart As Integer, ByRef iRecordStart As Integer, ByRef iRecordEnd As Integer)

        ' Stops when fewer than 20 characters remain after the previous start. For example, with a
        ' line of length 100 and a previous start of 80, no further record is looked for.
        If sLine Is Nothing OrElse sLine.Length < 5 OrElse iPreviousRecordStart >= sLine.Length - 20 Then
            iRecordStart = -1
            iRecordEnd = -1
        Else
            iRecordStart = sLine.IndexOf("{", iPreviousRecordStart)
            If iRecordStart < 0 Then
                iRecordEnd = -1
            Else
                iRecordEnd = i_MatchingEndBracketFindCarefully(sLine, iRecordStart, "{", "}", "[", "]", "/")
                ' When no matching closing brace is found, the record is taken to run to the end
                ' of the line.
                If iRecordEnd < 0 Then
                    iRecordEnd = sLine.Length
                End If
            End If
        End If

    End Sub


#End Region

End Module
