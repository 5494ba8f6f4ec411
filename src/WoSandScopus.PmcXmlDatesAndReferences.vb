' Turns PubMed Central article XML, held as one string, into tab-separated rows written to a
' caller-owned StreamWriter. Most row writers first call PmcExtractMetaData and then go on only if
' b_ItemInArrayOrArrayIsEmpty accepts the article type against sTypesToProcess. Each Header
' routine writes the column names that its matching row writer fills, so a caller writes the
' header once and then one call per file. Reference lists are read by slicing the text between
' each "<ref id=" and its "</ref>" into parallel arrays that start at index 1 and double in size
' as needed. The Clean helpers turn numeric character entities into plain characters before
' output.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports System
Imports System.IO
Imports Microsoft.VisualBasic
Imports System.String

Partial Module WoSandScopus

    ''' <summary>
    ''' Writes one row per article: identifying metadata, then a 0/1 flag for each search string
    ''' showing whether it occurs in the region chosen by iWhereToSearch. Accepted modes are 0 (raw
    ''' body), 1 (whole XML), 2 (reference list), 3 (tag-stripped body) and 4 (tag-stripped,
    ''' lower-cased body). Nothing is written for articles whose type is filtered out or whose
    ''' region cannot be found.
    ''' </summary>
    Private Sub PmcCountFrequencyOfTextsInArticleBodiesFromXmlFile(ByRef sXML As String, ByRef sFile As String, ByRef sSearchStrings As String(), ByRef sTypesToProcess As String(), _
                                                                     ByVal iWhereToSearch As Integer, ByRef swOut As StreamWriter)
        Dim iFound As Integer
        ' One slot per search string, left at 0 unless that string is found; a hit sets the slot
        ' to 1 rather than counting occurrences.
        Dim iSearchStringsFound(UBound(sSearchStrings)) As Integer
        Dim indexOfBackgroundStart As Integer, iStartIntPos As Integer, iEndIntPos As Integer, iPos As Integer
        Dim sYear As String, sVol As String, sDoi As String, sPmcID As String, sArticleTitle As String, sBackground As String
        Dim sTypeFound As String

        PmcExtractMetaData(sXML, sVol, sArticleTitle, sYear, sPmcID, sDoi, sTypeFound)

        If b_ItemInArrayOrArrayIsEmpty(sTypeFound, sTypesToProcess) Then
            Select Case iWhereToSearch
                Case 0, 3, 4 ' Search articlebody (0) or header and articlebody (3) or lower-case articlebody (4)
                    ' A body tag with attributes is tried second. For either form, adding 5 leaves
                    ' the start on the character after "<body", so the slice begins with ">" or a
                    ' space.
                    indexOfBackgroundStart = sXML.IndexOf("<body>")
                    If indexOfBackgroundStart < 0 Then indexOfBackgroundStart = sXML.IndexOf("<body ")
                    If indexOfBackgroundStart < 0 Then Exit Sub ' no background found
                    indexOfBackgroundStart += 5
                    iEndIntPos = sXML.IndexOf("</body>", indexOfBackgroundStart)
                    If iEndIntPos < 0 Then Exit Sub ' no background ending found
                    sBackground = sXML.Substring(indexOfBackgroundStart, iEndIntPos - indexOfBackgroundStart)
                    If iWhereToSearch = 0 Then ' do not need to clean
                        ' The raw body is searched from offset 5, and a match counts only if it
                        ' begins before the last 5 characters. This leaves a little margin at each
                        ' end of the slice.
                        iStartIntPos = Math.Min(5, sBackground.Length) : iEndIntPos = sBackground.Length - 5
                    Else ' in cases 3 and 4 we will need to clean HTML tags and probably convert to lower case:
                        sBackground = s_StripTagsFromHTML(sBackground)
                        ' After tag stripping, the whole cleaned text is searchable. In mode 4
                        ' only the text is lower-cased, so search strings must already be lower
                        ' case to match.
                        iStartIntPos = 0 : iEndIntPos = sBackground.Length - 1
                        If iWhereToSearch = 4 Then sBackground = sBackground.ToLower
                    End If
                Case 1
                    ' The whole document is searched from index 1. A document shorter than 100
                    ' characters produces no row at all.
                    iStartIntPos = 1 : iEndIntPos = sXML.Length
                    If iEndIntPos < 100 Then Exit Sub
                    sBackground = sXML
                Case 2
                    iStartIntPos = sXML.IndexOf("<ref-list") ' do not use ">", as there are many places in XML where "<ref-list></ref-list>" is the ref-list end tag
                    If iStartIntPos < 0 Then iStartIntPos = sXML.IndexOf("<body ")
                    If iStartIntPos < 0 Then Exit Sub 'No reference list found
                    ' Here sBackground stays the full XML, so iStartIntPos and iEndIntPos are
                    ' absolute positions bounding the reference list rather than offsets into a
                    ' slice.
                    iStartIntPos += 5
                    iEndIntPos = sXML.IndexOf("</ref-list>", iStartIntPos)
                    If iEndIntPos < 0 Then Exit Sub ' no end of reference list found
                    sBackground = sXML
            End Select
            For iFound = 0 To UBound(sSearchStrings)
                ' IndexOf returns the start position for an empty search string, so an empty entry
                ' counts as found whenever the search range is non-empty.
                iPos = sBackground.IndexOf(sSearchStrings(iFound), iStartIntPos)
                If iPos >= 0 And iPos < iEndIntPos Then iSearchStringsFound(iFound) = 1 ' ++ or =1
            Next iFound

            ' Columns are file name without extension, final folder, sVol, title, year, PMC id,
            ' DOI and type, followed by one flag per search string in the order of sSearchStrings.
            swOut.Write(s_ChopFileNameExtension(s_FileNameOfFile(sFile)) + vbTab + s_FolderFinalOfFile(sFile) + vbTab + sVol + vbTab + sArticleTitle + vbTab +
            sYear + vbTab + sPmcID + vbTab + sDoi + vbTab + sTypeFound)
            For iFound = 0 To UBound(sSearchStrings)
                swOut.Write(vbTab & iSearchStringsFound(iFound))
            Next iFound
            swOut.WriteLine()
        End If
    End Sub
    ''' <summary>
    ''' Column names here must stay in the same order as the fields joined in
    ''' PmcPubDatesFromXmlFile; the Journal column receives sVol.
    ''' </summary>
    Private Sub PmcPubDatesFromXmlFileHeader(ByRef swOut As StreamWriter)
        swOut.WriteLine("PmcID" & vbTab & "Doi" & vbTab & "Title" & vbTab & "Journal" & vbTab & "Year" & vbTab & "Type" & vbTab & "Received" & vbTab & "RevReceived" & vbTab & _
        "Accepted" & vbTab & "ElecPublished" & vbTab & "PrintPublished" & vbTab & "PmcPublished")
    End Sub
    ''' <summary>
    ''' Writes one row of submission and publication dates for an article whose type passes the
    ''' filter. Each date is formatted by s_XMLDate.
    ''' </summary>
    Private Sub PmcPubDatesFromXmlFile(ByRef sXML As String, ByRef sTypesToProcess As String(), ByRef swOut As StreamWriter)
        Dim sArchiveDateString As String
        Dim sYear As String, sVol As String, sDoi As String, sPmcID As String, sArticleTitle As String, sType As String
        Dim sHistory As String, sReceived As String, sRev_received As String, sAccepted As String, sElecPub As String, sPrintPub As String, sPmcRelease As String

        PmcExtractMetaData(sXML, sVol, sArticleTitle, sYear, sPmcID, sDoi, sType)
        If Not b_ItemInArrayOrArrayIsEmpty(sType, sTypesToProcess) Then Exit Sub

        sHistory = s_TextInMiddle(sXML, "<history>", "</history>")
        ' Received, revised and accepted dates come only from inside the history block. Without
        ' one they stay Nothing, which joins into the row as empty fields.
        If sHistory <> "" Then
            sArchiveDateString = s_TextInMiddle(sHistory, "<date date-type=" & VB.ChrW(34) & "received" & VB.ChrW(34) & ">", "</date>")
            sReceived = s_XMLDate(sArchiveDateString)
            sArchiveDateString = s_TextInMiddle(sHistory, "<date date-type=" & VB.ChrW(34) & "rev-recd" & VB.ChrW(34) & ">", "</date>")
            sRev_received = s_XMLDate(sArchiveDateString)
            sArchiveDateString = s_TextInMiddle(sHistory, "<date date-type=" & VB.ChrW(34) & "accepted" & VB.ChrW(34) & ">", "</date>")
            sAccepted = s_XMLDate(sArchiveDateString)
        End If
        ' Publication dates are searched across the whole document. The opening tag must match
        ' exactly, with this one attribute in double quotes, or the field comes out empty.
        sArchiveDateString = s_TextInMiddle(sXML, "<pub-date pub-type=" & VB.ChrW(34) & "epub" & VB.ChrW(34) & ">", "</pub-date>")
        sElecPub = s_XMLDate(sArchiveDateString)
        sArchiveDateString = s_TextInMiddle(sXML, "<pub-date pub-type=" & VB.ChrW(34) & "ppub" & VB.ChrW(34) & ">", "</pub-date>")
        sPrintPub = s_XMLDate(sArchiveDateString)
        sArchiveDateString = s_TextInMiddle(sXML, "<pub-date pub-type=" & VB.ChrW(34) & "pmc-release" & VB.ChrW(34) & ">", "</pub-date>")
        sPmcRelease = s_XMLDate(sArchiveDateString)

        swOut.WriteLine(sPmcID & vbTab & sDoi & vbTab & sArticleTitle & vbTab & sVol & vbTab & sYear & vbTab & sType & vbTab & _
                        sReceived & vbTab & sRev_received & vbTab & sAccepted & vbTab & sElecPub & vbTab & sPrintPub & vbTab & sPmcRelease)

    End Sub
    ''' <summary>
    ''' Builds "day/month/year" from the day, month and year child elements of a date fragment. With
    ''' day D, month M and year Y, the result is "D/M/Y". When both day and month are empty, only Y
    ''' is returned. When just one of them is empty, its place stays blank, as in "/M/Y". Values are
    ''' not padded or validated.
    ''' </summary>
    Public Function s_XMLDate(ByRef sDateInXml As String) As String
        Dim sDay As String, sMonth As String, sYear As String


        If sDateInXml Is Nothing Then Return ""
        ' Nothing and fragments under 10 characters give an empty date; even a bare year element
        ' is longer than that.
        If sDateInXml.Length < 10 Then Return ""
        sDay = s_TextInMiddle(sDateInXml, "<day>", "</day>")
        sMonth = s_TextInMiddle(sDateInXml, "<month>", "</month>")
        sYear = s_TextInMiddle(sDateInXml, "<year>", "</year>")
        If sDay = "" And sMonth = "" Then Return sYear Else Return sDay + "/" + sMonth + "/" + sYear
    End Function
    ''' <summary>
    ''' Column order must match the row joined in PmcExtractReferencesFromXmlFile.
    ''' </summary>
    Private Sub PmcExtractReferencesFromXmlFileHeader(ByRef swOut As StreamWriter)
        swOut.WriteLine("SourcePMID" & vbTab & "SourceDoi" & vbTab & "RefPmiD" & vbTab & "RefDoi" & vbTab & "RefYear" & vbTab & "RefSource" & vbTab & "RefType" & vbTab & "RefTitle")
    End Sub
    ''' <summary>
    ''' Writes one row per cited reference, each prefixed with the citing article's PMC id and DOI.
    ''' This happens only when the article type passes the filter.
    ''' </summary>
    Private Sub PmcExtractReferencesFromXmlFile(ByRef sXML As String, ByRef sTypesToProcess As String(), ByRef swOut As StreamWriter)
        Dim iRefMax As Integer = 200, iPos As Integer
        ' Upper bound 200 gives 201 slots per array. The reference parser grows them itself, and
        ' because the arrays and iRefMax are passed ByRef, the enlarged arrays replace these
        ' locals.
        Dim sRefInternalID(iRefMax), sRefDoi(iRefMax), sRefPmcID(iRefMax), sRefSource(iRefMax), sRefTitle(iRefMax), sRefYear(iRefMax), sRefType(iRefMax) As String
        Dim iRefCount As Integer
        Dim sYear As String, sVol As String, sDoi As String, sPmcID As String, sArticleTitle As String, sType As String

        PmcExtractMetaData(sXML, sVol, sArticleTitle, sYear, sPmcID, sDoi, sType)
        If b_ItemInArrayOrArrayIsEmpty(sType, sTypesToProcess) Then
            PmcExtractReferencesFromReferenceList(sXML, sRefInternalID, sRefDoi, sRefPmcID, sRefSource, sRefTitle, sRefYear, sRefType, iRefCount, iRefMax)
            ' Index 0 is never filled, since the parser increments iRefCount before storing, so
            ' rows run from 1 to iRefCount.
            For iPos = 1 To iRefCount
                swOut.WriteLine(sPmcID & vbTab & sDoi & vbTab & sRefPmcID(iPos) & vbTab & sRefDoi(iPos) & vbTab & sRefYear(iPos) & vbTab & sRefSource(iPos) & vbTab & sRefType(iPos) & vbTab & sRefTitle(iPos))
            Next iPos
        End If

    End Sub
    ''' <summary>
    ''' Fills the parallel arrays with one entry per "&lt;ref id=" element, starting after the
    ''' caller's current iRefCount. On entry every array must have an upper bound of at least
    ''' iRefMax. Each field is read only between the current reference's start and its
    ''' "&lt;/ref&gt;".
    ''' </summary>
    Private Sub PmcExtractReferencesFromReferenceList(ByRef sPmcXML As String, ByRef sRefInternalID As String(), _
            ByRef sRefDoi As String(), ByRef sRefPmcID As String(), ByRef sRefSource As String(), ByRef sRefTitle As String(), _
            ByRef sRefYear As String(), ByRef sRefType As String(), ByRef iRefCount As Integer, ByRef iRefMax As Integer)
        Dim iPosStartOfRef As Integer, iPosEndOfRef As Integer, iPosInternalPartOfRef As Integer

        iPosStartOfRef = sPmcXML.IndexOf("<ref id=")
        ' The loop ends when no further reference is found. A reference starting at index 0 would
        ' also stop it, which cannot happen in a document with a header before the list.
        While iPosStartOfRef > 0
            iPosEndOfRef = sPmcXML.IndexOf("</ref>", iPosStartOfRef + 5)
            ' A reference without a closing tag stops parsing; entries already counted are kept.
            If iPosEndOfRef < 0 Then Exit Sub
            iRefCount += 1
            ' Growth happens when the count reaches the bound, and index iRefMax is still a valid
            ' slot. For example, the 200th reference triggers resizing to 400 before it is stored.
            If iRefCount = iRefMax Then
                iRefMax *= 2
                ReDim Preserve sRefInternalID(iRefMax), sRefDoi(iRefMax), sRefPmcID(iRefMax), sRefSource(iRefMax), sRefTitle(iRefMax), sRefYear(iRefMax), sRefType(iRefMax)
            End If
            sRefInternalID(iRefCount) = s_TextInMiddle(sPmcXML, "ref id=" + VB.ChrW(34), VB.ChrW(34), iPosStartOfRef, iPosEndOfRef)
            sRefDoi(iRefCount) = s_TextInMiddle(sPmcXML, "<pub-id pub-id-type=" & VB.ChrW(34) & "doi" & VB.ChrW(34) & ">", "</pub-id>", iPosStartOfRef, iPosEndOfRef)
            CleanDoiFromHTMLCodes(sRefDoi(iRefCount))
            sRefPmcID(iRefCount) = s_TextInMiddle(sPmcXML, "<pub-id pub-id-type=" & VB.ChrW(34) & "pmcid" & VB.ChrW(34) & ">", "</pub-id>", iPosStartOfRef, iPosEndOfRef)
            ' The type comes from element-citation when present, otherwise from mixed-citation.
            sRefType(iRefCount) = s_TextInMiddle(sPmcXML, "<element-citation publication-type=" & VB.ChrW(34), VB.ChrW(34), iPosStartOfRef, iPosEndOfRef)

            If sRefType(iRefCount) = "" Then sRefType(iRefCount) = s_TextInMiddle(sPmcXML, "<mixed-citation publication-type=" & VB.ChrW(34), VB.ChrW(34), iPosStartOfRef, iPosEndOfRef)
            sRefSource(iRefCount) = s_TextInMiddle(sPmcXML, "<source>", "</source>", iPosStartOfRef, iPosEndOfRef)
            sRefTitle(iRefCount) = s_TextInMiddle(sPmcXML, "<article-title>", "</article-title>", iPosStartOfRef, iPosEndOfRef)
            sRefYear(iRefCount) = s_TextInMiddle(sPmcXML, "<year>", "</year>", iPosStartOfRef, iPosEndOfRef)
            ' Free-form "other" citations often lack structured fields. The title falls back to
            ' the text right after the mixed-citation opening tag, up to the next tag. The source
            ' falls back to the first href value.
            If sRefType(iRefCount) = "other" Then
                If sRefTitle(iRefCount) = "" Then sRefTitle(iRefCount) = s_TextInMiddle(sPmcXML, "<mixed-citation publication-type=" & VB.ChrW(34) & "other" & VB.ChrW(34) & ">", "<", iPosStartOfRef, iPosEndOfRef)
                If sRefSource(iRefCount) = "" Then sRefSource(iRefCount) = s_TextInMiddle(sPmcXML, "href=" & VB.ChrW(34), VB.ChrW(34), iPosStartOfRef, iPosEndOfRef)
            ElseIf sRefType(iRefCount) = "book" Then
                ' Book sources written as "Chapter In: Book" are split in two. The part before "
                ' In: " becomes the title and the part after it, skipping 5 characters, becomes
                ' the source. A match at position 0 is ignored.
                iPosInternalPartOfRef = sRefSource(iRefCount).IndexOf(" In: ")
                If iPosInternalPartOfRef > 0 Then
                    sRefTitle(iRefCount) = sRefSource(iRefCount).Substring(0, iPosInternalPartOfRef)
                    sRefSource(iRefCount) = sRefSource(iRefCount).Substring(iPosInternalPartOfRef + 5)
                End If
            End If

            ' Only source, title, year and PMC id pass through this cleaner; the internal id, DOI
            ' and type are stored as extracted.
            twitter.CleanShortTextFromTabCrLf(sRefSource(iRefCount))
            twitter.CleanShortTextFromTabCrLf(sRefTitle(iRefCount))
            twitter.CleanShortTextFromTabCrLf(sRefYear(iRefCount))
            twitter.CleanShortTextFromTabCrLf(sRefPmcID(iRefCount))
            ' The next search resumes just past the current closing tag, so references are visited
            ' in document order without overlap.
            iPosStartOfRef = sPmcXML.IndexOf("<ref id=", iPosEndOfRef + 4)
        End While
    End Sub
    ''' <summary>
    ''' Extends PmcExtractReferencesFromReferenceList with the first two author surnames, volume,
    ''' issue and page range for each reference. All thirteen arrays follow the same 1-based
    ''' indexing and doubling rule, so each must have an upper bound of at least iRefMax on entry.
    ''' </summary>
    Private Sub PmcExtractReferencesFromReferenceListExtended(ByRef sPmcXML As String, ByRef sRefInternalID As String(), _
            ByRef sRefDoi As String(), ByRef sRefPmcID As String(), ByRef sRefSource As String(), ByRef sRefTitle As String(), _
            ByRef sRefYear As String(), ByRef sRefType As String(), ByRef sAuthor1Surname As String(), ByRef sAuthor2Surname As String(), _
            ByRef sVol As String(), ByRef sIssue As String(), ByRef sFirstPage As String(), ByRef sLastPage As String(), _
            ByRef iRefCount As Integer, ByRef iRefMax As Integer)

        Dim iPosStartPersonGroup As Integer, iPosEndPersonGroup As Integer, iPosStartAuthorSurname As Integer
        Dim iPosInternalPartOfRef As Integer
        Dim iPosStartOfRef As Integer, iPosEndOfRef As Integer

        iPosStartOfRef = sPmcXML.IndexOf("<ref id=")
        While iPosStartOfRef > 0
            iPosEndOfRef = sPmcXML.IndexOf("</ref>", iPosStartOfRef + 5)
            If iPosEndOfRef < 0 Then Exit Sub
            iRefCount += 1
            If iRefCount = iRefMax Then
                iRefMax *= 2
                ReDim Preserve sRefInternalID(iRefMax), sRefDoi(iRefMax), sRefPmcID(iRefMax), sRefSource(iRefMax), sRefTitle(iRefMax), sRefYear(iRefMax), sRefType(iRefMax)
                ReDim Preserve sAuthor1Surname(iRefMax), sAuthor2Surname(iRefMax), sVol(iRefMax), sIssue(iRefMax), sFirstPage(iRefMax), sLastPage(iRefMax)
            End If

            sRefInternalID(iRefCount) = s_TextInMiddle(sPmcXML, "ref id=" + VB.ChrW(34), VB.ChrW(34), iPosStartOfRef, iPosEndOfRef)
            sRefDoi(iRefCount) = s_TextInMiddle(sPmcXML, "<pub-id pub-id-type=" & VB.ChrW(34) & "doi" & VB.ChrW(34) & ">", "</pub-id>", iPosStartOfRef, iPosEndOfRef)
            CleanDoiFromHTMLCodes(sRefDoi(iRefCount))
            sRefPmcID(iRefCount) = s_TextInMiddle(sPmcXML, "<pub-id pub-id-type=" & VB.ChrW(34) & "pmcid" & VB.ChrW(34) & ">", "</pub-id>", iPosStartOfRef, iPosEndOfRef)
            sRefType(iRefCount) = s_TextInMiddle(sPmcXML, "<element-citation publication-type=" & VB.ChrW(34), VB.ChrW(34), iPosStartOfRef, iPosEndOfRef)

            If sRefType(iRefCount) = "" Then sRefType(iRefCount) = s_TextInMiddle(sPmcXML, "<mixed-citation publication-type=" & VB.ChrW(34), VB.ChrW(34), iPosStartOfRef, iPosEndOfRef)
            sRefSource(iRefCount) = s_TextInMiddle(sPmcXML, "<source>", "</source>", iPosStartOfRef, iPosEndOfRef)
            sRefTitle(iRefCount) = s_TextInMiddle(sPmcXML, "<article-title>", "</article-title>", iPosStartOfRef, iPosEndOfRef)
            ' Entity decoding is applied to the title only when one was found. Fallback titles
            ' from "other" citations stay undecoded.
            If sRefTitle(iRefCount) <> "" Then CleanTitleFromHTMLCodes(sRefTitle(iRefCount))
            sRefYear(iRefCount) = s_TextInMiddle(sPmcXML, "<year>", "</year>", iPosStartOfRef, iPosEndOfRef)
            If sRefType(iRefCount) = "other" Then
                If sRefTitle(iRefCount) = "" Then sRefTitle(iRefCount) = s_TextInMiddle(sPmcXML, "<mixed-citation publication-type=" & VB.ChrW(34) & "other" & VB.ChrW(34) & ">", "<", iPosStartOfRef, iPosEndOfRef)
                If sRefSource(iRefCount) = "" Then sRefSource(iRefCount) = s_TextInMiddle(sPmcXML, "href=" & VB.ChrW(34), VB.ChrW(34), iPosStartOfRef, iPosEndOfRef)
            ElseIf sRefType(iRefCount) = "book" Then
                iPosInternalPartOfRef = sRefSource(iRefCount).IndexOf(" In: ")
                If iPosInternalPartOfRef > 0 Then
                    sRefTitle(iRefCount) = sRefSource(iRefCount).Substring(0, iPosInternalPartOfRef)
                    sRefSource(iRefCount) = sRefSource(iRefCount).Substring(iPosInternalPartOfRef + 5)
                End If
            End If

            twitter.CleanShortTextFromTabCrLf(sRefSource(iRefCount))
            ' Journal names also lose their periods and tags here, so differently punctuated
            ' abbreviations of the same journal compare equal.
            PmcCleanJournalName(sRefSource(iRefCount))
            twitter.CleanShortTextFromTabCrLf(sRefTitle(iRefCount))
            twitter.CleanShortTextFromTabCrLf(sRefYear(iRefCount))
            twitter.CleanShortTextFromTabCrLf(sRefPmcID(iRefCount))

            sVol(iRefCount) = s_TextInMiddle(sPmcXML, "<volume>", "</volume>", iPosStartOfRef, iPosEndOfRef)
            twitter.CleanShortTextFromTabCrLf(sVol(iRefCount))
            sIssue(iRefCount) = s_TextInMiddle(sPmcXML, "<issue>", "</issue>", iPosStartOfRef, iPosEndOfRef)
            twitter.CleanShortTextFromTabCrLf(sIssue(iRefCount))
            PmcCleanJournalIssue(sIssue(iRefCount))
            sFirstPage(iRefCount) = s_TextInMiddle(sPmcXML, "<fpage>", "</fpage>", iPosStartOfRef, iPosEndOfRef)
            twitter.CleanShortTextFromTabCrLf(sFirstPage(iRefCount))
            sLastPage(iRefCount) = s_TextInMiddle(sPmcXML, "<lpage>", "</lpage>", iPosStartOfRef, iPosEndOfRef)
            twitter.CleanShortTextFromTabCrLf(sLastPage(iRefCount))

            ' The author group must open and close inside the current reference; otherwise both
            ' surnames are left unset.
            iPosStartPersonGroup = sPmcXML.IndexOf("<person-group person-group-type=" & VB.ChrW(34) & "author" & VB.ChrW(34) & ">", iPosStartOfRef)
            If iPosStartPersonGroup > 0 And iPosStartPersonGroup < iPosEndOfRef Then
                iPosEndPersonGroup = sPmcXML.IndexOf("</person-group>", iPosStartPersonGroup)
                If iPosEndPersonGroup > 0 And iPosEndPersonGroup < iPosEndOfRef Then
                    ' Offset 18 only skips part of the group's opening tag, so the first surname
                    ' found is the first one inside the group.
                    iPosStartAuthorSurname = sPmcXML.IndexOf("<surname>", iPosStartPersonGroup + 18)
                    If iPosStartAuthorSurname > 0 And iPosStartAuthorSurname < iPosEndPersonGroup Then
                        sAuthor1Surname(iRefCount) = s_TextInMiddle(sPmcXML, "<surname>", "</surname>", iPosStartAuthorSurname, iPosEndPersonGroup)
                        twitter.CleanShortTextFromTabCrLf(sAuthor1Surname(iRefCount))
                        ' Starting 8 characters past the first surname tag skips it, so the next
                        ' match is the second author's surname, if any remains before the group
                        ' ends.
                        iPosStartAuthorSurname = sPmcXML.IndexOf("<surname>", iPosStartAuthorSurname + 8)
                        If iPosStartAuthorSurname > 0 And iPosStartAuthorSurname < iPosEndPersonGroup Then
                            sAuthor2Surname(iRefCount) = s_TextInMiddle(sPmcXML, "<surname>", "</surname>", iPosStartAuthorSurname, iPosEndPersonGroup)
                            twitter.CleanShortTextFromTabCrLf(sAuthor2Surname(iRefCount))
                        End If
                    End If
                End If
            End If
            ' Surnames never assigned are Nothing. They are normalised to empty strings so that
            ' later string handling and output see a value; found names are decoded.
            If sAuthor1Surname(iRefCount) Is Nothing Then sAuthor1Surname(iRefCount) = "" Else CleanNameFromHTMLCodes(sAuthor1Surname(iRefCount))
            If sAuthor2Surname(iRefCount) Is Nothing Then sAuthor2Surname(iRefCount) = "" Else CleanNameFromHTMLCodes(sAuthor2Surname(iRefCount))

            iPosStartOfRef = sPmcXML.IndexOf("<ref id=", iPosEndOfRef + 4)
        End While

    End Sub
    ''' <summary>
    ''' Removes every period, as in "J. Biol." to "J Biol". It then replaces the no-break space, em
    ''' dash and ampersand entities. Any remaining tags are stripped last.
    ''' </summary>
    Private Sub PmcCleanJournalName(ByRef sJournalName As String)
        If sJournalName.IndexOf(".") >= 0 Then sJournalName = sJournalName.Replace(".", "")
        If sJournalName.IndexOf("&#") >= 0 Then
            If sJournalName.IndexOf("&#x000a0;") >= 0 Then sJournalName = sJournalName.Replace("&#x000a0;", " ")
            If sJournalName.IndexOf("&#x02014;") >= 0 Then sJournalName = sJournalName.Replace("&#x02014;", "-")
            If sJournalName.IndexOf("&#x00026;") >= 0 Then sJournalName = sJournalName.Replace("&#x00026;", "&")
        End If
        If sJournalName.IndexOf("<") >= 0 Then StripOutTagsFromHTML(sJournalName)
    End Sub
    ''' <summary>
    ''' Turns an en dash entity in an issue range into a plain hyphen.
    ''' </summary>
    Private Sub PmcCleanJournalIssue(ByRef sIssue As String)
        If sIssue.IndexOf("&#x02013;") >= 0 Then sIssue = sIssue.Replace("&#x02013;", "-")
    End Sub
    Private Sub CleanTitleFromHTMLCodes(ByRef sTitle As String)
        If sTitle.IndexOf("&#x") >= 0 Then
            If sTitle.IndexOf("&#x02009;") >= 0 Then sTitle = sTitle.Replace("&#x02009;", " ")
            If sTitle.IndexOf("&#x02010;") >= 0 Then sTitle = sTitle.Replace("&#x02010;", "-")
            If sTitle.IndexOf("&#x02013;") >= 0 Then sTitle = sTitle.Replace("&#x02013;", "-")
            If sTitle.IndexOf("&#x02014;") >= 0 Then sTitle = sTitle.Replace("&#x02014;", "-")
            If sTitle.IndexOf("&#x02018;") >= 0 Then sTitle = sTitle.Replace("&#x02018;", "'")
            If sTitle.IndexOf("&#x02019;") >= 0 Then sTitle = sTitle.Replace("&#x02019;", "'")
            If sTitle.IndexOf("&#x00026;") >= 0 Then sTitle = sTitle.Replace("&#x00026;", "&")
            If sTitle.IndexOf("&#x000a0;") >= 0 Then sTitle = sTitle.Replace("&#x000a0;", " ").Trim
            If sTitle.IndexOf("&#x0201c;") >= 0 Then sTitle = sTitle.Replace("&#x0201c;", "'")
            If sTitle.IndexOf("&#x0201d;") >= 0 Then sTitle = sTitle.Replace("&#x0201d;", "'")
            If sTitle.IndexOf("&#x000a7;") >= 0 Then sTitle = sTitle.Replace("&#x000a7;", "S")
            ' Two passes reduce runs of up to four spaces to one; a run of five spaces ends as
            ' two.
            If sTitle.IndexOf("  ") >= 0 Then
                sTitle = sTitle.Replace("  ", " ")
                If sTitle.IndexOf("  ") >= 0 Then sTitle = sTitle.Replace("  ", " ")
            End If
        End If
        ' Tags are stripped whether or not entities were present.
        If sTitle.IndexOf("<") >= 0 Then StripOutTagsFromHTML(sTitle)
    End Sub

    ''' <summary>
    ''' Decodes a few accented-letter entities to their characters and maps dashes, quotes and the
    ''' no-break space to ASCII. Unlisted entities are left as they are.
    ''' </summary>
    Private Sub CleanNameFromHTMLCodes(ByRef sText As String)
        If sText.IndexOf("&#x") >= 0 Then
            If sText.IndexOf("&#x000e9;") >= 0 Then sText = sText.Replace("&#x000e9;", "é")
            If sText.IndexOf("&#x00107;") >= 0 Then sText = sText.Replace("&#x00107;", "ć")
            If sText.IndexOf("&#x000fb;") >= 0 Then sText = sText.Replace("&#x000fb;", "û")
            If sText.IndexOf("&#x000ed;") >= 0 Then sText = sText.Replace("&#x000ed;", "í")
            If sText.IndexOf("&#x02010;") >= 0 Then sText = sText.Replace("&#x02010;", "-")
            If sText.IndexOf("&#x02013;") >= 0 Then sText = sText.Replace("&#x02013;", "-")
            If sText.IndexOf("&#x02014;") >= 0 Then sText = sText.Replace("&#x02014;", "-")
            If sText.IndexOf("&#x02018;") >= 0 Then sText = sText.Replace("&#x02018;", "'")
            If sText.IndexOf("&#x02019;") >= 0 Then sText = sText.Replace("&#x02019;", "'")
            If sText.IndexOf("&#x000a0;") >= 0 Then sText = sText.Replace("&#x000a0;", " ").Trim
            If sText.IndexOf("&#x0201c;") >= 0 Then sText = sText.Replace("&#x0201c;", "'")
            If sText.IndexOf("&#x0201d;") >= 0 Then sText = sText.Replace("&#x0201d;", "'")
        End If
    End Sub
    Public Sub CleanDoiFromHTMLCodes(ByRef sDoi As String)
        ' A missing DOI becomes an empty string, so callers can store the result directly.
        If sDoi Is Nothing Then sDoi = "" : Exit Sub
        If sDoi.Length < 5 Then Exit Sub
        ' Decoding runs only when "&#x" appears after the first character. It restores encoded
        ' angle brackets and leaves other entities unchanged.
        If sDoi.IndexOf("&#x") > 0 Then
            If sDoi.IndexOf("&#x0003c;") >= 0 Then sDoi = sDoi.Replace("&#x0003c;", "<")
            If sDoi.IndexOf("&#x0003e;") >= 0 Then sDoi = sDoi.Replace("&#x0003e;", ">")
        End If
    End Sub

    ''' <summary>
    ''' Column order must match the row written by PmcExtractEmailInfoFromXmlFile.
    ''' </summary>
    Private Sub PmcExtractEmailInfoFromXmlFileHeader(ByRef swOut As StreamWriter)
        swOut.WriteLine("Email" & vbTab & "First name" & vbTab & "Last name" & vbTab & "Affiliation" & vbTab & "Year")
    End Sub
    ''' <summary>
    ''' Unlike the other row writers, this applies no article-type filter. It writes exactly one row
    ''' per call, with whatever PmcExtractEmail returned.
    ''' </summary>
    Private Sub PmcExtractEmailInfoFromXmlFile(ByRef sXML As String, ByRef swOut As StreamWriter)
        Dim sEmail As String, sFirstName As String, sLastName As String, sAffiliation As String, sYearOfEmail As String

        PmcExtractEmail(sXML, sEmail, sFirstName, sLastName, sAffiliation, sYearOfEmail)
        swOut.WriteLine(sEmail & vbTab & sFirstName & vbTab & sLastName & vbTab & sAffiliation & vbTab & sYearOfEmail)

    End Sub


End Module
