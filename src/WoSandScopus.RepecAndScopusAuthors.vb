' Reads RePEc and Scopus-style text exports and writes tab-separated result files. The RePEc path
' has two steps in a fixed order. RePEcReadCitationInformation first fills a citation-count trie
' from an is-cited file. RePEcSavePublicationsFromFileWithCitations then parses a ReDIF file and
' looks each paper up in that trie and in a series trie it builds as it reads. Every lookup table
' is a set of parallel arrays plus less/more pointer arrays, all handled by
' i_GetTriePositionForString, which is called with False to place a key and with True to look one
' up. The other routines split Scopus author names into a last name and initial, shorten author
' lists, join Altmetric rows to citation rows by DOI, and count matches per first affiliation
' across a folder of files.
Imports System.Text
Imports System.IO
Imports System.IO.StreamReader
Imports System.IO.StreamWriter
Imports System.Math
Imports System.Drawing.Bitmap
Imports System.Drawing.Image

Partial Module WoSandScopus

#Region "Extraction operations"

#Region "repec"
    ''' <summary>
    ''' Blank lines close a record. A record whose template type contains ReDIF-Series is stored in
    ''' the series trie. Any other record with both a handle and a title becomes one 14-column
    ''' output row. Series columns are joined when the paper's record closes, so a paper is matched
    ''' only to a series whose record appears earlier in the same file.
    ''' </summary>
    Private Sub RePEcSavePublicationsFromFileWithCitations( _
        ByRef sRepecRdfFile As String, _
        ByRef sID() As String, _
        ByRef iIDLessPtr() As Int32, _
        ByRef iIDMorePtr() As Int32, _
        ByRef iIDCitations() As Int32, _
        ByRef iIDCount As Int32, _
        ByRef swOut As StreamWriter, _
        ByRef sSeriesID() As String, _
        ByRef sSeriesName() As String, _
        ByRef sSeriesType() As String, _
        ByRef sSeriesProviderName() As String, _
        ByRef iSeriesIDLessPtr() As Int32, _
        ByRef iSeriesIDMorePtr() As Int32, _
        ByRef iSeriesCount As Int32, _
        ByRef iSeriesMax As Int32)

        ' Fields of the record being read; they are cleared after each blank line so values do not
        ' carry into the next record.
        Dim sHandle As String = Nothing
        ' Starts as "" rather than Nothing because IndexOf is called on it at the first blank
        ' line.
        Dim sTemplateType As String = ""
        Dim sTitle As String = Nothing
        Dim sYear As String = Nothing
        Dim sCreationDate As String = Nothing
        Dim sLanguage As String = Nothing
        Dim sOrderUri As String = Nothing
        Dim sJEL As String = Nothing
        Dim sSeries As String = Nothing
        Dim sLine As String
        Dim iIDPtr As Int32
        Dim iCitations As Int32
        Dim sCurrentSeriesName As String = Nothing
        Dim sSeriesProvider As String = Nothing
        Dim sCurrentSeriesType As String = Nothing
        Dim sActualSeriesID As String
        Dim iSeriesPtr As Int32

        Dim sr As New StreamReader(sRepecRdfFile, System.Text.Encoding.UTF8)
        sLine = sr.ReadLine
        Do Until sLine Is Nothing
            If sLine = "" Then
                'separator
                If sTemplateType.IndexOf("ReDIF-Series") >= 0 Then
                    If sHandle <> "" Then
                        ' Grows all six series arrays before insertion so the trie has room for a
                        ' new slot; for example a full table of 100 becomes 200 with existing
                        ' entries preserved.
                        If iSeriesCount = iSeriesMax Then
                            iSeriesMax *= 2
                            ReDim Preserve sSeriesID(iSeriesMax)
                            ReDim Preserve sSeriesName(iSeriesMax)
                            ReDim Preserve sSeriesType(iSeriesMax)
                            ReDim Preserve sSeriesProviderName(iSeriesMax)
                            ReDim Preserve iSeriesIDLessPtr(iSeriesMax)
                            ReDim Preserve iSeriesIDMorePtr(iSeriesMax)
                        End If
                        ' False places the series handle in the trie, and the series' name, type
                        ' and provider are stored at the returned slot.
                        iSeriesPtr = i_GetTriePositionForString(sHandle, sSeriesID, iSeriesIDLessPtr, iSeriesIDMorePtr, iSeriesCount, False)
                        sSeriesType(iSeriesPtr) = sCurrentSeriesType
                        sSeriesProviderName(iSeriesPtr) = sSeriesProvider
                        sSeriesName(iSeriesPtr) = sCurrentSeriesName
                    End If
                    ' Only the handle and series fields are cleared here; paper fields are cleared
                    ' in the other branch.
                    If sHandle <> "" Then sHandle = ""
                    If sCurrentSeriesName <> "" Then sCurrentSeriesName = ""
                    If sSeriesProvider <> "" Then sSeriesProvider = ""
                    If sCurrentSeriesType <> "" Then sCurrentSeriesType = ""
                Else
                    ' not series
                    sActualSeriesID = s_GetRepecSeriesIDFromPaperID(sHandle)
                    iSeriesPtr = i_GetTriePositionForString(sActualSeriesID, sSeriesID, iSeriesIDLessPtr, iSeriesIDMorePtr, iSeriesCount, True)
                    If iSeriesPtr < 0 Then
                        iSeriesPtr = 0
                    End If
                    If sHandle <> "" Then
                        If sTitle <> "" Then
                            ' Columns are: handle, series, title, creation date, year, language,
                            ' JEL, order URL, template type, citations, series ID, series name,
                            ' series type, provider name.
                            swOut.WriteLine(sHandle + vbTab + sSeries + vbTab + sTitle + vbTab + sCreationDate + vbTab + sYear + vbTab + sLanguage + vbTab + _
                                sJEL + vbTab + sOrderUri + vbTab + sTemplateType + vbTab + CStr(iCitations) + vbTab + _
                                sSeriesID(iSeriesPtr) + vbTab + sSeriesName(iSeriesPtr) + vbTab + sSeriesType(iSeriesPtr) + vbTab + sSeriesProviderName(iSeriesPtr))
                        End If
                    End If
                    If sHandle <> "" Then sHandle = ""
                    If sTitle <> "" Then sTitle = ""
                    If sCreationDate <> "" Then sCreationDate = ""
                    If sYear <> "" Then sYear = ""
                    If sOrderUri <> "" Then sOrderUri = ""
                    If sLanguage <> "" Then sLanguage = ""
                    If sJEL <> "" Then sJEL = ""
                    If sSeries <> "" Then sSeries = ""
                    If sTemplateType <> "" Then sTemplateType = ""
                End If

            Else
                ' Each field is recognised by its tag at the start of the line, and Substring
                ' skips the tag's length, for example 14 for "Creation-Date:". An exception from a
                ' malformed line is swallowed, so that line is ignored.
                Try
                    If sLine.IndexOf("Creation-Date:") = 0 Then
                        sCreationDate = sLine.Substring(14).Trim
                    Else
                        ' The first nine characters must be "Template-" exactly; the rest of the
                        ' tag is compared case-insensitively. A matching line shorter than 14
                        ' characters throws and is ignored.
                        If sLine.IndexOf("Template-") = 0 AndAlso sLine.ToLower.IndexOf("template-type") = 0 Then
                            sTemplateType = sLine.Substring(14).Trim
                        Else
                            If sLine.IndexOf("Year:") = 0 Then
                                sYear = sLine.Substring(5).Trim
                                ' Keeps only the first four characters, so "2005-06" becomes
                                ' "2005".
                                If sYear.Length > 4 Then sYear = sYear.Substring(0, 4)
                            Else
                                If sLine.IndexOf("Title:") = 0 Then
                                    sTitle = sLine.Substring(6).Trim
                                    ' Tabs inside a title would shift every later output column,
                                    ' so they become spaces.
                                    If sTitle.IndexOf(vbTab) >= 0 Then
                                        sTitle = sTitle.Replace(vbTab, " ")
                                    End If
                                Else
                                    If sLine.IndexOf("Order-Url:") = 0 Then
                                        sOrderUri = sLine.Substring(10).Trim
                                    Else
                                        If sLine.IndexOf("Language:") = 0 Then
                                            sLanguage = sLine.Substring(9).Trim
                                        Else
                                            If sLine.IndexOf("Classification-JEL:") = 0 Then
                                                sJEL = sLine.Substring(19).Trim
                                            Else
                                                If sLine.IndexOf("Handle:") = 0 Then
                                                    ' Normalised the same way as in
                                                    ' RePEcReadCitationInformation: lowercased, with a
                                                    ' leading "repec:" removed. For example
                                                    ' "RePEc:abc:def:1" becomes "abc:def:1", so keys
                                                    ' from both files match.
                                                    sHandle = sLine.Substring(7).ToLower.Trim
                                                    If sHandle.IndexOf("repec:") = 0 Then
                                                        sHandle = sHandle.Substring(6).Trim
                                                    End If
                                                    ' Lookup only; a result above 0 is taken as found,
                                                    ' and anything else gives 0 citations.
                                                    iIDPtr = i_GetTriePositionForString(sHandle, sID, iIDLessPtr, iIDMorePtr, iIDCount, True)
                                                    If iIDPtr > 0 Then
                                                        iCitations = iIDCitations(iIDPtr)
                                                    Else
                                                        iCitations = 0
                                                    End If
                                                Else
                                                    If sLine.IndexOf("Series:") = 0 Then
                                                        sSeries = sLine.Substring(7).Trim
                                                    Else
                                                        ' These three tags feed the series record. They do
                                                        ' not clash with the earlier tests because every
                                                        ' test requires its tag at position 0.
                                                        If sLine.IndexOf("Name:") = 0 Then
                                                            sCurrentSeriesName = sLine.Substring(5).Trim
                                                        Else
                                                            If sLine.IndexOf("Provider-Name:") = 0 Then
                                                                sSeriesProvider = sLine.Substring(14).Trim
                                                            Else
                                                                If sLine.IndexOf("Type:") = 0 Then
                                                                    sCurrentSeriesType = sLine.Substring(5).Trim
                                                                End If
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                Catch ex As Exception
                End Try
            End If

            sLine = sr.ReadLine
        Loop

        ' Flushes the last record when the file does not end with a blank line. If it does end
        ' with one, the fields are already cleared and nothing is written twice.
        If sTemplateType.IndexOf("ReDIF-Series") >= 0 Then
            If sHandle <> "" Then
                If iSeriesCount = iSeriesMax Then
                    iSeriesMax *= 2
                    ReDim Preserve sSeriesID(iSeriesMax)
                    ReDim Preserve sSeriesName(iSeriesMax)
                    ReDim Preserve sSeriesType(iSeriesMax)
                    ReDim Preserve sSeriesProviderName(iSeriesMax)
                    ReDim Preserve iSeriesIDLessPtr(iSeriesMax)
                    ReDim Preserve iSeriesIDMorePtr(iSeriesMax)
                End If
                iSeriesPtr = i_GetTriePositionForString(sHandle, sSeriesID, iSeriesIDLessPtr, iSeriesIDMorePtr, iSeriesCount, False)
                sSeriesType(iSeriesPtr) = sCurrentSeriesType
                sSeriesProviderName(iSeriesPtr) = sSeriesProvider
                sSeriesName(iSeriesPtr) = sCurrentSeriesName
            End If
        Else
            sActualSeriesID = s_GetRepecSeriesIDFromPaperID(sHandle)
            iSeriesPtr = i_GetTriePositionForString(sActualSeriesID, sSeriesID, iSeriesIDLessPtr, iSeriesIDMorePtr, iSeriesCount, True)
            If iSeriesPtr < 0 Then
                iSeriesPtr = 0
            End If
            If sHandle <> "" Then
                If sTitle <> "" Then
                    swOut.WriteLine(sHandle + vbTab + sSeries + vbTab + sTitle + vbTab + sCreationDate + vbTab + sYear + vbTab + sLanguage + vbTab + _
                        sJEL + vbTab + sOrderUri + vbTab + sTemplateType + vbTab + CStr(iCitations) + vbTab + _
                        sSeriesID(iSeriesPtr) + vbTab + sSeriesName(iSeriesPtr) + vbTab + sSeriesType(iSeriesPtr) + vbTab + sSeriesProviderName(iSeriesPtr))
                End If
            End If
        End If
        sr.Close()
    End Sub

    ''' <summary>
    ''' Returns the handle up to its second colon, or up to its only colon. For example
    ''' "abc:def:123" gives iPtr1 = 3 and iPtr2 = 7, so the result is "abc:def", while "ab:cd" gives
    ''' "ab".
    ''' </summary>
    Private Function s_GetRepecSeriesIDFromPaperID( _
        ByRef sRepecPaperID As String) _
        As String

        Dim iPtr1 As Int32
        Dim iPtr2 As Int32

        ' Nothing, or text shorter than two characters, gives "".
        If sRepecPaperID Is Nothing OrElse sRepecPaperID.Length < 2 Then
            Return ""
        End If

        iPtr1 = sRepecPaperID.IndexOf(":")
        If iPtr1 < 0 Then
            Return ""
        End If
        iPtr2 = sRepecPaperID.IndexOf(":", iPtr1 + 1)
        ' A second colon is always found after iPtr1, so any value above 0 means it exists.
        If iPtr2 > 0 Then
            Return sRepecPaperID.Substring(0, iPtr2)
        Else
            Return sRepecPaperID.Substring(0, iPtr1)
        End If
    End Function

    ''' <summary>
    ''' Builds the handle trie and parallel citation counts that
    ''' RePEcSavePublicationsFromFileWithCitations reads. Each line is a handle, optionally followed
    ''' by a space and a '#'-separated list of citing items.
    ''' </summary>
    Private Sub RePEcReadCitationInformation( _
        ByRef sIsCitedFile As String, _
        ByRef sID() As String, _
        ByRef iIDLessPtr() As Int32, _
        ByRef iIDMorePtr() As Int32, _
        ByRef iCitations() As Int32, _
        ByRef iIDCount As Int32, _
        ByRef iMaxIDs As Int32, _
        ByRef frmSearch As Search)

        Dim srCites As StreamReader
        Dim sLine As String
        Dim sHandle As String
        Dim iTabPtr As Int32
        Dim iSemiColonCount As Int32

        ' Each line adds at most one handle, so the line count bounds the array size.
        iMaxIDs = i_CountLinesInFile(sIsCitedFile, False)
        iIDCount = 0
        Application.DoEvents()

        ReDim sID(iMaxIDs), iIDLessPtr(iMaxIDs), iIDMorePtr(iMaxIDs), iCitations(iMaxIDs)

        srCites = New StreamReader(sIsCitedFile)
        sLine = srCites.ReadLine
        Do Until sLine Is Nothing
            ' Despite its name, iTabPtr holds the position of the first space, which ends the
            ' handle.
            iTabPtr = sLine.IndexOf(" ")
            ' A non-empty line with no space is a bare handle with 0 citations; empty lines are
            ' skipped.
            If iTabPtr < 0 AndAlso sLine.Length > 0 Then
                sHandle = sLine.ToLower.Trim
                If sHandle.IndexOf("repec:") = 0 Then
                    sHandle = sHandle.Substring(6).Trim
                End If
                iCitations(i_GetTriePositionForString(sHandle, sID, iIDLessPtr, iIDMorePtr, iIDCount, False)) = 0
            ElseIf iTabPtr >= 0 Then
                sHandle = sLine.Substring(0, iTabPtr).ToLower.Trim
                If sHandle.IndexOf("repec:") = 0 Then
                    sHandle = sHandle.Substring(6).Trim
                End If
                ' n '#' separators mean n + 1 citing items, so "h a#b#c" has 2 separators and gets
                ' 3.
                iSemiColonCount = i_CountMatchingCharsInString(sLine, "#")
                If iSemiColonCount = 0 Then
                    ' With no '#', a space in the last two characters counts as no citing text.
                    ' For example "a:b:c x" has length 7 and its space at 5 > 4, giving 0; "a:b:c
                    ' xyz" gives 1.
                    If iTabPtr > sLine.Length - 3 Then
                        iCitations(i_GetTriePositionForString(sHandle, sID, iIDLessPtr, iIDMorePtr, iIDCount, False)) = 0
                    Else
                        iCitations(i_GetTriePositionForString(sHandle, sID, iIDLessPtr, iIDMorePtr, iIDCount, False)) = 1
                    End If
                Else
                    iCitations(i_GetTriePositionForString(sHandle, sID, iIDLessPtr, iIDMorePtr, iIDCount, False)) = iSemiColonCount + 1
                End If
                ' Refreshes the window title and progress percentage whenever the stored count is
                ' a multiple of 1000.
                If iIDCount Mod 1000 = 0 Then
                    frmSearch.Text = CStr(iIDCount) + ": " + Format(iIDCount / iMaxIDs, "0.0%")
                    Application.DoEvents()
                End If
            End If
            sLine = srCites.ReadLine
        Loop
        srCites.Close()
    End Sub

