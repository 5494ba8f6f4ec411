' Finds sections, reference lists and statements in PMC article XML held as one string, using
' character positions from String.IndexOf rather than an XML parser, so tags must appear in
' exactly the spellings searched for. The section finders walk an article one section at a time
' and track nesting through matching open and close tags. The reference helpers work on parallel
' arrays indexed from 1 to iRefCount: they turn cited IDs and ID ranges into DOI lists, add
' journal references to a citation index, or write them as tab-separated lines. Those DOI writers
' share the module-level trie arrays, their count and capacity, and swgJournalInfoList. The
' remaining methods write tab-separated rows of data availability statements and keyword contexts,
' each after a header line.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports System
Imports System.IO
Partial Module WoSandScopus

    Private Sub PmcFindNextSectionStartAndEndAndGaps(ByRef sPmcXml As String, iEarliestStart As Integer, bReportTitleIfNoTypeTagAlsoStandardiseTitles As Boolean, ByRef iSectionStart As Integer, ByRef iSectionEnd As Integer, ByRef sSecType As String)
        Dim iSecNext As Integer
        Dim iSecNextShort As Integer
        Dim iSecEndNext As Integer
        Dim iNestingLevel As Integer
        Dim iBodyEnd As Integer
        Dim iTitleEnd As Integer

        ' Both spellings are searched because sections without attributes appear as "<sec>" and
        ' the others as "<sec " followed by attributes.
        iSectionStart = sPmcXml.IndexOf("<sec ", iEarliestStart)
        iSecNextShort = sPmcXml.IndexOf("<sec>", iEarliestStart)
        If iSectionStart < 0 And iSecNextShort < 0 Then
            ' "</body>" is searched from the start of the string, so its position does not depend
            ' on iEarliestStart.
            iBodyEnd = sPmcXml.IndexOf("</body>")
            If iBodyEnd < 0 Then Exit Sub
            If iBodyEnd - iEarliestStart < 20 Then Exit Sub  'In case no sections, go only from start of body to end of body
            iSectionEnd = iBodyEnd
            ' Searching from one character before iEarliestStart lets a '>' just before it count,
            ' so a start given right after "<body>" stays where it is. If the next '>' lies past
            ' the body end, iEarliestStart itself is used.
            iSectionStart = sPmcXml.IndexOf(">", iEarliestStart - 1) + 1
            If iSectionStart > iSectionEnd Then iSectionStart = iEarliestStart
            sSecType = "[nosection]"
            Exit Sub
        End If
        ' The short form wins only when it comes first. It has no attributes, so its type starts
        ' empty and may be filled from the title below.
        If iSecNextShort > 0 And (iSecNextShort < iSectionStart Or iSectionStart < 0) Then
            iSectionStart = iSecNextShort
            sSecType = ""
        Else
            ' The sec-type value is read only inside this opening tag, from the section start to
            ' just past its '>', so a sec-type on a later tag is never picked up.
            iSecNext = sPmcXml.IndexOf(">", iSectionStart) + 1
            If iSecNext > sPmcXml.Length Then iSecNext = sPmcXml.Length - 3
            sSecType = s_TextInMiddle(sPmcXml, "sec-type=""", """", iSectionStart, iSecNext)
        End If

        If iSectionStart > iEarliestStart + 20 Then
            'Also go from start of body to start of first section
            ' The gap ends 5 characters before the section tag, as callers resume their search 4
            ' or 5 characters past the end they are given and must still find this section.
            iSectionEnd = iSectionStart - 5
            iSectionStart = sPmcXml.IndexOf(">", iEarliestStart - 1) + 1
            If iSectionStart > iSectionEnd Then iSectionStart = iEarliestStart
            sSecType = "[nosection]"
            Exit Sub
        End If

        If bReportTitleIfNoTypeTagAlsoStandardiseTitles And sSecType = "" Then
            'Here just to find section end to limit the length of the section title
            iTitleEnd = sPmcXml.IndexOf("</sec>", iSectionStart)
            If iTitleEnd < 0 Then iTitleEnd = sPmcXml.Length - 2
            iSecNextShort = sPmcXml.IndexOf("<sec>", iSectionStart + 4)
            If iSecNextShort > 0 And iSecNextShort < iTitleEnd Then iTitleEnd = iSecNextShort
            iSecNextShort = sPmcXml.IndexOf("<sec id=""", iSectionStart + 4)
            If iSecNextShort > 0 And iSecNextShort < iTitleEnd Then iTitleEnd = iSecNextShort

            sSecType = s_PmcSectionTitle(sPmcXml, iSectionStart, iTitleEnd)
        End If
        If sSecType = "" Then
            sSecType = "[blank]"
        Else
            StripLfCrTab(sSecType)
        End If

        If bReportTitleIfNoTypeTagAlsoStandardiseTitles Then PmcStandardiseSectionHeading(sSecType)


        ' Finds the "</sec>" that matches this section. An opening tag before the next close
        ' raises the level, a close lowers it, and the close that brings the level to 0 ends the
        ' section. Each search starts 5 characters past the last tag found, which clears "<sec "
        ' or "</sec" so the same tag is not found again.
        iNestingLevel = 1
        iSecEndNext = iSectionStart
        Do
            iSecNext = sPmcXml.IndexOf("<sec ", iSecEndNext + 5)
            iSecNextShort = sPmcXml.IndexOf("<sec>", iSecEndNext + 5)
            If iSecNextShort > 0 And (iSecNextShort < iSecNext Or iSecNext < 0) Then iSecNext = iSecNextShort

            iSecEndNext = sPmcXml.IndexOf("</sec>", iSecEndNext + 5)
            If iSecEndNext < 0 Then
                iSectionStart = -1  'Signals unheard-of condition of no following section end though possibly another section start
                Exit Do
            End If
            ' A missing next opening tag (-1) counts as lying past any close. Example: in
            ' "<sec><sec>..</sec>..</sec>" the level goes 2, then 1, then 0 at the second close,
            ' whose '<' index becomes iSectionEnd.
            If iSecEndNext < iSecNext Or iSecNext < 0 Then
                iNestingLevel = iNestingLevel - 1
                iSecEndNext = iSecEndNext  'Is iSecEndNext+1 for export but this can cause problems with locating body exit tag
                If iNestingLevel = 0 Then
                    iSectionEnd = iSecEndNext
                    Exit Do
                End If
            Else
                iNestingLevel = iNestingLevel + 1
                iSecEndNext = iSecNext
            End If
        Loop
    End Sub
    ''' <summary>
    ''' Runs the same section search as PmcFindNextSectionStartAndEndAndGaps but without gap
    ''' handling, so text before the first section is skipped. When no section tag remains it
    ''' returns with iSectionStart -1 and leaves iSectionEnd and sSecType as they were. The flag is
    ''' the last parameter here rather than the third.
    ''' </summary>
    Private Sub PmcFindNextSectionStartAndEndOLd(ByRef sPmcXml As String, iEarliestStart As Integer, ByRef iSectionStart As Integer, ByRef iSectionEnd As Integer, ByRef sSecType As String, bReportTitleIfNoTypeTagAlsoStandardiseTitles As Boolean)
        Dim iSecNext As Integer
        Dim iSecNextShort As Integer
        Dim iSecEndNext As Integer
        Dim iNestingLevel As Integer
        Dim iTitleEnd As Integer

        iSectionStart = sPmcXml.IndexOf("<sec ", iEarliestStart)
        iSecNextShort = sPmcXml.IndexOf("<sec>", iEarliestStart)
        If iSectionStart < 0 And iSecNextShort < 0 Then Exit Sub
        If iSecNextShort > 0 And (iSecNextShort < iSectionStart Or iSectionStart < 0) Then
            iSectionStart = iSecNextShort
            sSecType = ""
        Else

            iSecNext = sPmcXml.IndexOf(">", iSectionStart) + 1
            If iSecNext > sPmcXml.Length Then iSecNext = sPmcXml.Length - 3
            sSecType = s_TextInMiddle(sPmcXml, "sec-type=""", """", iSectionStart, iSecNext)
        End If

        If bReportTitleIfNoTypeTagAlsoStandardiseTitles And sSecType = "" Then
            'Here just to find section end to leave section heading with length capped at subsection start
            iTitleEnd = sPmcXml.IndexOf("</sec>", iSectionStart)
            If iTitleEnd < 0 Then iTitleEnd = sPmcXml.Length - 2
            iSecNextShort = sPmcXml.IndexOf("<sec>", iSectionStart + 4)
            If iSecNextShort > 0 And iSecNextShort < iTitleEnd Then iTitleEnd = iSecNextShort
            iSecNextShort = sPmcXml.IndexOf("<sec id=""", iSectionStart + 4)
            If iSecNextShort > 0 And iSecNextShort < iTitleEnd Then iTitleEnd = iSecNextShort

            sSecType = s_PmcSectionTitle(sPmcXml, iSectionStart, iTitleEnd)
        End If
        If sSecType = "" Then
            sSecType = "[blank]"
        Else
            StripLfCrTab(sSecType)
        End If

        If bReportTitleIfNoTypeTagAlsoStandardiseTitles Then PmcStandardiseSectionHeading(sSecType)


        iNestingLevel = 1
        iSecEndNext = iSectionStart
        Do
            iSecNext = sPmcXml.IndexOf("<sec ", iSecEndNext + 5)
            iSecNextShort = sPmcXml.IndexOf("<sec>", iSecEndNext + 5)
            If iSecNextShort > 0 And (iSecNextShort < iSecNext Or iSecNext < 0) Then iSecNext = iSecNextShort

            iSecEndNext = sPmcXml.IndexOf("</sec>", iSecEndNext + 5)
            If iSecEndNext < 0 Then
                iSectionStart = -1  'Signals unheard-of condition of no following section end though possibly another section start
                Exit Do
            End If
            If iSecEndNext < iSecNext Or iSecNext < 0 Then
                iNestingLevel = iNestingLevel - 1
                iSecEndNext = iSecEndNext  'Is iSecEndNext+1 for export but this can cause problems with locating body exit tag
                If iNestingLevel = 0 Then
                    iSectionEnd = iSecEndNext
                    Exit Do
                End If
            Else
                iNestingLevel = iNestingLevel + 1
                iSecEndNext = iSecNext
            End If
        Loop
    End Sub

    ''' <summary>
    ''' Resolves a cited reference ID, marks that reference as used, and appends its DOI to a
    ''' space-separated list. With bUseNAforMissingDoi, a found reference without a DOI adds "NA",
    ''' so each found citation adds one entry. IDs that are not found add nothing. Nothing is
    ''' deduplicated, so an ID cited twice adds its DOI twice.
    ''' </summary>
    Private Sub FindAndAddRefDoiToList(ByRef sRefID As String, ByRef sRefInternalID() As String, ByRef iRefInternalIDIndex() As Integer, ByRef iRefCount As Integer, ByRef sRefDoi() As String, ByRef bRefUsedOrBlank() As Boolean, bUseNAforMissingDoi As Boolean, ByRef sListOfRefDois As String)
        Dim i As Integer
        ' The search covers positions 1 to iRefCount of a list sorted through iRefInternalIDIndex.
        ' A position above 0 counts as a hit, and iRefInternalIDIndex(i) maps it back to an index
        ' of the parallel reference arrays.
        i = i_FastFindStringInIndexSortedList(sRefID, sRefInternalID, iRefInternalIDIndex, 1, iRefCount)
        If i > 0 Then
            bRefUsedOrBlank(iRefInternalIDIndex(i)) = True
            If sRefDoi(iRefInternalIDIndex(i)) <> "" Then
                If sListOfRefDois = "" Then
                    sListOfRefDois = sRefDoi(iRefInternalIDIndex(i))
                Else
                    sListOfRefDois = sListOfRefDois & " " & sRefDoi(iRefInternalIDIndex(i))
                End If
            ElseIf bUseNAforMissingDoi Then
                If sListOfRefDois = "" Then
                    sListOfRefDois = "NA"
                Else
                    sListOfRefDois = sListOfRefDois & " " & "NA"
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Expands a citation range into the IDs strictly between its two ends: "B3" to "B7" gives B4,
    ''' B5 and B6. It returns Nothing when the pair cannot be read as a shared prefix followed by
    ''' plain numbers.
    ''' </summary>
    Private Sub PmcListOfRefIDs(ByRef sFirstID As String, ByRef sLastID As String, ByRef sExtrapolatedListOfIDs() As String)
        Dim i As Integer
        Dim s As String
        Dim sLastLessFirst As String
        Dim sFirstLessFirst As String
        Dim iLastval As Integer
        Dim iFirstVal As Integer
        If sFirstID Is Nothing OrElse sLastID Is Nothing OrElse sFirstID.Length < 1 OrElse sLastID.Length < 1 Then sExtrapolatedListOfIDs = Nothing : Exit Sub
        s = ""
        ' The prefix is everything before the first digit of sFirstID. An ID that starts with a
        ' digit, or has no digit, leaves the prefix empty, and the result is Nothing.
        For i = 0 To sFirstID.Length - 1
            If sFirstID.Substring(i, 1) >= "0" AndAlso sFirstID.Substring(i, 1) <= "9" Then
                If i = 0 Then
                    s = ""
                Else
                    s = sFirstID.Substring(0, i)
                End If
                Exit For
            End If
        Next
        If s = "" Then
            sExtrapolatedListOfIDs = Nothing
        ElseIf s.Length >= sLastID.Length OrElse sLastID.Substring(0, s.Length) <> s Then
            sExtrapolatedListOfIDs = Nothing
        ElseIf sLastID.Length < s.Length Then
            sExtrapolatedListOfIDs = Nothing
        Else
            Dim k As Integer
            sFirstLessFirst = sFirstID.Substring(s.Length)
            sLastLessFirst = sLastID.Substring(s.Length)
            ' Val yields a Double that is converted to Integer here. A value too large for Integer
            ' throws, and the exception is caught and treated as a failed range.
            Try
                iFirstVal = Val(sFirstLessFirst)
                iLastval = Val(sLastLessFirst)
            Catch ex As Exception
                sExtrapolatedListOfIDs = Nothing
                Exit Sub
            End Try

            ' Comparing digit counts rejects suffixes that Val reads only partly or that have
            ' leading zeros: "3a" and "03" both give 3, whose single digit differs from the
            ' two-character suffix. Ends that are adjacent or reversed have nothing between them,
            ' and a span of more than 20 is not expanded.
            If iFirstVal.ToString.Length <> sFirstLessFirst.Length Or iLastval.ToString.Length <> sLastLessFirst.Length Or iLastval <= iFirstVal + 1 Then
                'invalid id's
                sExtrapolatedListOfIDs = Nothing
            ElseIf iLastval - iFirstVal > 20 Then
                'too many
                sExtrapolatedListOfIDs = Nothing
            Else
                ' Example: "ref5" to "ref9" gives an upper bound of 9-5-2 = 2, so three entries:
                ' ref6, ref7 and ref8.
                ReDim sExtrapolatedListOfIDs(iLastval - iFirstVal - 2)
                For k = 0 To iLastval - iFirstVal - 2
                    sExtrapolatedListOfIDs(k) = s & (iFirstVal + 1 + k).ToString
                Next
            End If
        End If

    End Sub

    ''' <summary>
    ''' Adds each journal reference that has a title, source or DOI to the citation index and stores
    ''' the returned item ID for it; every other reference gets -1. Arrays are read from 1 to
    ''' iRefCount. The Integer IDs go into a String array through implicit conversion under Option
    ''' Strict Off.
    ''' </summary>
    Private Sub PmcAddReferencesToCitationIndex(ByRef sRefDoi() As String, ByRef sRefPmcID() As String, ByRef sRefSource() As String, ByRef sRefTitle() As String, ByRef sRefYear() As String, ByRef sRefType() As String, ByRef sAuthor1Surname() As String, ByRef sAuthor2Surname() As String, ByRef sVol() As String, ByRef sIssue() As String, ByRef sFirstPage() As String, ByRef sLastPage() As String, ByRef iRefCount As Integer, ByRef ogCi As CitationIndex, ByRef sRefCitationIndexID() As String)
        Dim iRef As Integer
        Dim iCiItemId As Integer
        If iRefCount < 1 Then Exit Sub
        For iRef = 1 To iRefCount
            If sRefType(iRef) = "journal" AndAlso (sRefTitle(iRef) <> "" OrElse sRefSource(iRef) <> "" OrElse sRefDoi(iRef) <> "") Then
                iCiItemId = ogCi.i_AddCitation(sAuthor1Surname(iRef), sAuthor2Surname(iRef), sRefYear(iRef), sRefTitle(iRef), sRefSource(iRef), sVol(iRef), sIssue(iRef), sFirstPage(iRef), sLastPage(iRef), sRefDoi(iRef), sRefPmcID(iRef))
                sRefCitationIndexID(iRef) = iCiItemId
            Else
                sRefCitationIndexID(iRef) = -1
            End If
        Next

    End Sub

    ''' <summary>
    ''' Writes tab-separated lines (DOI, PMC ID, source, year, type, title) to swgJournalInfoList. A
    ''' reference gets a line only when offering its lower-cased DOI to the shared trie changes
    ''' igPmcDoiListCount. With bPrintBlankDois, references without a DOI are offered to the trie as
    ''' well.
    ''' </summary>
    Private Sub PmcSaveReferencesByDoiToJinfoFile(ByRef sRefDoi() As String, ByRef sRefPmcID() As String, ByRef sRefSource() As String, ByRef sRefTitle() As String, ByRef sRefYear() As String, ByRef sRefType() As String, ByRef iRefCount As Integer, bPrintBlankDois As Boolean)
        Dim iRef As Integer
        Dim iIndexPosition As Integer
        If iRefCount < 1 Then Exit Sub
        ' Before the loop, the capacity and all three trie arrays are doubled once if the count
        ' plus this article's references would reach the current upper bound.
        If igPmcDoiListMax <= igPmcDoiListCount + iRefCount Then
            igPmcDoiListMax = igPmcDoiListMax * 2
            ReDim Preserve sgPmcDoiList(igPmcDoiListMax)
            ReDim Preserve igPmcDoiListLessPtr(igPmcDoiListMax)
            ReDim Preserve igPmcDoiListMorePtr(igPmcDoiListMax)
        End If
        For iRef = 1 To iRefCount
            If bPrintBlankDois OrElse sRefDoi(iRef) <> "" Then
                iIndexPosition = igPmcDoiListCount
                ' The count is read before this call and compared after it, and only a change
                ' leads to a written line.
                i_GetTriePositionForString(sRefDoi(iRef).ToLower, sgPmcDoiList, igPmcDoiListLessPtr, igPmcDoiListMorePtr, igPmcDoiListCount, False)
                If iIndexPosition <> igPmcDoiListCount Then
                    swgJournalInfoList.WriteLine(sRefDoi(iRef) & vbTab & sRefPmcID(iRef) & vbTab & sRefSource(iRef) & vbTab & sRefYear(iRef) & vbTab & sRefType(iRef) & vbTab & sRefTitle(iRef))
                End If

            End If
        Next

    End Sub
    ''' <summary>
    ''' Handles one reference and writes the same six-column line as
    ''' PmcSaveReferencesByDoiToJinfoFile. It grows the shared arrays only when they are full,
    ''' because it offers just one DOI per call.
    ''' </summary>
    Private Sub PmcSaveReferenceByDoi(ByRef sRefDoi As String, ByRef sRefPmcID As String, ByRef sRefSource As String, ByRef sRefTitle As String, ByRef sRefYear As String, ByRef sRefType As String, bPrintBlankDois As Boolean)
        Dim iIndexPosition As Integer
        'This is the version to use if a DOI-sorted trie is being simultaneously constructed
        If igPmcDoiListMax = igPmcDoiListCount Then
            igPmcDoiListMax = igPmcDoiListMax * 2
            ReDim Preserve sgPmcDoiList(igPmcDoiListMax)
            ReDim Preserve igPmcDoiListLessPtr(igPmcDoiListMax)
            ReDim Preserve igPmcDoiListMorePtr(igPmcDoiListMax)
        End If
        If bPrintBlankDois OrElse sRefDoi <> "" Then
            iIndexPosition = igPmcDoiListCount
            i_GetTriePositionForString(sRefDoi.ToLower, sgPmcDoiList, igPmcDoiListLessPtr, igPmcDoiListMorePtr, igPmcDoiListCount, False)
            If iIndexPosition <> igPmcDoiListCount Then
                swgJournalInfoList.WriteLine(sRefDoi & vbTab & sRefPmcID & vbTab & sRefSource & vbTab & sRefYear & vbTab & sRefType & vbTab & sRefTitle)
            End If

        End If


    End Sub

    ''' <summary>
    ''' Names the nine columns, in the same order as the rows written by
    ''' PmcDataSharingStatementsExtractFromXmlFile.
    ''' </summary>
    Private Sub PmcDataSharingStatementsExtractFromXmlFileHeader(ByRef swOut As StreamWriter)
        swOut.WriteLine("File" & vbTab & "Folder" & vbTab & "JournalTitle" & vbTab & "ArticleTitle" & vbTab & "PubYear" & vbTab & "PmID" & vbTab & "Doi" & vbTab & "Type" & vbTab & "DataSharing")
    End Sub
    ''' <summary>
    ''' Writes one row for each article that has a data availability statement and whose subject
    ''' list passes b_ItemInArrayOrArrayIsEmpty with sTypesToProcess. Other articles add nothing.
    ''' </summary>
    Private Sub PmcDataSharingStatementsExtractFromXmlFile(ByRef sXML As String, ByRef sFileName As String, ByRef sTypesToProcess() As String, ByRef swOut As StreamWriter)
        Dim sJournalTitle As String
        Dim sTitle As String
        Dim sPubYear As String
        Dim sPmid As String
        Dim sDoi As String
        Dim sSubjectGroup As String
        Dim sSubjectGroupAllSubjects As String
        Dim sDataAvailability As String
        sDataAvailability = ""
        PmcExtractMetaData(sXML, sJournalTitle, sTitle, sPubYear, sPmid, sDoi, sSubjectGroupAllSubjects)
        If b_ItemInArrayOrArrayIsEmpty(sSubjectGroupAllSubjects, sTypesToProcess) Then

            ' Heading variants are tried in order with exact letter case, and the first one that
            ' yields text wins. The text runs from the heading to the next "</sec>", which can lie
            ' beyond the statement, so it is cut back below.
            sDataAvailability = s_TextInMiddle(sXML, "<title>Data Availability</title>", "</sec>")
            If sDataAvailability = "" Then sDataAvailability = s_TextInMiddle(sXML, "<title>Data availability</title>", "</sec>")

            If sDataAvailability = "" Then sDataAvailability = s_TextInMiddle(sXML, "<title>Availability of data and materials</title>", "</sec>")
            If sDataAvailability = "" Then sDataAvailability = s_TextInMiddle(sXML, "<title>DATA AVAILABILITY</title>", "</sec>")
            If sDataAvailability = "" Then sDataAvailability = s_TextInMiddle(sXML, "<title>Data availability statement</title>", "</sec>")
            ' Bold paragraph lead-ins are tried only when "</fn-group>" appears after position 0.
            ' They take text only up to that paragraph's "</p>".
            If sDataAvailability = "" AndAlso sXML.IndexOf("</fn-group>") > 0 Then
                If sDataAvailability = "" Then sDataAvailability = s_TextInMiddle(sXML, "<p><bold>Data Availability Statement.</bold>", "</p>")
                If sDataAvailability = "" Then sDataAvailability = s_TextInMiddle(sXML, "<p><bold>Data availability statement.</bold>", "</p>")
                If sDataAvailability = "" Then sDataAvailability = s_TextInMiddle(sXML, "<p><bold>Data Availability.</bold>", "</p>")
                If sDataAvailability = "" Then sDataAvailability = s_TextInMiddle(sXML, "<p><bold>Data availability.</bold>", "</p>")

            End If
            If sDataAvailability <> "" Then
                Dim iLoc As Integer
                ' Some statements are preceded by a fixed sentence ending in "</p>", and 67 is its
                ' length, so the kept text starts right after it. iLoc above 0 means the sentence
                ' does not open the extracted text.
                iLoc = sDataAvailability.IndexOf("following information was supplied regarding data availability:</p>")
                If iLoc > 0 Then sDataAvailability = sDataAvailability.Substring(iLoc + 67)

                StripLfCrTab(sDataAvailability)
                ' Drops a leading opening paragraph tag, whether it is a plain "<p>" or a "<p "
                ' with attributes up to its '>'.
                If sDataAvailability.IndexOf(" ") = 0 Then sDataAvailability = sDataAvailability.Trim
                If sDataAvailability.IndexOf("<p>") = 0 Then
                    sDataAvailability = sDataAvailability.Substring(3)
                Else
                    iLoc = sDataAvailability.IndexOf("<p ")
                    If iLoc = 0 Then
                        iLoc = sDataAvailability.IndexOf(">")
                        If iLoc > 0 Then
                            sDataAvailability = sDataAvailability.Substring(iLoc + 1)
                        End If
                    End If
                End If

                ' Each cut keeps only the text before the first occurrence of a tag belonging to
                ' another part of the article.
                iLoc = sDataAvailability.IndexOf("</notes>")
                If iLoc >= 0 Then sDataAvailability = sDataAvailability.Substring(0, iLoc)
                iLoc = sDataAvailability.IndexOf("</front>")
                If iLoc >= 0 Then sDataAvailability = sDataAvailability.Substring(0, iLoc)

                iLoc = sDataAvailability.IndexOf("<body>")
                If iLoc >= 0 Then sDataAvailability = sDataAvailability.Substring(0, iLoc)
                iLoc = sDataAvailability.IndexOf("<sec>")
                If iLoc >= 0 Then sDataAvailability = sDataAvailability.Substring(0, iLoc)
                ' These two cuts remove closing tags only at the very end. The 20-character
                ' footnote closing sequence must start after Length-22, and a final "</p>" must
                ' start after Length-6. Example: a 100-character text ending in "</p>" has iLoc
                ' 96, which is above 94, so it is cut to 96 characters.
                iLoc = sDataAvailability.LastIndexOf("</p></fn></fn-group>")
                If iLoc > sDataAvailability.Length - 22 And iLoc > 0 Then sDataAvailability = sDataAvailability.Substring(0, iLoc)

                iLoc = sDataAvailability.LastIndexOf("</p>")
                If iLoc > sDataAvailability.Length - 6 And iLoc > 0 Then sDataAvailability = sDataAvailability.Substring(0, iLoc)


                swOut.WriteLine(s_ChopFileNameExtension(s_FileNameOfFile(sFileName)) & vbTab & s_FolderFinalOfFile(sFileName) & vbTab & sJournalTitle & vbTab & sTitle & vbTab & sPubYear & vbTab & sPmid & vbTab & sDoi & vbTab & sSubjectGroupAllSubjects & vbTab & sDataAvailability)
            End If
        End If

    End Sub
    ''' <summary>
    ''' Writes eight article columns, then one column for each search string from index 0 to its
    ''' upper bound.
    ''' </summary>
    Private Sub PmcCountFrequencyOfTextsInArticleBodiesFromXmlFileHeader(ByRef sSearchStrings() As String, ByRef swOut As StreamWriter)
        Dim j As Integer
        swOut.Write("File" & vbTab & "Folder" & vbTab & "JournalTitle" & vbTab & "ArticleTitle" & vbTab & "PubYear" & vbTab & "PmID" & vbTab & "Doi" & vbTab & "Type")
        For j = 0 To UBound(sSearchStrings)
            swOut.Write(vbTab & sSearchStrings(j))
        Next
        swOut.WriteLine()
    End Sub
    ''' <summary>
    ''' For each search string, writes at most one row for an article whose subject list passes the
    ''' filter: search string, context, file, folder and metadata. The row comes from the first
    ''' match in the chosen region, or from a single retry at the next match.
    ''' </summary>
    Private Sub PmcSaveSearchMatchContextsInArticleBodyLcFromXmlFile(ByRef sXML As String, ByRef sFile As String, ByRef sSearchStrings() As String, ByRef sTypesToProcess() As String, iWhereToSearch As Integer, ByRef swOut As StreamWriter)
        Dim iSearchCount() As Integer
        ReDim iSearchCount(UBound(sSearchStrings))
        Dim i As Integer
        Dim iStartBody As Integer
        Dim iEndBody As Integer
        Dim iMatchLoc As Integer
        Dim sJournalTitle As String
        Dim sTitle As String
        Dim sPubYear As String
        Dim sPmid As String
        Dim sDoi As String
        Dim sSubjectGroup As String
        Dim sSubjectGroupAllSubjects As String

        PmcExtractMetaData(sXML, sJournalTitle, sTitle, sPubYear, sPmid, sDoi, sSubjectGroupAllSubjects)
        Dim sContext As String
        Dim sBody As String
        If b_ItemInArrayOrArrayIsEmpty(sSubjectGroupAllSubjects, sTypesToProcess) Then

            ' iWhereToSearch picks the region. Mode 0 keeps the raw XML but limits matches to the
            ' body. Modes 3 and 4 search the tag-stripped body, and mode 4 also lower-cases it.
            ' Mode 1 searches the whole XML from index 1 and skips files under 100 characters.
            ' Mode 2 runs up to "</ref-list>".
            Select Case iWhereToSearch
                Case 0, 3, 4
                    iStartBody = sXML.IndexOf("<body>")
                    If iStartBody < 0 Then iStartBody = sXML.IndexOf("<body ")
                    If iStartBody < 0 Then Exit Sub
                    ' Adding 5 moves the start past "<body". In modes 3 and 4 the stripped body
                    ' text replaces positions, and it is searched from index 1 to its last
                    ' character.
                    iStartBody = iStartBody + 5
                    iEndBody = sXML.IndexOf("</body>", iStartBody)
                    If iEndBody < 0 Then
                        Exit Sub
                    End If
                    If iWhereToSearch > 0 Then
                        sBody = s_StripTagsFromHTML(sXML.Substring(iStartBody, iEndBody - iStartBody))
                        iStartBody = 1
                        iEndBody = sBody.Length - 1
                        If sBody.Length < 5 Then
                            Exit Sub
                        End If
                        ' IndexOf is case-sensitive, so in mode 4 only lower-case search strings
                        ' can match.
                        If iWhereToSearch = 4 Then sBody = sBody.ToLower
                    Else
                        sBody = sXML
                    End If
                Case 1
                    iStartBody = 1
                    iEndBody = sXML.Length
                    If iEndBody < 100 Then Exit Sub
                    sBody = sXML
                Case 2
                    iStartBody = sXML.IndexOf("<ref-list")
                    If iStartBody < 0 Then iStartBody = sXML.IndexOf("<body ")
                    If iStartBody < 0 Then Exit Sub
                    iStartBody = iStartBody + 5
                    iEndBody = sXML.IndexOf("</ref-list>", iStartBody)
                    If iEndBody < 0 Then
                        Exit Sub
                    End If
                    sBody = sXML

            End Select


            For i = 0 To UBound(sSearchStrings)
                Try
                    ' Only the first occurrence after iStartBody is checked here. A match at index
                    ' 0, or at or beyond iEndBody, is ignored.
                    iMatchLoc = sBody.IndexOf(sSearchStrings(i), iStartBody)
                Catch ex As Exception
                    ' The message box shows the position, string, start and body length, titled
                    ' with the PMID. Processing then carries on.
                    MsgBox("Error1 " & iMatchLoc & " " & sSearchStrings(i) & " " & iStartBody & " " & sBody.Length() & " " & ex.Message, vbOKOnly, sPmid & "PmcSaveSearchMatchContextsInArticleBodyLcFromXmlFile")
                End Try
                If iMatchLoc > 0 AndAlso iMatchLoc < iEndBody Then

                    ExtractCitationContextFromSearchMatch(sBody, iMatchLoc, sSearchStrings(i), sContext)
                    If sContext <> "" Then
                        swOut.WriteLine(sSearchStrings(i) & vbTab & sContext & vbTab & s_ChopFileNameExtension(s_FileNameOfFile(sFile)) & vbTab & s_FolderFinalOfFile(sFile) & vbTab & sJournalTitle & vbTab & sTitle & vbTab & sPubYear & vbTab & sPmid & vbTab & sDoi & vbTab & sSubjectGroupAllSubjects)
                    Else

                        ' When the first match gives no context, for instance because it sits
                        ' inside a longer word, one more occurrence is tried. This happens only if
                        ' more than twice the string's length remains past the match.
                        Try
                            If iMatchLoc + 2 * sSearchStrings(i).Length < sBody.Length Then
                                iMatchLoc = sBody.IndexOf(sSearchStrings(i), iMatchLoc + sSearchStrings(i).Length)
                                If iMatchLoc > 0 AndAlso iMatchLoc < iEndBody Then
                                    ExtractCitationContextFromSearchMatch(sBody, iMatchLoc, sSearchStrings(i), sContext)
                                    If sContext <> "" Then
                                        swOut.WriteLine(sSearchStrings(i) & vbTab & sContext & vbTab & s_ChopFileNameExtension(s_FileNameOfFile(sFile)) & vbTab & s_FolderFinalOfFile(sFile) & vbTab & sJournalTitle & vbTab & sTitle & vbTab & sPubYear & vbTab & sPmid & vbTab & sDoi & vbTab & sSubjectGroupAllSubjects)
                                    End If
                                End If
                            End If

                        Catch ex As Exception
                            MsgBox("Error2 " & iMatchLoc & " " & sSearchStrings(i) & " " & iStartBody & " " & sBody.Length() & " " & ex.Message, vbOKOnly, sPmid & "PmcSaveSearchMatchContextsInArticleBodyLcFromXmlFile")
                        End Try
                    End If
                End If

            Next
        End If
    End Sub
    ''' <summary>
    ''' Builds a window of text around a match. It returns empty when a letter touches either end of
    ''' the match, the match starts before index 2, or the match ends within the last 5 characters.
    ''' Otherwise it widens to the igPmcWordsBeforeAndAfterQueryInContextWindow-th non-letter
    ''' character on each side, not counting the one next to the match. The text strictly between
    ''' those two characters is passed through StripLfCrTab.
    ''' </summary>
    Public Sub ExtractCitationContextFromSearchMatch(ByRef sText As String, iSearchStringStart As Integer, ByRef sSearchString As String, ByRef sSearchContext As String)
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim iStart As Integer
        Dim s As String
        sSearchContext = ""
        If iSearchStringStart < 2 Then Exit Sub
        i = iSearchStringStart + sSearchString.Length
        If i > sText.Length - 5 Then Exit Sub
        s = sText.Substring(i, 1)
        If Char.IsLetter(CType(s, Char)) Then
            Exit Sub
        End If
        s = sText.Substring(iSearchStringStart - 1, 1)
        If Char.IsLetter(CType(s, Char)) Then
            Exit Sub
        End If
        j = sText.Length
        k = 0
        ' Digits and punctuation count as non-letters, so "a, b" holds two boundaries. If the
        ' count is never reached, the window runs to the end of sText.
        For i = i + 1 To sText.Length - 1
            s = sText.Substring(i, 1)
            If Not Char.IsLetter(CType(s, Char)) Then
                k = k + 1 : If k = igPmcWordsBeforeAndAfterQueryInContextWindow Then j = i : Exit For
            End If
        Next
        iStart = 0
        k = 0
        ' Example with the window set to 1 and text "the cat sat on mat", matching "sat" at 8. The
        ' forward scan starts at 12 and stops at the space at 14. The backward scan starts at 6
        ' and stops at the space at 3. The context is Substring(4, 10), which is "cat sat on".
        For i = iSearchStringStart - 2 To 0 Step -1
            s = sText.Substring(i, 1)
            If Not Char.IsLetter(CType(s, Char)) Then
                k = k + 1 : If k = igPmcWordsBeforeAndAfterQueryInContextWindow Then iStart = i : Exit For
            End If
        Next
        ' Both boundary characters are left out of the context.
        sSearchContext = sText.Substring(iStart + 1, j - iStart - 1)
        StripLfCrTab(sSearchContext)
    End Sub

End Module
