' Parses Scopus search-result JSON text into per-record bibliographic, funding, author and
' affiliation fields, and computes geometric-mean time series with confidence intervals from
' tab-separated data files. Record parsing cuts the JSON into one slice per "dc:identifier" key,
' then narrows each slice to its affiliation and author sections before splitting those into
' entries. Author and affiliation lists come back as "|"-joined strings that stay aligned one
' position per named author. A module-level set of Scopus IDs, held in arrays passed to
' i_GetTriePositionForString, lets callers tell new records from repeats. The time-series routines
' sort papers by date, group equal dates into periods, and call GeometricMeanCI or
' GeometricMeanCIIndexed for each period.
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Math

Partial Module WoSandScopus

    ''' <summary>
    ''' Walks the JSON record by record and extracts every field, but produces no output; the text
    ''' is scanned in place and only read.
    ''' </summary>
    Public Sub ExtractScopusRecordsDummy(ByRef sJson As String)

        'This is a debugging version of ExtractScopusRecords
        Dim iStart, iStartNext As Integer
        ' Text shorter than 50 characters is treated as holding no record.
        If sJson.Length < 50 Then Exit Sub
        Dim sRecord As String

        ' Each occurrence of the quoted key "dc:identifier" marks the start of a record, so
        ' records are delimited by consecutive identifier keys.
        iStart = sJson.IndexOf(chr(34) & "dc:identifier" & chr(34))

        Do
            'found a record
            iStartNext = iStart
            ' No identifier key at all means there are no records, so the loop never starts.
            If iStartNext < 0 Then Exit Sub
            ' The search starts one character past the current record start so it finds the next
            ' record rather than the current one. When none remains, iStart becomes Length - 1,
            ' which is also the loop's exit condition.
            iStart = sJson.IndexOf(chr(34) & "dc:identifier" & chr(34), iStartNext + 1)
            'find the start of the next record or the end of the file
            If iStart < 0 Then iStart = sJson.Length - 1
            ' The slice starts one character before the key so that the key's opening quote is
            ' included. It runs up to the next record's key, or to the last character for the
            ' final record.
            sRecord = sJson.Substring(iStartNext - 1, iStart - iStartNext)


            'get the information needed for a record
            Dim sID As String = ""
            Dim sTitle As String = ""
            Dim sPublicationName As String = ""
            Dim sISSN As String = ""
            Dim sVolume As String = ""
            Dim sIssue As String = ""
            Dim sPageRange As String = ""
            Dim sDocType As String = ""
            Dim sPureDocType As String = ""
            Dim sDOI As String = ""
            Dim sEID As String = ""
            Dim sYear As String = ""
            Dim sAbstract As String = ""
            Dim sCitedCount As String = ""
            Dim sKeywords As String = ""
            Dim sFundSponsor As String = ""

            Dim sAllAuthors As String = ""
            Dim sAllAffiliations As String = ""

            Dim sAfffiliationIDs As String = ""
            Dim sAffiliationNames As String = ""
            Dim sAffiliationCountries As String = ""
            Dim sAuthorNames As String = ""
            Dim sAuthorIDs As String = ""
            Dim sAuthorOrcids As String
            Dim sAuthorAffilIDs As String = ""
            Dim sAuthorFirstNames As String = ""


            Dim sSubType As String = ""
            Dim sOpenAccess As String = ""

            ' Each field is searched across the whole record slice from position 0, so only values
            ' inside this record are found.
            sID = s_GetJsonValue(sRecord, "dc:identifier", 0, sRecord.Length)
            sTitle = s_GetJsonValue(sRecord, "dc:title", 0, sRecord.Length)
            sPublicationName = s_GetJsonValue(sRecord, "prism:publicationName", 0, sRecord.Length)
            sISSN = s_GetJsonValue(sRecord, "prism:issn", 0, sRecord.Length)
            sVolume = s_GetJsonValue(sRecord, "prism:volume", 0, sRecord.Length)
            sIssue = s_GetJsonValue(sRecord, "prism:issueIdentifier", 0, sRecord.Length)
            sPageRange = s_GetJsonValue(sRecord, "prism:pageRange", 0, sRecord.Length)
            sDOI = s_GetJsonValue(sRecord, "prism:doi", 0, sRecord.Length)
            sAbstract = s_GetJsonValue(sRecord, "dc:description", 0, sRecord.Length)
            sYear = s_GetJsonValue(sRecord, "prism:coverDate", 0, sRecord.Length)
            sCitedCount = s_GetJsonValue(sRecord, "citedby-count", 0, sRecord.Length)
            sKeywords = s_GetJsonValue(sRecord, "authkeywords", 0, sRecord.Length)
            sPureDocType = s_GetJsonValue(sRecord, "prism:aggregationType", 0, sRecord.Length)
            sDocType = s_GetJsonValue(sRecord, "subtypeDescription", 0, sRecord.Length)
            sOpenAccess = s_GetJsonValue(sRecord, "openaccess", 0, sRecord.Length)

            'Here handle the Fund-acr and fund-no and fund-sponsor
            Dim sFundAcr As String = s_GetJsonValue(sRecord, "fund-acr", 0, sRecord.Length)
            ' Funding is stored as one "name|acronym|number" string.
            Dim sFundNo As String = s_GetJsonValue(sRecord, "fund-no", 0, sRecord.Length)
            ' The literal "undefined" counts as missing here, so a record with only this
            ' placeholder ends up with an empty sFundSponsor.
            If sFundNo = "undefined" Then sFundNo = "" 'Elsevier indicates missing values as no user-agreement by putting "undefined" for all missing items in the list
            Dim sFundName As String = s_GetJsonValue(sRecord, "fund-sponsor", 0, sRecord.Length)
            ' Only the first fund-sponsor value is kept, so a message box shows the record
            ' whenever the key occurs more than once.
            If i_CountMatchingStringsInString(sRecord, "fund-sponsor") > 1 Then
                MsgBox(">1 fund-sponsor found in " & vbCrLf & sRecord)
            End If
            ' Example: name "X", acronym "", number "12" gives "X||12"; all three empty gives ""
            ' rather than "||".
            If sFundName = "" AndAlso sFundAcr = "" AndAlso sFundNo = "" Then
                sFundSponsor = ""
            Else
                sFundSponsor = sFundName & "|" & sFundAcr & "|" & sFundNo
            End If

            ' All ByRef outputs are overwritten for this record; the affiliation strings line up
            ' one entry per named author.
            GetAuthorInformationForRecord(sRecord, sAfffiliationIDs, sAffiliationNames, sAffiliationCountries, sAuthorNames, sAuthorIDs, sAuthorOrcids, sAuthorAffilIDs, sAuthorFirstNames)

            ' sID is checked against the IDs kept by b_ScopusRecordPreviouslyGot, which shares
            ' module-level arrays across calls.
            If Not b_ScopusRecordPreviouslyGot(sID) Then


            End If

        Loop Until iStart = sJson.Length - 1

    End Sub

    ''' <summary>
    ''' Fills the ByRef strings for one record in three steps. It cuts the affiliation and author
    ''' sections out of the record, parses each into 1-based lists, then joins the lists with "|" so
    ''' that each named author contributes exactly one entry to every output, affiliation fields
    ''' included.
    ''' </summary>
    Private Sub GetAuthorInformationForRecord(ByRef sRecordJson As String, ByRef sAffiliationIDs As String, ByRef sAffiliationNames As String, ByRef sAffiliationCountries As String, ByRef sAuthorNames As String, ByRef sAuthorIDs As String, ByRef sAuthorOrcids As String, ByRef sAuthorAffilIDs As String, ByRef sAuthorFirstNames As String)
        'This gets all the author information for a record from the JSON data
        'I gave up using the word search, and went back to my original approach here
        Dim i, iAffl, iAuth As Integer
        Dim sDelim As String

        ' All outputs are cleared first because the loop below only appends to them.
        sAuthorNames = ""
        sAuthorIDs = ""
        sAuthorOrcids = ""
        sAuthorAffilIDs = ""
        sAuthorFirstNames = ""

        'the following are written directly to the output file so clear them.
        sAffiliationIDs = ""
        ' Appending below relies on these starting empty.
        sAffiliationNames = ""
        sAffiliationCountries = ""

        ' The affiliation section runs from the "affiliation": key to whichever comes first after
        ' it: the "author": key or the "prism:aggregationType": key.
        iAffl = sRecordJson.IndexOf(Chr(34) & "affiliation" & Chr(34) & ":")
        ' Searching from iAffl + 1 keeps the end marker after the start. If there is no
        ' affiliation key, iAffl is -1 and the search starts at 0.
        iAuth = sRecordJson.IndexOf(Chr(34) & "author" & Chr(34) & ":", iAffl + 1)
        i = sRecordJson.IndexOf("""prism:aggregationType"":", iAffl + 1)
        ' A missing author key (-1) is replaced by the aggregationType position, and an
        ' aggregationType key that comes earlier also wins.
        If iAuth < 0 OrElse (i > 0 AndAlso i < iAuth) Then
            iAuth = i
        End If

        Dim sAffilJson As String
        ' The cut is made only when the end marker lies after the start; otherwise sAffilJson is
        ' left unassigned.
        If iAuth > iAffl Then
            ' The offset of 13 starts the slice at the colon after the quoted "affiliation" key.
            sAffilJson = sRecordJson.Substring(iAffl + 13, iAuth - iAffl - 13)
        End If


        Dim sAuthorJson As String

        Dim iAffListCount As Integer
        Dim sAffListName(), sAffListCountry(), sAffListID() As String
        ' Fills the affiliation arrays from index 1 and returns their used count in iAffListCount,
        ' which starts at 0 here.
        GetAffiliationInformationFromJsonSection(sAffilJson, sAffListID, sAffListName, sAffListCountry, iAffListCount)

        ' The author section is searched again from the record start, independently of the
        ' affiliation end found above.
        iAuth = sRecordJson.IndexOf(Chr(34) & "author" & Chr(34) & ":")
        i = sRecordJson.IndexOf("""intid"":", iAuth + 1)
        Dim j As Integer = sRecordJson.IndexOf("""source-id"":", iAuth + 1)
        'Leave room for where "source-id" is the final field in the author section
        If i < 0 OrElse (j > 0 AndAlso j < i) Then
            ' Whichever of "intid": or "source-id": comes first after the author key ends the
            ' author section. A missing intid falls back to source-id.
            i = j
        End If
        'Now i indicates the end of the author section, or if authors were found without intid
        'This seems to happen when only one author is affiliated.
        If i > iAuth Then
            ' The offset of 9 is the length of the quoted key plus the colon, so the slice begins
            ' right after "author":.
            sAuthorJson = sRecordJson.Substring(iAuth + 9, i - iAuth - 9)
        Else
            ' With no end marker after the key, the rest of the record is used. With no author key
            ' at all, sAuthorJson stays unassigned.
            If iAuth > 0 Then
                ' The rest of the record is taken from just past the "author": key.
                sAuthorJson = sRecordJson.Substring(iAuth + 9)
            End If
        End If


        Dim sAuthListName(), sAuthListFirstName(), sAuthListOrcid(), sAuthListID(), sAuthListAffilID() As String
        Dim iAuthListCount As Integer
        GetAuthorInformationFromJsonSection(sAuthorJson, sAuthListID, sAuthListOrcid, sAuthListName, sAuthListFirstName, sAuthListAffilID, iAuthListCount)

        'Now get togther all of the affiliation information into the output strings
        Dim j2, kAffil As Integer
        ' Only entries with a non-empty name are joined, so unnamed authors drop out of every
        ' output list together.
        For iAuth = 1 To iAuthListCount
            ' Skipping an unnamed author here keeps every output list the same length.
            If sAuthListName(iAuth) <> "" Then
                'Build up the author lists if an authname is present in the Json record
                If sAuthorNames = "" Then
                    ' The delimiter is decided from sAuthorNames alone and reused for all nine
                    ' strings, which keeps them in step. Example: two named authors give "A|B" in
                    ' each list.
                    sDelim = ""
                Else
                    sDelim = "|"
                End If
                ' Position n in every joined string refers to the same author.
                sAuthorNames &= sDelim & sAuthListName(iAuth)
                sAuthorIDs &= sDelim & sAuthListID(iAuth)
                sAuthorOrcids &= sDelim & sAuthListOrcid(iAuth)
                sAuthorAffilIDs &= sDelim & sAuthListAffilID(iAuth) 'by here we have filled in all the author information fields
                sAuthorFirstNames &= sDelim & sAuthListFirstName(iAuth)
                'Now get the associated affiliation information
                For kAffil = 1 To iAffListCount
                    ' The first affiliation whose ID equals the author's affiliation ID is used;
                    ' later matches are ignored.
                    If sAuthListAffilID(iAuth) = sAffListID(kAffil) Then
                        sAffiliationIDs &= sDelim & sAffListID(kAffil)
                        sAffiliationNames &= sDelim & sAffListName(kAffil)
                        sAffiliationCountries &= sDelim & sAffListCountry(kAffil)
                        Exit For
                    End If
                Next
                'if an affiliation match is not found for this author then kAffil will have incremented past iAffListCount
                If kAffil = iAffListCount + 1 Then
                    ' Unmatched authors get "NA" in all three affiliation lists to keep them
                    ' aligned with the authors. With no affiliations parsed, iAffListCount is 0,
                    ' the inner loop never runs and kAffil stays 1, so every author gets "NA".
                    ' Example: authors with affiliation IDs 1 and 9 and one affiliation with ID 1
                    ' give "1|NA".
                    sAffiliationIDs &= sDelim & "NA"
                    sAffiliationNames &= sDelim & "NA"
                    sAffiliationCountries &= sDelim & "NA"
                End If
            End If


        Next


    End Sub

    ''' <summary>
    ''' Splits the affiliation section into entries, each starting at a "affiliation-url":" key and
    ''' ending at the next one or at the end of the text. For each entry it reads the afid,
    ''' affilname and affiliation-country values into 1-based arrays; index 0 is unused.
    ''' </summary>
    Private Sub GetAffiliationInformationFromJsonSection(ByRef sAffiliationJson As String, ByRef sAffListID() As String, ByRef sAffListName() As String, ByRef sAffListCountry() As String, ByRef iAffListCount As Integer)
        Dim i, iStart, iEnd As Integer
        Dim sList As String
        ' The number of "affiliation-url" occurrences sets the array size, so no array grows
        ' inside the loop.
        i = i_CountMatchingStringsInString(sAffiliationJson, "affiliation-url")
        'Return if no affiliations, set the list sizes, 
        If i < 1 Then Exit Sub
        ' ReDim gives indices 0 to i, so i entries fit from index 1.
        ReDim sAffListID(i)
        ReDim sAffListName(i)  'Set the List Sizes
        ReDim sAffListCountry(i)

        ' The search pattern includes the opening quote of the value so that only key/value
        ' occurrences match.
        iStart = sAffiliationJson.IndexOf(Chr(34) & "affiliation-url" & Chr(34) & ":" & Chr(34))
        ' The loop ends when no key is found (-1) or when the previous chunk ran to the end of the
        ' text (iEnd = Length).
        Do While iStart >= 0 AndAlso iStart < sAffiliationJson.Length
            ' Searching from iStart + 13 skips the key just found, so the next match is the
            ' following entry.
            iEnd = sAffiliationJson.IndexOf(Chr(34) & "affiliation-url" & Chr(34) & ":" & Chr(34), iStart + 13)
            If iEnd < 0 Then iEnd = sAffiliationJson.Length
            ' Each chunk holds one entry's fields, so the lookups below cannot pick up values from
            ' a neighbouring affiliation.
            sList = sAffiliationJson.Substring(iStart, iEnd - iStart)
            iAffListCount += 1
            ' Each value is the text between the quoted key followed by :" and the next double
            ' quote.
            sAffListID(iAffListCount) = s_TextInMiddle(sList, Chr(34) & "afid" & Chr(34) & ":" & Chr(34), Chr(34))
            sAffListName(iAffListCount) = s_TextInMiddle(sList, Chr(34) & "affilname" & Chr(34) & ":" & Chr(34), Chr(34))
            sAffListCountry(iAffListCount) = s_TextInMiddle(sList, Chr(34) & "affiliation-country" & Chr(34) & ":" & Chr(34), Chr(34))
            ' An entry without an afid is discarded by stepping the count back, so the next entry
            ' overwrites its slot.
            If sAffListID(iAffListCount) = "" Then
                iAffListCount -= 1
            End If
            ' The next entry starts where this chunk ended.
            iStart = iEnd
        Loop

    End Sub

    ''' <summary>
    ''' Splits the author section on each "author-url":" key, the same way affiliations are split.
    ''' For each author it reads the ID, ORCID, display name, given name and affiliation ID into
    ''' 1-based arrays sized by the count of "author-url" occurrences. Entries without an authid are
    ''' dropped.
    ''' </summary>
    Private Sub GetAuthorInformationFromJsonSection(ByRef sAuthorJson As String, ByRef sAuthListID() As String, ByRef sAuthListOrcid() As String, ByRef sAuthListName() As String, ByRef sAuthListFirstName() As String, ByRef sAuthListAffilID() As String, ByRef iAuthListCount As Integer)
        Dim i, iAuth, iStart, iEnd As Integer
        'Get the counts for the set maximum
        Dim sList As String
        ' The author-url count caps the number of authors; with none, the arrays are not allocated
        ' and the count stays at its input value.
        i = i_CountMatchingStringsInString(sAuthorJson, "author-url")
        If i < 1 Then Exit Sub
        ReDim sAuthListID(i)
        ReDim sAuthListOrcid(i)
        ReDim sAuthListName(i)  'Set the List Sizes
        ReDim sAuthListFirstName(i)
        ReDim sAuthListAffilID(i)

        ' Each author chunk runs from one author-url key to the next, or to the end of the
        ' section.
        iStart = sAuthorJson.IndexOf(Chr(34) & "author-url" & Chr(34) & ":" & Chr(34))
        Do While iStart >= 0 AndAlso iStart < sAuthorJson.Length
            iEnd = sAuthorJson.IndexOf(Chr(34) & "author-url" & Chr(34) & ":" & Chr(34), iStart + 13)
            If iEnd < 0 Then iEnd = sAuthorJson.Length
            sList = sAuthorJson.Substring(iStart, iEnd - iStart)
            iAuthListCount += 1
            ' The authid value, which is later used as the test for keeping the entry.
            sAuthListID(iAuthListCount) = s_TextInMiddle(sList, Chr(34) & "authid" & Chr(34) & ":" & Chr(34), Chr(34))
            Try
                ' The ORCID lookup is wrapped so that a failure leaves the slot empty instead of
                ' stopping the whole record.
                sAuthListOrcid(iAuthListCount) = s_TextInMiddle(sList, Chr(34) & "orcid" & Chr(34) & ":" & Chr(34), Chr(34))
            Catch ex As Exception
            End Try

            sAuthListName(iAuthListCount) = s_TextInMiddle(sList, Chr(34) & "authname" & Chr(34) & ":" & Chr(34), Chr(34))
            sAuthListFirstName(iAuthListCount) = s_TextInMiddle(sList, Chr(34) & "given-name" & Chr(34) & ":" & Chr(34), Chr(34))
            ' The affiliation ID sits under a "$" key. The spaced form "$" :" is tried first, then
            ' the unspaced form "$":".
            sAuthListAffilID(iAuthListCount) = s_TextInMiddle(sList, chr(34) & "$" & chr(34) & " :" & chr(34), Chr(34))
            ' Empty means the spaced pattern was absent, so the unspaced one is tried.
            If sAuthListAffilID(iAuthListCount) = "" Then
                sAuthListAffilID(iAuthListCount) = s_TextInMiddle(sList, Chr(34) & "$" & Chr(34) & ":" & Chr(34), Chr(34))
            End If
            ' An author without an authid is removed by reusing its slot for the next chunk.
            If sAuthListID(iAuthListCount) = "" Then
                iAuthListCount -= 1
            End If
            iStart = iEnd
        Loop

    End Sub


    ''' <summary>
    ''' Joins every afid, affilname, affiliation-country, authname, authid, "$" and given-name value
    ''' found in the record into "|"-separated strings, with no per-author alignment. The
    ''' affiliation text runs up to "prism:aggregationType" and the author text up to "intid".
    ''' </summary>
    Private Sub GetAuthorInformationForRecord_old(ByRef sRecordJson As String, ByRef sAllAffiliations As String, ByRef sAffiliationIDs As String, ByRef sAffiliationNames As String, ByRef sAffiliationCountries As String, _
     ByRef sAllAuthors As String, ByRef sAuthorNames As String, ByRef sAuthorIDs As String, ByRef sAuthorAffilIDs As String, ByRef sAuthorFirstNames As String)
        'This gets all the author information for a record from the JSON data
        Dim i As Integer

        ' The affiliation text is whatever lies between the "affiliation": key and the text
        ' prism:aggregationType.
        sAllAffiliations = s_TextInMiddle(sRecordJson, chr(34) & "affiliation" & chr(34) & ":", "prism:aggregationType")
        sAffiliationIDs = s_GetAllMatchingJsonFieldsAsCommaList(sAllAffiliations, "afid")
        sAffiliationNames = s_GetAllMatchingJsonFieldsAsCommaList(sAllAffiliations, "affilname")
        sAffiliationCountries = s_GetAllMatchingJsonFieldsAsCommaList(sAllAffiliations, "affiliation-country")
        ' The country list is cut at its first double quote, which drops any text picked up past
        ' the last country value.
        i = sAffiliationCountries.IndexOf("""")
        If i > 0 Then
            Try
                sAffiliationCountries = sAffiliationCountries.Substring(0, i)
            Catch ex As Exception

            End Try
        End If

        ' The author text ends at the first "intid" after the author key.
        sAllAuthors = s_TextInMiddle(sRecordJson, chr(34) & "author" & chr(34) & ":", "intid")
        sAuthorNames = s_GetAllMatchingJsonFieldsAsCommaList(sAllAuthors, "authname")
        sAuthorIDs = s_GetAllMatchingJsonFieldsAsCommaList(sAllAuthors, "authid")
        ' Affiliation IDs under "$" are written with a space before the colon, hence the separate
        ' helper.
        sAuthorAffilIDs = s_GetAllMatchingJsonFieldsAsCommaListSpaceBeforeColon(sAllAuthors, "$")
        sAuthorFirstNames = s_GetAllMatchingJsonFieldsAsCommaList(sAllAuthors, "given-name")


    End Sub

    ''' <summary>
    ''' Number of IDs recorded so far. b_ScopusRecordPreviouslyGot compares it before and after a
    ''' lookup to detect a new ID.
    ''' </summary>
    Private iScopusIDCount As Integer

    ''' <summary>
    ''' Allocated capacity of the three ID arrays. Zero means not yet allocated; it starts at 100000
    ''' and doubles when full.
    ''' </summary>
    Private iScopusIDMax As Integer
    Private sScopusIDs() As String
    Private iScopusIDPos() As Integer
    Private iScopusIDTrie() As Integer
    Private bScopusIDFound As Boolean

    ''' <summary>
    ''' Reports whether sScopusId was already recorded, using the ID arrays shared through
    ''' i_GetTriePositionForString. The result is True when the lookup leaves iScopusIDCount
    ''' unchanged and False when the count moves. Passing "ForgetAllArrays" clears the set instead
    ''' of looking anything up.
    ''' </summary>
    Public Function b_ScopusRecordPreviouslyGot(ByRef sScopusId As String) As Boolean

        Dim iPosition As Integer
        Dim bPosition As Boolean
        Dim iMoved As Integer

        ' The reserved text "ForgetAllArrays" resets the count and reallocates empty arrays,
        ' keeping any enlarged capacity. The function then returns False.
        If sScopusId = "ForgetAllArrays" Then
            iScopusIDCount = 0
            If iScopusIDMax = 0 Then iScopusIDMax = 100000
            ReDim sScopusIDs(iScopusIDMax)
            ReDim iScopusIDPos(iScopusIDMax)
            ReDim iScopusIDTrie(iScopusIDMax)
            Exit Function
        End If

        ' The first call allocates the arrays lazily.
        If iScopusIDMax = 0 Then
            iScopusIDMax = 100000
            ReDim sScopusIDs(iScopusIDMax)
            ReDim iScopusIDPos(iScopusIDMax)
            ReDim iScopusIDTrie(iScopusIDMax)
        End If

        ' Capacity doubles once the count reaches it, e.g. 100000 to 200000, and Preserve keeps
        ' the IDs already stored.
        If iScopusIDCount = iScopusIDMax Then
            iScopusIDMax *= 2
            ReDim Preserve sScopusIDs(iScopusIDMax)
            ReDim Preserve iScopusIDPos(iScopusIDMax)
            ReDim Preserve iScopusIDTrie(iScopusIDMax)
        End If

        ' The count is saved before the lookup so that any change made by the call can be
        ' detected.
        iPosition = iScopusIDCount
        Call i_GetTriePositionForString(sScopusId, sScopusIDs, iScopusIDPos, iScopusIDTrie, iScopusIDCount, bPosition)
        ' An unchanged count means no new entry was added, which is taken to mean the ID was
        ' already present.
        If iScopusIDCount = iPosition Then
            'then this string has already been recorded
            Return (True)
        End If
        Return False
    End Function

    ''' <summary>
    ''' Returns every value of the given key in sJson joined with "|", in order of appearance.
    ''' Example: two "afid" keys with values 1 and 2 give "1|2". No match gives "".
    ''' </summary>
    Public Function s_GetAllMatchingJsonFieldsAsCommaList(ByRef sJson As String, ByRef sJSonName As String) As String

        'This will create a comma separated list of all instances of a specific Json name/value pair
        Dim i As Integer
        Dim sOut As String = ""
        Dim bPrepend As Boolean = False

        ' The key is searched with its surrounding quotes so that longer keys containing the name
        ' do not match.
        i = sJson.IndexOf(chr(34) & sJSonName & chr(34))
        ' The loop runs only while a match lies past index 0.
        Do While i > 0
            If bPrepend Then
                sOut &= "|"
            Else
                bPrepend = True
            End If
            sOut &= s_GetJsonValue(sJson, sJSonName, i, sJson.Length)
            ' Restarting three characters after the match moves past the current key.
            i = sJson.IndexOf(chr(34) & sJSonName & chr(34), i + 3)
        Loop

        Return (sOut)
    End Function


    ''' <summary>
    ''' Same as s_GetAllMatchingJsonFieldsAsCommaList, but each value is read with
    ''' s_GetJsonValueSpaceBeforeColon for keys written with a space before the colon.
    ''' </summary>
    Public Function s_GetAllMatchingJsonFieldsAsCommaListSpaceBeforeColon(ByRef sJson As String, ByRef sJSonName As String) As String

        'This will create a comma separated list of all instances of a specific Json name/value pair
        Dim i As Integer
        Dim sOut As String = ""
        Dim bPrepend As Boolean = False

        i = sJson.IndexOf(chr(34) & sJSonName & chr(34))
        Do While i > 0
            If bPrepend Then
                sOut &= "|"
            Else
                bPrepend = True
            End If
            ' Values are joined with "|" in order of appearance.
            sOut &= s_GetJsonValueSpaceBeforeColon(sJson, sJSonName, i, sJson.Length)
            i = sJson.IndexOf(chr(34) & sJSonName & chr(34), i + 3)
        Loop

        Return (sOut)
    End Function

    ''' <summary>
    ''' Pulls the year out of a date string. Text of four characters or fewer is returned unchanged.
    ''' A dash at index 4 means the year comes first, e.g. "2015-03-01" gives "2015". Otherwise the
    ''' last "/"-separated part before the dash, or of the whole text, is taken.
    ''' </summary>
    Public Function s_GetYearOrScopusYear(ByRef sYearText As String) As String
        Dim i As Integer
        ' Plain years such as "2019", and shorter or empty text, pass through untouched.
        If sYearText.Length <= 4 Then
            Return (sYearText)
        Else
            ' The first dash decides the layout.
            i = sYearText.IndexOf("-")
            ' A dash at index 4 means a year-first date such as "2015-03-01".
            If i = 4 Then
                Return (sYearText.Substring(0, 4))
            ElseIf i > 4 Then
                Dim s As String = sYearText.Substring(0, i)
                Dim j As Integer = s.LastIndexOf("/")
                If j > 0 Then
                    Return (s.Substring(j + 1))
                Else
                    Return (s)
                End If
            Else
                Dim i2 As Integer
                ' With no dash, or a dash before index 4, the part after the last slash is used,
                ' e.g. "12/31/2019" gives "2019". Text without a slash is returned whole.
                i = sYearText.LastIndexOf("/")
                If i > 0 Then
                    Return (sYearText.Substring(i + 1))
                Else
                    Return (sYearText)
                End If
            End If
        End If

    End Function

    ''' <summary>
    ''' Numeric form of s_GetYearOrScopusYear. Val reads the leading number, so "2015" gives 2015
    ''' and non-numeric text gives 0.
    ''' </summary>
    Public Function i_GetYearOrScopusYear(ByRef sYearText As String) As Integer
        Dim i As Integer
        Try
            ' Val's Double result is converted to Integer on assignment; any exception yields 0.
            i = Val(s_GetYearOrScopusYear(sYearText))
        Catch ex As Exception
            i = 0
        End Try
        Return (i)
    End Function

    ''' <summary>
    ''' Writes one row per distinct (optionally truncated) date, sorted, to sSaveFile. Each row
    ''' holds four tab-separated columns for every group number from 1 to iAltmetricSource and every
    ''' entry of iAltmetricCols: geometric mean, lower and upper bounds, and sample size. Only
    ''' values of at least iMinAltmetricCountToUse are used.
    ''' </summary>
    Public Sub CalculateMultipleGeometricMeanTimeSeries(ByRef sSourceFile As String, ByRef iAltmetricCols() As Integer, iJournalCol As Integer, iYearCol As Integer, iTypeCol As Integer, ByRef sArticleType As String, ByVal bSeparatelyByJournal As Boolean, _
                                                        ByVal iMinAltmetricCountToUse As Integer, ByRef sSaveFile As String, ByVal iDayMonthYear As Integer, ByRef frmSearch As Search)

        'This calculates the geometric mean and its confidence interval on a sorted time series,
        'Generalised to deal with multiple Altmetric Sources

        Dim i As Integer
        ' Arrays are sized from the file's line count plus one, which leaves room for every data
        ' row.
        Dim iTimePeriods As Integer = i_CountLinesInFile(sSourceFile, False) + 1 'include a header line

        Dim iSorted As Integer
        ' Column numbers arrive 1-based and are made 0-based; -= +1 simply subtracts one.
        iJournalCol -= +1
        iYearCol -= 1
        iTypeCol -= 1

        frmSearch.Text = sSourceFile
        Application.DoEvents()

        ' iAltmetric is indexed by altmetric column (0-based) and then by paper (1-based).
        Dim iAltmetric(UBound(iAltmetricCols), iTimePeriods), iCitationCount(iTimePeriods) As Integer
        Dim iDeterminedLogPapers, iCountWanted As Integer
        Dim dDate(iTimePeriods) As Date, sJournal(iTimePeriods) As String
        Dim sDataType(UBound(iAltmetricCols)) As String
        Dim iYear(iTimePeriods), iType(iTimePeriods) As Integer
        Dim iAltmetricSource As Integer
        'Read in data from source file
        Call ReadAltmetricDataFullDate(sSourceFile, iAltmetricCols, iJournalCol, iYearCol, iTypeCol, sArticleType, bSeparatelyByJournal, sDataType, iAltmetric, dDate, iCitationCount, iDeterminedLogPapers, sJournal, iYear, iType, iAltmetricSource)

        frmSearch.Text &= " " & iDeterminedLogPapers & " documents with valid dates and publication types read"
        Application.DoEvents()
        'sort dates and remember the order in which they were sorted
        Dim iOrder(iDeterminedLogPapers + 1) As Integer
        ' iOrder starts as the identity so that sorting can reorder indices while the data arrays
        ' stay in place.
        For i = 1 To iDeterminedLogPapers
            iOrder(i) = i
            ' iDayMonthYear 1 groups by month (day set to 1), 2 groups by year (1 January), and
            ' any other value keeps the full date.
            Select Case iDayMonthYear
                Case 1
                    dDate(i) = DateSerial(Year(dDate(i)), Month(dDate(i)), 1)
                Case 2
                    dDate(i) = DateSerial(Year(dDate(i)), 1, 1)
            End Select
        Next
        ' After sorting, iOrder(1..n) lists paper indices in date order.
        Call QuickSortDateViaIndex(dDate, iOrder, 1, iDeterminedLogPapers)

        Dim iPeriodStart, j, iPeriodEnd, iCount As Integer
        iPeriodStart = 1
        ' Reused for every period, group and column; a period never holds more than
        ' iDeterminedLogPapers papers, so it cannot overflow.
        Dim iTheseLogs(iDeterminedLogPapers) As Integer
        Dim OutWrite As New StreamWriter(sSaveFile)
        OutWrite.Write("Date")
        ' Header labels use sJournal(k) as the name of group k, followed by the data type from
        ' sDataType.
        For iSorted = 1 To iAltmetricSource
            For j = 0 To UBound(iAltmetricCols)
                OutWrite.Write(ControlChars.Tab & sJournal(iSorted) & "_" & sDataType(j) & "Geomean" & ControlChars.Tab & sJournal(iSorted) & "_" & sDataType(j) & "_Lower95" & ControlChars.Tab & sJournal(iSorted) & "_" & sDataType(j) & "Upper95" & ControlChars.Tab & sJournal(iSorted) & "_" & sDataType(j) & "SampleSize")
            Next
        Next
        OutWrite.WriteLine()

        Dim dAltGeoMean, dAltLower95, dAltUpper95 As Double
        For i = 1 To iDeterminedLogPapers
            ' A period closes at the last sorted paper or where the next paper's date differs.
            ' OrElse stops iOrder(i + 1) from being read at the final position.
            If i = iDeterminedLogPapers OrElse dDate(iOrder(i)) <> dDate(iOrder(i + 1)) Then
                OutWrite.Write(Format(dDate(iOrder(i)), "d"))
                For iSorted = 1 To iAltmetricSource
                    For j = 0 To UBound(iAltmetricCols)
                        'Step through the Altmetric counts getting only the results that match the count wanted
                        iCount = 0
                        ' Covers only the sorted positions of the current period, from
                        ' iPeriodStart to i.
                        For iPeriodEnd = iPeriodStart To i
                            ' A paper counts for group k when iCitationCount holds k for it and
                            ' its value meets the minimum.
                            If iCitationCount(iOrder(iPeriodEnd)) = iSorted AndAlso iAltmetric(j, iOrder(iPeriodEnd)) >= iMinAltmetricCountToUse Then
                                iCount += 1
                                iTheseLogs(iCount) = iAltmetric(j, iOrder(iPeriodEnd))
                            End If
                        Next
                        ' Zero matches write NA bounds with size 0, and one match writes the raw
                        ' value with NA bounds, since a spread needs at least two values.
                        Select Case iCount
                            Case 0
                                OutWrite.Write(ControlChars.Tab & "NA" & ControlChars.Tab & "NA" & ControlChars.Tab & "NA" & ControlChars.Tab & "0")
                            ' A single value is its own geometric mean.
                            Case 1
                                OutWrite.Write(ControlChars.Tab & iTheseLogs(1) & ControlChars.Tab & "NA" & ControlChars.Tab & "NA" & ControlChars.Tab & "1")
                            Case Else
                                ' The minimum is already applied above, so 0 is passed. The
                                ' selected values sit in positions 1..iCount of iTheseLogs.
                                Call GeometricMeanCI(iTheseLogs, 1, iCount, 0.05, 0, dAltGeoMean, dAltLower95, dAltUpper95, iCountWanted)
                                OutWrite.Write(ControlChars.Tab & Format(dAltGeoMean, "0.000") & ControlChars.Tab & Format(dAltLower95, "0.000") & ControlChars.Tab & Format(dAltUpper95, "0.000") & ControlChars.Tab & iCount)
                        End Select
                    Next
                Next
                OutWrite.WriteLine()
                ' The next period begins just after this date group.
                iPeriodStart = i + 1
            End If
        Next
        OutWrite.Close()
    End Sub


    'Following is taken from PelneRel (which includes the ability to give the mean of only some of the values selected)

    Public Sub CalculateGeometricMeanTimeSeries(ByRef sSourceFile As String, ByVal iCitationCol As Integer, iJournalCol As Integer, iYearCol As Integer, iTypeCol As Integer, ByRef sArticleType As String, ByRef sSaveFile As String, _
                                                ByVal iDayMonthYear As Integer, ByRef frmSearch As Search)

        'This calculates the geometric mean and its confidence interval on a sorted time series

        Dim i As Integer
        ' Writes one row per distinct (optionally truncated) date: the geometric mean of the
        ' citation column over papers sharing that date, its lower and upper bounds, and the
        ' sample size.
        Dim iTimePeriods As Integer = i_CountLinesInFile(sSourceFile, False) + 1 'include a header line

        ' All column numbers change from 1-based to 0-based before the read.
        iCitationCol -= 1
        iJournalCol -= +1
        iYearCol -= 1
        iTypeCol -= 1

        frmSearch.Text = sSourceFile
        Application.DoEvents()

        Dim iCitation(iTimePeriods) As Integer
        Dim iCitationCount(iTimePeriods) As Integer
        Dim iDeterminedLogPapers, iCountWanted As Integer
        Dim dDate(iTimePeriods) As Date
        Dim sDataType(iTimePeriods) As String
        Dim iYear(iTimePeriods), iType(iTimePeriods) As Integer
        Dim iCitationSource As Integer
        'Read in data from source file
        Call ReadCitationDataFullDate(sSourceFile, iCitationCol, iJournalCol, iYearCol, iTypeCol, sArticleType, iCitation, dDate, iCitationCount, iDeterminedLogPapers, sDataType, iYear, iType, iCitationSource)

        'sort dates and remember the order in which they were sorted
        Dim iOrder(iDeterminedLogPapers + 1) As Integer
        For i = 1 To iDeterminedLogPapers
            iOrder(i) = i
            ' Same truncation codes as the multi-source version: 1 means month, 2 means year.
            Select Case iDayMonthYear
                Case 1
                    dDate(i) = DateSerial(Year(dDate(i)), Month(dDate(i)), 1)
                Case 2
                    dDate(i) = DateSerial(Year(dDate(i)), 1, 1)
            End Select
        Next
        ' Sorts the indices in iOrder by date without moving the data arrays.
        Call QuickSortDateViaIndex(dDate, iOrder, 1, iDeterminedLogPapers)

        Dim iPeriodStart, j, iPeriodEnd, iCount As Integer
        iPeriodStart = 1
        Dim OutWrite As New StreamWriter(sSaveFile)
        OutWrite.WriteLine("Date" & ControlChars.Tab & "Geomean" & ControlChars.Tab & "Lower95" & ControlChars.Tab & "Upper95" & ControlChars.Tab & "SampleSize")

        Dim dAltGeoMean, dAltLower95, dAltUpper95 As Double
        For i = 1 To iDeterminedLogPapers
            ' A new date group ends here. Example: sorted dates A, A, B give periods 1..2 (size 2)
            ' and 3..3 (size 1).
            If i = iDeterminedLogPapers OrElse dDate(iOrder(i)) <> dDate(iOrder(i + 1)) Then
                ' A single paper is written raw with NA bounds and size 1.
                If iPeriodStart = i Then
                    OutWrite.WriteLine(Format(dDate(iOrder(i)), "d") & ControlChars.Tab & iCitation(iOrder(i)) & ControlChars.Tab & "NA" & ControlChars.Tab & "NA" & ControlChars.Tab & "1")
                Else
                    ' The indexed variant reads iCitation through iOrder over the sorted positions
                    ' iPeriodStart..i.
                    Call GeometricMeanCIIndexed(iCitation, iOrder, iPeriodStart, i, 0.05, dAltGeoMean, dAltLower95, dAltUpper95)
                    OutWrite.WriteLine(Format(dDate(iOrder(i)), "d") & ControlChars.Tab & Format(dAltGeoMean, "0.000") & ControlChars.Tab & Format(dAltLower95, "0.000") & ControlChars.Tab & Format(dAltUpper95, "0.000") & ControlChars.Tab & Format(i - iPeriodStart + 1, ""))
                End If
                ' Moves the start of the next period just past this one.
                iPeriodStart = i + 1
            End If
        Next
        OutWrite.Close()
    End Sub

    ''' <summary>
    ''' Like GeometricMeanCI, but without the +1 offset. The mean and bounds are the exponential of
    ''' the mean of Log(value) plus or minus the scaled standard error. It keeps values that meet
    ''' iMinValue and whose iSelectValues entry equals iSelectValue.
    ''' </summary>
    Public Sub GeometricMeanCISelectedOffset0(ByRef iCount() As Integer, ByRef iSelectValues() As Integer, ByRef iSelectValue As Integer, ByVal iFirst As Integer, ByVal iLast As Integer, ByRef fAlpha As Double, ByRef iMinValue As Integer, ByRef fGeoMean As Double, ByRef fLower95 As Double, ByRef fUpper95 As Double, ByRef iValidCount As Integer)
        'geometric mean and 95% confidence intervals calculated for values iFirst to iLast inclusive
        'only uses values greater than or equal to iMinValue and only for values where corresponding iSelectValues = iSelectValue
        Dim iDim As Integer = iLast - iFirst + 1
        Dim iArraySize As Integer = -1
        Dim i As Integer
        Dim dArray() As Double
        ' One slot per candidate value is enough because at most iDim values are kept.
        ReDim dArray(iDim)
        Dim iSize As Integer = iLast - iFirst + 1
        For i = 0 To iDim - 1
            'see if this satisfies the initial restrictions
            If iCount(iFirst + i) >= iMinValue Then
                ' The selector array is read at the loop offset i.
                If iSelectValues(i) = iSelectValue Then
                    iArraySize += 1
                    ' Logs of kept values are packed from index 0 upward.
                    dArray(iArraySize) = Log(iCount(iFirst + i))
                End If
            End If
        Next
        Dim fMean, fSD As Double

        ' No kept values set all three outputs to 0.
        iValidCount = iArraySize + 1
        If iValidCount < 1 Then
            fGeoMean = 0
            fLower95 = 0
            fUpper95 = 0
        Else
            fMean = f_SampleMean(dArray, 0, iArraySize)
            fSD = f_SampleStandardDeviation(dArray, fMean, 0, iArraySize)
            fGeoMean = Exp(fMean)
            ' Bounds are Exp(mean ± t·sd/√n), where t comes from f_TTabulated with n - 1 and
            ' fAlpha.
            fLower95 = Exp(fMean - f_TTabulated(iValidCount - 1, fAlpha) * fSD / Sqrt(iValidCount))
            fUpper95 = Exp(fMean + f_TTabulated(iValidCount - 1, fAlpha) * fSD / Sqrt(iValidCount))
        End If
    End Sub

    ''' <summary>
    ''' Computes a geometric mean with the log(1 + x) offset so that zero counts can be used. Values
    ''' iFirst..iLast that are at least iMinValue are logged, averaged, and transformed back with 1
    ''' subtracted. The interval is the mean of the logs plus or minus f_TTabulated(n - 1, fAlpha)
    ''' times sd/√n, each end transformed back the same way.
    ''' </summary>
    Public Sub GeometricMeanCI(ByRef iCount() As Integer, ByVal iFirst As Integer, _
                                ByVal iLast As Integer, ByRef fAlpha As Double, ByRef iMinValue As Integer, _
                                ByRef fGeoMean As Double, ByRef fLower95 As Double, ByRef fUpper95 As Double, _
                                ByRef iValidCount As Integer)
        'geometric mean and 95% confidence intervals calculated for values iFirst to iLast inclusive
        'only uses values greater than or equal to iMinValue
        Dim iDim As Integer = iLast - iFirst + 1
        Dim iArraySize As Integer = -1
        Dim i As Integer
        Dim dArray() As Double
        ReDim dArray(iDim)
        Dim iSize As Integer = iLast - iFirst + 1
        ' The loop offset i maps to array index iFirst + i.
        For i = 0 To iDim - 1
            'see if this satisfies the initial restrictions
            If iCount(iFirst + i) >= iMinValue Then
                iArraySize += 1
                ' Example: counts 0, 1 and 3 give logs of 1, 2 and 4, whose mean is ln 2, so the
                ' geometric mean is 2 - 1 = 1.
                dArray(iArraySize) = Log(1 + iCount(iFirst + i))
            End If
        Next
        Dim fMean, fSD As Double

        ' With no values kept, the mean and both bounds are 0.
        iValidCount = iArraySize + 1
        If iValidCount < 1 Then
            fGeoMean = 0
            fLower95 = 0
            fUpper95 = 0
        Else
            fMean = f_SampleMean(dArray, 0, iArraySize)
            fSD = f_SampleStandardDeviation(dArray, fMean, 0, iArraySize)
            ' Subtracting 1 undoes the +1 added before taking logs.
            fGeoMean = Exp(fMean) - 1
            ' The interval is symmetric in log space but not after transforming back, so the upper
            ' gap is wider.
            fLower95 = Exp(fMean - f_TTabulated(iValidCount - 1, fAlpha) * fSD / Sqrt(iValidCount)) - 1
            fUpper95 = Exp(fMean + f_TTabulated(iValidCount - 1, fAlpha) * fSD / Sqrt(iValidCount)) - 1
        End If
    End Sub

    ''' <summary>
    ''' Int64 version of GeometricMeanCI, with the same log(1 + x) offset, filtering and interval.
    ''' iMinValue is passed by value here.
    ''' </summary>
    Public Sub GeometricMeanCI64(ByRef iCount() As Int64, ByVal iFirst As Integer, _
                                ByVal iLast As Integer, ByRef fAlpha As Double, ByVal iMinValue As Int64, _
                                ByRef fGeoMean As Double, ByRef fLower95 As Double, ByRef fUpper95 As Double, _
                                ByRef iValidCount As Integer)
        'geometric mean and 95% confidence intervals calculated for values iFirst to iLast inclusive
        'only uses values greater than or equal to iMinValue
        Dim iDim As Integer = iLast - iFirst + 1
        Dim iArraySize As Integer = -1
        Dim i As Integer
        Dim dArray() As Double
        ReDim dArray(iDim)
        Dim iSize As Integer = iLast - iFirst + 1
        For i = 0 To iDim - 1
            'see if this satisfies the initial restrictions
            If iCount(iFirst + i) >= iMinValue Then
                iArraySize += 1
                ' The Int64 count is widened for Log, and the +1 lets zero counts be included.
                dArray(iArraySize) = Log(1 + iCount(iFirst + i))
            End If
        Next
        Dim fMean, fSD As Double

        iValidCount = iArraySize + 1
        If iValidCount < 1 Then
            fGeoMean = 0
            fLower95 = 0
            fUpper95 = 0
        Else
            fMean = f_SampleMean(dArray, 0, iArraySize)
            fSD = f_SampleStandardDeviation(dArray, fMean, 0, iArraySize)
            fGeoMean = Exp(fMean) - 1
            fLower95 = Exp(fMean - f_TTabulated(iValidCount - 1, fAlpha) * fSD / Sqrt(iValidCount)) - 1
            fUpper95 = Exp(fMean + f_TTabulated(iValidCount - 1, fAlpha) * fSD / Sqrt(iValidCount)) - 1
        End If
    End Sub

End Module