#End Region

#Region "Input preparation and pre-processing"
    ''' <summary>
    ''' Splits a name like "de Vries K." into "de vries" and "k". The first space ends the last name
    ''' unless the first word is a listed two- or three-letter particle, in which case the next
    ''' space is used. Outputs start empty and stay empty if no split point is found.
    ''' </summary>
    Public Sub GetScopusAuthorNameAndInitial( _
        ByRef sScopusName As String, _
        ByRef sLastNameLc As String, _
        ByRef sFirstInitialLc As String)

        Dim iPtr As Int32
        Dim sPrefix As String
        sLastNameLc = ""
        sFirstInitialLc = ""

        iPtr = sScopusName.IndexOf(" ")
        Select Case iPtr
            Case 2
                sPrefix = sScopusName.Substring(0, 2).ToLower
                Select Case sPrefix
                    Case "al", "de", "da", "le", "la", "di", "du", "el", "mc", "zu"
                        'last name has two words
                        iPtr = sScopusName.IndexOf(" ", iPtr + 1)
                End Select
            Case 3
                sPrefix = sScopusName.Substring(0, 3).ToLower
                Select Case sPrefix
                    Case "den", "von", "das", "del", "dos", "mac", "ter"
                        'last name has two words
                        iPtr = sScopusName.IndexOf(" ", iPtr + 1)
                    ' "van" takes one more word, and "van den" takes two, so "van den Berg A."
                    ' splits at the space after "Berg".
                    Case "van"
                        iPtr = sScopusName.IndexOf(" ", iPtr + 1)
                        If sScopusName.ToLower.IndexOf("van den") = 0 Then
                            iPtr = sScopusName.IndexOf(" ", iPtr + 1)
                        End If
                End Select
        End Select
        ' iPtr is -1 when there is no space, or when a particle has no following space, as in "de
        ' Vries"; both outputs then stay "".
        If iPtr > 0 Then
            Try
                ' Substring throws when the split space is the name's last character; the catch
                ' then leaves both outputs empty.
                sFirstInitialLc = s_StripNonAlphaNumeric(sScopusName.Substring(iPtr + 1, 1)).ToLower
                sLastNameLc = s_StripNonAlphaNumeric(sScopusName.Substring(0, iPtr)).Trim.ToLower
            Catch ex As Exception
                'oh well
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Same split as GetScopusAuthorNameAndInitial, but keeps only the last word of a multi-word
    ''' last name. For example "de vries" has its last space at 2 and becomes "vries".
    ''' </summary>
    Public Sub GetScopusAuthorNameWithoutPrefixAndInitial( _
        ByRef sScopusName As String, _
        ByRef sLastNameLc As String, _
        ByRef sFirstInitialLc As String)

        Dim iPtr2 As Int32
        Call GetScopusAuthorNameAndInitial( _
            sScopusName, _
            sLastNameLc, _
            sFirstInitialLc)
        ' Names shorter than three characters, or with no space at index 2 or later, are returned
        ' unchanged.
        If sLastNameLc.Length < 3 Then
            Exit Sub
        End If
        iPtr2 = sLastNameLc.LastIndexOf(" ")
        If iPtr2 < 2 Then
            Exit Sub
        End If
        sLastNameLc = sLastNameLc.Substring(iPtr2 + 1)
    End Sub

    ''' <summary>
    ''' Turns an author list such as "J Smith, A Jones, K Lee" into space-separated surnames,
    ''' keeping the text after the first space of each comma-separated entry.
    ''' </summary>
    Public Function s_PoPListAuthorLastNames( _
        ByVal sAuthorList As String, _
        ByVal iMaxAuthors As Int32) _
        As String
        'where maxauthors = 1, it is just the first author, if maxauthors = 2, it is first authors plus one, etc.

        Dim iPtr As Int32
        Dim sListSplit() As String
        Dim x As Int32

        If sAuthorList Is Nothing OrElse sAuthorList.Length < 3 Then
            Return ""
        End If
        ' Cuts the list at an ellipsis, but only when the ellipsis is not the first character.
        iPtr = sAuthorList.IndexOf("…")
        If iPtr > 0 Then
            sAuthorList = sAuthorList.Substring(0, iPtr)
        End If

        ' deal with comma delimited list of last name first initial

        sListSplit = sAuthorList.Split(",")
        ' A limit below 1 means up to 100 authors. The limit then becomes a last array index: with
        ' three entries (UBound 2) and a limit of 2, it becomes 1, giving "Smith Jones". With a
        ' limit of 5, it becomes 2, giving all three.
        If iMaxAuthors < 1 Then
            iMaxAuthors = 100
        End If
        If UBound(sListSplit) < iMaxAuthors Then
            iMaxAuthors = UBound(sListSplit)
        Else
            iMaxAuthors -= 1
        End If
        sAuthorList = s_StringAfterFirstMatch(sListSplit(0), " ").Trim
        For x = 1 To iMaxAuthors
            sAuthorList += " " + s_StringAfterFirstMatch(sListSplit(x).Trim, " ").Trim
        Next
        Return sAuthorList
    End Function

#End Region

#Region "Files to files"

#Region "data quality check functions"
    ''' <summary>
    ''' Joins Altmetric rows to citation rows by cleaned DOI and writes one row per stored citation
    ''' DOI, with zeros where no Altmetric row matched. Column arguments are 1-based. If either
    ''' input file is empty, the method exits before the target file is written.
    ''' </summary>
    Public Sub AddAltmetricToScopus( _
            ByRef sCitationSourceFile As String, _
            ByRef sAltmetricSourceFile As String, _
            ByVal iAltmetricDOICol As Int32, _
            ByVal iCitationDoiCol As Int32, _
            ByRef sTargetFile As String, _
            ByRef frmSearch As Search)
        ' designed to add altmetric cols from Altmetric output to Scopus data

        Dim srCitations As StreamReader
        Dim swAltmetrics As StreamWriter
        Dim sTitlesLines() As String
        Dim iLines As Int32
        Dim sCitationHeader As String
        Dim sAltmetricHeader As String
        Dim sCitationArray() As String
        Dim iArrayPtr As Int32
        Dim sBlankCitations As String
        Dim sDOIs() As String
        Dim sAltmetrics() As String
        Dim iCitationPtrLess() As Int32
        Dim iCitationPtrMore() As Int32
        Dim iArrayCount As Int32
        Dim sCitationLine As String
        Dim sAltmetricLine As String

        ' Converts the 1-based column numbers to 0-based array indexes.
        iAltmetricDOICol -= 1
        iCitationDoiCol -= 1

        iLines = i_CountLinesInFile(sCitationSourceFile, False)
        ReDim sTitlesLines(iLines), sDOIs(iLines), sAltmetrics(iLines), _
            iCitationPtrLess(iLines), iCitationPtrMore(iLines)

        srCitations = New StreamReader(sCitationSourceFile)
        frmSearch.Text = "Reading " + sCitationSourceFile
        Application.DoEvents()

        ' The header is kept for the output header line; the first data line is read only once a
        ' header exists.
        sCitationHeader = srCitations.ReadLine
        If Not sCitationHeader Is Nothing Then
            sCitationLine = srCitations.ReadLine
        Else
            srCitations.Close()
            Exit Sub
        End If
        Do Until sCitationLine Is Nothing
            sCitationArray = sCitationLine.Split(vbTab)
            ' Rows with no value in the DOI column are skipped and never reach the output.
            If UBound(sCitationArray) >= iCitationDoiCol _
                AndAlso sCitationArray(iCitationDoiCol) <> "" Then
                ' Both files' DOIs pass through CleanDoi so that the same DOI keys to the same
                ' trie slot.
                Call CleanDoi(sCitationArray(iCitationDoiCol))
                ' False places the DOI, and the whole citation row is kept at that slot.
                iArrayPtr = i_GetTriePositionForString( _
                        sCitationArray(iCitationDoiCol), _
                        sDOIs, _
                        iCitationPtrLess, _
                        iCitationPtrMore, _
                        iArrayCount, _
                        False)
                sTitlesLines(iArrayPtr) = sCitationLine
            End If
            sCitationLine = srCitations.ReadLine
        Loop
        srCitations.Close()
        Application.DoEvents()
        srCitations = New StreamReader(sAltmetricSourceFile)
        frmSearch.Text = "Matching " + sCitationSourceFile + " to " + sAltmetricSourceFile
        Application.DoEvents()
        sAltmetricHeader = srCitations.ReadLine
        If Not sAltmetricHeader Is Nothing Then
            sAltmetricLine = srCitations.ReadLine
        Else
            srCitations.Close()
            Exit Sub
        End If
        Do Until sAltmetricLine Is Nothing
            sCitationArray = sAltmetricLine.Split(vbTab)
            If UBound(sCitationArray) >= iAltmetricDOICol _
                AndAlso sCitationArray(iAltmetricDOICol) <> "" Then
                Call CleanDoi(sCitationArray(iAltmetricDOICol))
                ' True only looks the DOI up, so Altmetric rows whose DOI is not in the citation
                ' file are dropped.
                iArrayPtr = i_GetTriePositionForString( _
                        sCitationArray(iAltmetricDOICol), _
                        sDOIs, _
                        iCitationPtrLess, _
                        iCitationPtrMore, _
                        iArrayCount, _
                        True)
                If iArrayPtr > 0 Then
                    sAltmetrics(iArrayPtr) = sAltmetricLine
                End If
            End If
            sAltmetricLine = srCitations.ReadLine
        Loop
        srCitations.Close()
        Application.DoEvents()
        'this next bit could be very quick with a standard set of cols that always match with a couple of aliases,
        ' a datafile allowing the user to specificy cols for each extracted value (a bit more complex), or by a header row
        '  in this most unwieldy module, we only use the bare-minimum col matching.
        sBlankCitations = s_ReplaceTabSeparatedTextsWithValues(sAltmetricHeader, "0")
        swAltmetrics = New StreamWriter(sTargetFile)
        frmSearch.Text = "Saving " + sTargetFile
        Application.DoEvents()
        swAltmetrics.WriteLine(sCitationHeader + vbTab + sAltmetricHeader)
        ' Rows are written in slot order 1 to iArrayCount, not in input file order.
        For iArrayPtr = 1 To iArrayCount
            If sAltmetrics(iArrayPtr) <> "" Then
                swAltmetrics.WriteLine(sTitlesLines(iArrayPtr) + vbTab + sAltmetrics(iArrayPtr))
            Else
                swAltmetrics.WriteLine(sTitlesLines(iArrayPtr) + vbTab + sBlankCitations)
            End If
        Next iArrayPtr
        swAltmetrics.Close()
        'at this point make an 'abridged version' for cut 'n paste
        Try
            Call i_ExtractColsFomFile( _
                sTargetFile, _
                "11,14,29,30,31,32,33,34,35,36,37,38,39,40", _
                s_ChopFileNameExtension(sTargetFile) + "Data.txt", _
                True)
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' For every file in the folder matching the pattern, counts rows per first affiliation and how
    ''' many of those rows have a non-empty match column. It writes one row per file with a total
    ''' and a match count for each affiliation. Column arguments are 1-based.
    ''' </summary>
    Public Sub SummariseMatchesByFirstAuthorCountry( _
            ByRef sFolder As String, _
            ByRef sFileNamePattern As String, _
            ByVal iAffiliationCol As Int32, _
            ByVal iMatchCol As Int32, _
            ByRef sFileOut As String)
        ' note that file name pattern for festival counts is *area*latex.txt
        '  or *area*4*

        Dim sFileList() As String
        ' The affiliation trie and both count tables are sized once for up to 400 distinct values,
        ' and there is no growth step.
        Dim sCountryList(400) As String
        Dim iCountryCount As Int32
        Dim iCountryMax As Int32 = 400
        Dim iCountryPtrLessArray(iCountryMax) As Int32
        Dim iCountryPtrMoreArray(iCountryMax) As Int32
        Dim iCountryPtr As Int32
        Dim iCountryTotals(,) As Int32
        Dim iCountryMatches(,) As Int32
        Dim x As Int32
        Dim sLine As String
        Dim sSplit() As String
        Dim swOut As StreamWriter
        Dim srIn As StreamReader
        Dim y As Int32
        Dim iAffiliationPtr As Int32

        iMatchCol -= 1
        iAffiliationCol -= 1

        ' If no files match, the method exits and no output file is written.
        sFileList = Directory.GetFiles(sFolder, sFileNamePattern)
        If UBound(sFileList) < 0 Then
            Exit Sub
        End If
        ' Indexed by file and affiliation slot; slot 0 is not written out.
        ReDim iCountryTotals(UBound(sFileList), iCountryMax), iCountryMatches(UBound(sFileList), iCountryMax)
        For x = 0 To UBound(sFileList)
            srIn = New StreamReader(sFileList(x))
            ' Skips the header line of each file.
            sLine = srIn.ReadLine
            If Not sLine Is Nothing Then
                sLine = srIn.ReadLine
            End If
            Do Until sLine Is Nothing
                sSplit = sLine.Split(vbTab)
                If UBound(sSplit) >= iAffiliationCol Then
                    'get country:
                    iAffiliationPtr = sSplit(iAffiliationCol).IndexOf("|")
                    If iAffiliationPtr >= 0 Then
                        sSplit(iAffiliationCol) = sSplit(iAffiliationCol).Substring(0, iAffiliationPtr)
                    End If
                    ' One trie is shared by all files, so an affiliation has the same slot in
                    ' every file and the output columns line up.
                    iCountryPtr = i_GetTriePositionForString( _
                            sSplit(iAffiliationCol), _
                            sCountryList, _
                            iCountryPtrLessArray, _
                            iCountryPtrMoreArray, _
                            iCountryCount, _
                            False)
                    iCountryTotals(x, iCountryPtr) += 1
                    ' A row counts as a match when its match column exists and is not empty.
                    If UBound(sSplit) >= iMatchCol AndAlso sSplit(iMatchCol) <> "" Then
                        iCountryMatches(x, iCountryPtr) += 1
                    End If
                End If
                sLine = srIn.ReadLine
            Loop
            srIn.Close()
            Application.DoEvents()
        Next x
        ' The header has two columns per affiliation, in trie slot order.
        swOut = New StreamWriter(sFileOut)
        swOut.Write("File")
        For y = 1 To iCountryCount
            swOut.Write(vbTab + sCountryList(y) + "_total" + vbTab + sCountryList(y) + "_matches")
        Next y
        swOut.WriteLine()
        ' Writes one row per file, labelled with the file name without its folder.
        For x = 0 To UBound(sFileList)
            swOut.Write(s_FileNameOfFile(sFileList(x)))
            For y = 1 To iCountryCount
                swOut.Write(vbTab + CStr(iCountryTotals(x, y)) + vbTab + CStr(iCountryMatches(x, y)))
            Next y
            swOut.WriteLine()
        Next x
        swOut.Close()

    End Sub
#End Region

#End Region

#End Region

End Module
