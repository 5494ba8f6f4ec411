' Pulls data out of journal-article XML by plain string searches for tags, without an XML parser.
' Whole-document routines read the corresponding author's contact details and the article
' metadata. Line-by-line file readers write in-text citation sentences and bibliographic records;
' they track whether the current line is inside the front matter, body or reference list, and stop
' early when the article type is not among the requested types. The section tally reads a
' tab-separated file grouped by citing DOI, counts each article's cited DOIs per section in
' trie-indexed buffers, and merges every article into global arrays that grow by doubling before
' writing one row per DOI.
Option Strict Off
Option Explicit On

Imports System.Collections.Generic
Imports System.Text.RegularExpressions
Imports System.Math
Imports VB = Microsoft.VisualBasic
Imports System.IO
Partial Module WoSandScopus

    ''' <summary>
    ''' Fills the corresponding author's name, email, affiliation text and a year from one XML
    ''' string, searching from just after the first contrib marker flagged corresp="yes".
    ''' </summary>
    Private Sub PmcExtractEmail(ByRef sPmcXML As String, ByRef sEmailAddress As String, ByRef sFirstName As String, ByRef sLastName As String, ByRef sAffiliation As String, ByRef sYear As String)
        ' The year is the first <year> element anywhere in the document, not one tied to the
        ' author.
        sYear = s_TextInMiddle(sPmcXML, "<year>", "</year>")

        ' The +10 moves the search start inside the contrib tag. When the marker is absent,
        ' IndexOf gives -1, so the start becomes 9; the reset below only replaces values outside 0
        ' to the string length.
        Dim iAuthorPos As Integer = sPmcXML.IndexOf("<contrib contrib-type=""author"" corresp=""yes"">") + 10
        If iAuthorPos > sPmcXML.Length Or iAuthorPos < 0 Then iAuthorPos = 0
        ' Name, email and affiliation reference are all searched from the same start, so each is
        ' the first such element at or after the corresponding-author marker.
        sFirstName = s_TextInMiddle(sPmcXML, "<given-names>", "</given-names>", iAuthorPos)
        sLastName = s_TextInMiddle(sPmcXML, "<surname>", "</surname>", iAuthorPos)
        sEmailAddress = s_TextInMiddle(sPmcXML, "<email>", "</email>", iAuthorPos)
        ' The rid value runs from after rid=" up to the next double quote.
        Dim sAffRef As String = s_TextInMiddle(sPmcXML, "<xref ref-type=""aff"" rid=""", """", iAuthorPos)
        ' Only a rid longer than two characters is looked up, for example "aff1". A rid such as
        ' "A1" leaves the affiliation empty.
        If sAffRef.Length > 2 Then
            ' The affiliation is the body of the <aff> element whose id equals the rid, searched
            ' from the author position.
            sAffiliation = s_TextInMiddle(sPmcXML, "<aff id=""" & sAffRef & """>", "</aff>", iAuthorPos)

            StripLfCrTab(sAffiliation)
            ' Keeps only the text after the last </label> (8 characters), so a leading label such
            ' as a superscript marker is dropped.
            Dim iLoc As Integer = sAffiliation.LastIndexOf("</label>")
            If iLoc > 0 And iLoc < sAffiliation.Length Then
                sAffiliation = sAffiliation.Substring(iLoc + 8)
            Else
                ' With no closing label tag, an empty <label/> element is removed instead.
                iLoc = sAffiliation.LastIndexOf("<label/>")
                If Not iLoc < 0 Then
                    sAffiliation = sAffiliation.Replace("<label/>", "")
                End If
            End If
            ' Drops everything up to and including the last </institution-id> (17 characters), so
            ' identifier codes do not precede the institution name.
            iLoc = sAffiliation.LastIndexOf("</institution-id>")
            If iLoc > 0 Then
                iLoc += 17
                If iLoc < sAffiliation.Length Then sAffiliation = sAffiliation.Substring(iLoc)
            End If
            ' Remaining markup is stripped only when a '>' appears after the first character.
            If sAffiliation.IndexOf(">") > 0 Then
                sAffiliation = s_StripTagsFromHTML(sAffiliation)
            End If
            ' Double quotes become single quotes, which keeps the value from breaking quoted
            ' output fields.
            If sAffiliation.IndexOf("""") >= 0 Then
                sAffiliation = sAffiliation.Replace("""", "'")
            End If
        Else
            sAffiliation = ""
        End If
    End Sub

    ''' <summary>
    ''' Reads journal title, article title, year, PMC id, DOI and article type from a whole XML
    ''' string. Most fields are searched from just inside &lt;article-meta&gt;, so elements of the
    ''' same name that come earlier are skipped.
    ''' </summary>
    Private Sub PmcExtractMetaData(ByRef sPmcXML As String, ByRef sJournalTitle As String, ByRef sArticleTitle As String, ByRef sPubYear As String, ByRef sPmcID As String, ByRef sDoi As String, ByRef sArticleType As String)
        ' Pre: sPmcXML is the decompressed XML file as a long string
        ' Post: The passed variables are set to the appropriate text strings for the added filed

        If sPmcXML Is Nothing OrElse sPmcXML.Length < 100 Then
            ' For input that is Nothing or under 100 characters, only these three outputs are
            ' cleared; the title, year and type arguments keep whatever the caller passed.
            sJournalTitle = ""
            sPmcID = ""
            sDoi = ""
            Exit Sub
        End If

        ' The journal title is searched from the start of the document, unlike the fields below.
        sJournalTitle = s_TextInMiddle(sPmcXML, "<journal-title>", "</journal-title>")
        StripLfCrTab(sJournalTitle)
        ' Same +10 offset as in PmcExtractEmail; a missing <article-meta> gives a start of 9.
        Dim iAuthorPos As Integer = sPmcXML.IndexOf("<article-meta>") + 10
        If iAuthorPos > sPmcXML.Length Or iAuthorPos < 0 Then iAuthorPos = 0
        sPmcID = s_TextInMiddle(sPmcXML, "<article-id pub-id-type=""pmc"">", "</article-id>", iAuthorPos)
        StripLfCrTab(sPmcID)
        sDoi = s_TextInMiddle(sPmcXML, "<article-id pub-id-type=""doi"">", "</article-id>", iAuthorPos)
        StripLfCrTab(sDoi)
        sArticleTitle = s_TextInMiddle(sPmcXML, "<article-title>", "</article-title>", iAuthorPos)
        StripLfCrTab(sArticleTitle)
        sPubYear = s_TextInMiddle(sPmcXML, "<year>", "</year>", iAuthorPos)
        StripLfCrTab(sPubYear)
        ' The article type is read from the whole string, not from the article-meta position.
        sArticleType = s_PmcArticleType(sPmcXML)
    End Sub

    ''' <summary>
    ''' Returns the lower-cased, trimmed value of the first article-type attribute in the string, or
    ''' "" for input under 40 characters.
    ''' </summary>
    Private Function s_PmcArticleType(ByRef sXML As String) As String
        If sXML Is Nothing OrElse sXML.Length < 40 Then Return ""

        Dim iLoc As Integer = sXML.IndexOf("<article")
        ' The attribute value ends at the next double quote, so article-type="Research-Article"
        ' gives "research-article".
        Dim sType As String = s_TextInMiddle(sXML, "article-type=""", """").ToLower
        StripLfCrTab(sType)

        If sType.IndexOf(" ") >= 0 Then
            sType = sType.Trim
        End If

        Return sType
    End Function

    Public Sub PmcExtractCitationContexts(ByRef sPmcXML As String, ByRef sCitationContexts() As String, ByRef iCitationContextsCount As String)
        ' Pre: sPMCxml is the decompressed XML file as a long string

    End Sub

    ''' <summary>
    ''' Writes every body sentence that contains an in-text citation marker as one output line, with
    ''' tags stripped and optionally prefixed by the file name and a tab. Lines are handled one at a
    ''' time, so a sentence or paragraph split across lines is cut at the line break.
    ''' </summary>
    Public Sub ExtractCitationContextsXMLFile(ByRef sInputPubMedFile As String, ByVal bIncludeFilename As Boolean, ByRef sTypesToProcess() As String, ByRef swOut As StreamWriter)
        ' Pre: sInputPubMedFile is the name of the uncompressed source file
        '      swOut is ready for writing
        ' Post: The PubMed content is read to find citation contexts and output to swOut

        Dim sCitationContext As String
        Dim sPublicationType As String = ""
        Dim iSentenceStart, iPeriodAfterEtalPos, iParagraphStart, iPeriodEndPos, iPeriodPos As Integer
        Dim bInBody As Boolean = False
        Dim bBodymatterFinishedOnThisLine As Boolean = False
        Dim iBodyPos, iBodyEndPos As Integer

        Dim srIn As New StreamReader(sInputPubMedFile)

        Dim sLine As String = srIn.ReadLine
        ' The first line of the file is read and discarded.
        If Not sLine Is Nothing Then sLine = srIn.ReadLine ' Ignore file descriptor
        While Not sLine Is Nothing
            If sLine <> "" Then
                ' The type is taken from the first line that has both an <article tag and an
                ' article-type attribute. If that type does not pass b_ItemInArrayOrArrayIsEmpty
                ' against sTypesToProcess, the file is abandoned with nothing written.
                If sPublicationType = "" AndAlso sLine.IndexOf("article-type=""") > 0 AndAlso Not sLine.IndexOf("<article ") < 0 Then
                    sPublicationType = s_PmcArticleType(sLine)
                    If Not b_ItemInArrayOrArrayIsEmpty(sPublicationType, sTypesToProcess) Then
                        srIn.Close()
                        Exit Sub ' Not a part of the search
                    End If
                End If

                ' bInBody stays True across lines from the one holding <body> until the line
                ' holding </body> has been processed.
                iBodyPos = sLine.IndexOf("<body>")
                If Not iBodyPos < 0 Then
                    bInBody = True
                    iBodyEndPos = sLine.IndexOf("</body>", iBodyPos + 6)
                Else
                    iBodyEndPos = sLine.IndexOf("</body>")
                End If
                ' The end flag is applied only after this line is scanned, so sentences on the
                ' closing line are still written.
                If Not iBodyEndPos < 0 Then
                    bBodymatterFinishedOnThisLine = True
                End If

                If bInBody Then
                    ' Lines without a closing xref, or with one only at position 0, are skipped
                    ' without sentence splitting.
                    If sLine.IndexOf("</xref>") > 0 Then ' Speed up
                        ' On the line that opens the body, paragraphs are searched only after
                        ' <body>, which skips front matter on the same line.
                        If iBodyPos > 0 Then
                            iParagraphStart = sLine.IndexOf("<p>", iBodyPos)
                        Else
                            iParagraphStart = sLine.IndexOf("<p>")
                        End If

                        ' Each pass handles one <p> paragraph; iPeriodEndPos holds the paragraph
                        ' end, or the last character of the line when </p> is not on this line.
                        While iParagraphStart >= 0
                            ' Get paragraph end position
                            iPeriodEndPos = sLine.IndexOf("</p>", iParagraphStart + 3)
                            If iPeriodEndPos < 0 Then
                                iPeriodEndPos = sLine.Length - 1
                            End If
                            ' +3 skips the <p> tag itself.
                            iSentenceStart = iParagraphStart + 3

                            ' Sentence scanning stops once fewer than 10 characters remain before
                            ' the paragraph end, so a short trailing fragment is never examined.
                            While iSentenceStart >= 0 AndAlso iSentenceStart < iPeriodEndPos - 10
                                ' A sentence ends at the next ". " found after the sentence start.
                                iPeriodPos = sLine.IndexOf(". ", iSentenceStart + 1)
                                While iPeriodPos > iSentenceStart + 5
                                    ' Skips periods that belong to "et al.". If "et al. " starts
                                    ' at 20, its period is at 25, so searching from 25-5 finds it
                                    ' at 20 exactly, and the next ". " is searched from 26
                                    ' instead.
                                    iPeriodAfterEtalPos = sLine.IndexOf("et al. ", iPeriodPos - 5)
                                    If iPeriodAfterEtalPos < 0 OrElse iPeriodAfterEtalPos > iPeriodPos - 5 Then
                                        Exit While
                                    Else
                                        iPeriodPos = sLine.IndexOf(". ", iPeriodAfterEtalPos + 6)
                                    End If
                                End While
                                ' With no further sentence end, or one beyond the paragraph, the
                                ' sentence runs to the paragraph end.
                                If iPeriodPos < 0 OrElse iPeriodPos > iPeriodEndPos Then iPeriodPos = iPeriodEndPos

                                ' The period itself is excluded. The next sentence starts at the
                                ' space after it, which the Trim on output removes.
                                sCitationContext = sLine.Substring(iSentenceStart, iPeriodPos - iSentenceStart)

                                ' A sentence is written only if it holds both a closing xref after
                                ' its first character and an opening <xref.
                                If sCitationContext.IndexOf("</xref>") > 0 Then
                                    If Not sCitationContext.IndexOf("<xref") < 0 Then ' Yes, there is a citation marker
                                        Try
                                            If bIncludeFilename Then
                                                swOut.WriteLine(sInputPubMedFile & vbTab & s_StripTagsFromHTML(sCitationContext).Trim())
                                            Else
                                                swOut.WriteLine(s_StripTagsFromHTML(sCitationContext).Trim())
                                            End If
                                        Catch ex As Exception
                                            ' On a write failure the user is asked; Yes ends the
                                            ' whole program, No closes the reader and abandons
                                            ' only this file.
                                            If MsgBox("Possibly fatal error in file " & vbCrLf & sInputPubMedFile & vbCrLf & "Line" & vbCrLf & sCitationContext & vbCrLf & ex.Message & vbCrLf & vbCrLf & "Give up?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then End
                                            srIn.Close()
                                            Exit Sub
                                        End Try
                                    End If
                                End If
                                ' Continues one character past the period, at the space that
                                ' follows it.
                                iSentenceStart = iPeriodPos + 1
                            End While
                            ' The next paragraph is searched from the current paragraph end.
                            iParagraphStart = sLine.IndexOf("<p>", iPeriodEndPos)
                        End While
                    End If
                    ' Resetting here ends body processing after the line that held </body>, so
                    ' later lines are ignored until another <body>.
                    If bBodymatterFinishedOnThisLine Then
                        bInBody = False
                        bBodymatterFinishedOnThisLine = False
                    End If
                End If
            End If
            sLine = srIn.ReadLine
        End While
        srIn.Close()
    End Sub

    ''' <summary>
    ''' Builds one tab-separated record per article from front-matter fields and reference-list
    ''' DOIs, reading the file line by line and writing the record after the whole file is read.
    ''' </summary>
    Public Sub ExtractPubMedXMLFileRecord(ByRef sInputPubMedFile As String, bIncludeReferenceDOIs As Boolean, ByRef sTypesToProcess() As String, ByRef swOut As StreamWriter)
        ' Pre: sInputPubMedFile is the name of the uncompressed source file
        '      swOut is ready for writing
        ' Post: The PubMed content is read to extract the article record and output to swOut

        Dim bInFront As Boolean = False
        Dim bFrontFinishedOnThisLine As Boolean = False
        Dim iFrontPos As Integer
        Dim iFrontEndPos As Integer

        Dim bInBack As Boolean = False
        Dim bFinishedOnThisLine As Boolean = False
        Dim iBackPos As Integer
        Dim iBackEndPos As Integer

        ' The fields start as Nothing; VB string comparison treats Nothing as equal to "", so each
        ' "= """ test below fills a field only until its first non-empty value.
        Dim sPMID As String = Nothing
        Dim sArticleTitle As String = Nothing
        Dim sYear As String = Nothing
        Dim sVolume As String = Nothing
        Dim sIssue As String = Nothing
        Dim sPages As String = Nothing
        Dim sSubjects As String = Nothing
        Dim sAbstract As String = Nothing
        Dim sAuthorFirstNames As String = Nothing
        Dim sAuthorSurnames As String = Nothing
        Dim sKeywords As String = Nothing
        Dim sJournal As String = Nothing
        Dim sISSN As String = Nothing
        Dim sDOI As String = Nothing
        Dim sReferenceDOIs As String = Nothing
        Dim sPublicationType As String = Nothing
        Dim srIn As New StreamReader(sInputPubMedFile)

        ' Unlike ExtractCitationContextsXMLFile, the first line is not skipped.
        Dim sLine As String = srIn.ReadLine
        While Not sLine Is Nothing
            If sLine <> "" Then
                If sPublicationType = "" AndAlso sLine.IndexOf("article-type=""") > 0 AndAlso Not sLine.IndexOf("<article ") < 0 Then
                    sPublicationType = s_PmcArticleType(sLine)
                    If Not b_ItemInArrayOrArrayIsEmpty(sPublicationType, sTypesToProcess) Then
                        srIn.Close()
                        Exit Sub ' Not a part of the search
                    End If
                End If


                ' Establish "Front" section
                iFrontPos = sLine.IndexOf("<front>")
                ' The front flag persists across lines; each line is searched from <front> (or
                ' position 0) up to </front> or the end of the line.
                If Not iFrontPos < 0 Then
                    bInFront = True
                    iFrontEndPos = sLine.IndexOf("</front>", iFrontPos + 6)
                Else
                    iFrontEndPos = sLine.IndexOf("</front>")
                End If
                If Not iFrontEndPos < 0 Then
                    bFrontFinishedOnThisLine = True
                Else
                    ' Without a closing tag on this line, the search range runs to the last
                    ' character.
                    iFrontEndPos = sLine.Length - 1
                End If

                If bInFront Then
                    If iFrontPos < 0 Then iFrontPos = 0
                    ' Each field is captured once and never overwritten, so the first matching
                    ' element in the front matter wins.
                    If sJournal = "" Then sJournal = s_TagMiddle(sLine, "<journal-title>", "</journal-title>", iFrontPos, iFrontEndPos)
                    If sArticleTitle = "" Then sArticleTitle = s_TagMiddle(sLine, "<article-title>", "</article-title>", iFrontPos, iFrontEndPos)
                    ' The year is the <year> inside the print publication date only.
                    If sYear = "" Then sYear = s_TagMiddleMiddle(sLine, "<pub-date pub-type=""ppub"">", "</pub-date>", "<year>", "</year>", iFrontPos, iFrontEndPos)
                    If sAbstract = "" Then sAbstract = s_TagMiddle(sLine, "<abstract id=""Abs1"">", "</abstract>", iFrontPos, iFrontEndPos)
                    ' All keywords in the range are joined with "|", for example "a|b|c".
                    If sKeywords = "" Then sKeywords = s_TagMiddleAll(sLine, "<kwd>", "</kwd>", iFrontPos, iFrontEndPos, "|")
                    If sDOI = "" Then sDOI = s_TagMiddle(sLine, "<article-id pub-id-type=""doi"">", "</article-id>", iFrontPos, iFrontEndPos)
                    If sPMID = "" Then sPMID = s_TagMiddle(sLine, "<article-id pub-id-type=""pmid"">", "</article-id>", iFrontPos, iFrontEndPos)
                    If sISSN = "" Then sISSN = s_TagMiddle(sLine, "<issn pub-type=""ppub"">", "</issn>", iFrontPos, iFrontEndPos)
                    If sISSN = "" Then sISSN = s_TagMiddle(sLine, "<issn pub-type=""epub"">", "</issn>", iFrontPos, iFrontEndPos)
                    ' Given names and surnames come from author contribs only, each list joined
                    ' with "|" in document order, so the two lists pair up by position when every
                    ' author has both parts.
                    If sAuthorFirstNames = "" Then sAuthorFirstNames = s_TagMiddleMiddleAll(sLine, "<contrib contrib-type=""author"">", "</contrib>", "<given-names>", "</given-names>", iFrontPos, iFrontEndPos, "|")
                    If sAuthorSurnames = "" Then sAuthorSurnames = s_TagMiddleMiddleAll(sLine, "<contrib contrib-type=""author"">", "</contrib>", "<surname>", "</surname>", iFrontPos, iFrontEndPos, "|")
                    If sVolume = "" Then sVolume = s_TagMiddle(sLine, "<volume>", "</volume>", iFrontPos, iFrontEndPos)
                    If sIssue = "" Then sIssue = s_TagMiddle(sLine, "<issue>", "</issue>", iFrontPos, iFrontEndPos)
                    If sSubjects = "" Then sSubjects = s_TagMiddleMiddle(sLine, "<subj-group subj-group-type=""heading"">", "</subj-group>", "<subject>", "</subject>", iFrontPos, iFrontEndPos)
                    ' Pages become "first-last", for example 101 and 110 give "101-110"; a missing
                    ' last page leaves "101-".
                    If sPages = "" Then
                        sPages = s_TagMiddle(sLine, "<fpage>", "</fpage>", iFrontPos, iFrontEndPos)
                        If sPages <> "" Then sPages &= "-" & s_TagMiddle(sLine, "<lpage>", "</lpage>", iFrontPos, iFrontEndPos)
                    End If
                End If
                ' Once </front> has been seen, the flag stays set, so front parsing stops after
                ' that line.
                If bFrontFinishedOnThisLine Then
                    bInFront = False
                End If

                ' Establish "Back" section containing the references
                iBackPos = sLine.IndexOf("<ref-list")
                ' The reference list is tracked the same way as the front matter, but its end flag
                ' is reset so a later <ref-list can open a new range.
                If Not iBackPos < 0 Then
                    bInBack = True
                    iBackEndPos = sLine.IndexOf("</ref-list>", iBackPos + 6)
                Else
                    iBackEndPos = sLine.IndexOf("</ref-list>")
                End If
                If Not iBackEndPos < 0 Then
                    bFinishedOnThisLine = True
                Else
                    iBackEndPos = sLine.Length - 1
                End If

                If bInBack Then
                    If iBackPos < 0 Then iBackPos = 0
                    If sReferenceDOIs = "" Then
                        ' Reference DOIs from every line of the list are appended and
                        ' space-separated, and trimming removes the spacer when a line adds none.
                        sReferenceDOIs = s_TagMiddleAll(sLine, "<pub-id pub-id-type=""doi"">", "</pub-id>", iBackPos, iBackEndPos, " ")
                    Else
                        sReferenceDOIs = (sReferenceDOIs & " " & s_TagMiddleAll(sLine, "<pub-id pub-id-type=""doi"">", "</pub-id>", iBackPos, iBackEndPos, " ")).Trim
                    End If

                End If
                If bFinishedOnThisLine Then
                    bInBack = False
                    bFinishedOnThisLine = False
                End If
            End If
            sLine = srIn.ReadLine
        End While
        srIn.Close()

        ' Markup is stripped from the abstract only. The record has 17 tab-separated fields, with
        ' an empty ninth field, hyphens removed from the ISSN, and line breaks removed from the
        ' whole line; it is written only when a PMID or title was found.
        If sAbstract <> "" Then sAbstract = s_StripTagsFromHTML(sAbstract)

        ' Only save if full text, otherwise title and abstract comes from Scopus
        If sPMID <> "" OrElse sArticleTitle <> "" Then swOut.WriteLine(s_StripLfCr(sPMID & vbTab & sArticleTitle & vbTab & sJournal & vbTab & sISSN.Replace("-", "") & vbTab & sVolume & vbTab & sIssue & vbTab & sPages & vbTab & sSubjects & vbTab & "" & vbTab & sDOI & vbTab & sYear & vbTab & sAbstract & vbTab & sKeywords & vbTab & sPublicationType & vbTab & sReferenceDOIs & vbTab & sAuthorSurnames & vbTab & sAuthorFirstNames))
    End Sub

    ''' <summary>
    ''' Loads per-section citation fractions for every cited DOI and saves them as a table. The
    ''' global arrays are passed ByRef all the way down, so the resizing done during merging is seen
    ''' when saving.
    ''' </summary>
    Public Sub PmcCountDoiCitationsBySection(ByRef sReferenceDoiListFile As String, ByRef sSaveFile As String, ByRef frmSearch As Search)
        Dim iGlobalDoiCount As Integer
        ' Starting capacity for distinct cited DOIs; merging doubles it when needed.
        Dim iGlobalDoiMax As Integer = 100000
        Dim sGlobalDoi(iGlobalDoiMax) As String
        Dim iGlobalDoiLessPtr(iGlobalDoiMax) As Integer
        Dim iGlobalDoiMorePtr(iGlobalDoiMax) As Integer
        ' The DOI index is the last dimension because ReDim Preserve can only resize the last
        ' dimension of a multi-dimensional array.
        Dim fGlobalDoiCitationsBySection(igPmcSectionCount, iGlobalDoiMax) As Double

        PmcLoadDoiCitationsBySection(sReferenceDoiListFile, sGlobalDoi, iGlobalDoiLessPtr, iGlobalDoiMorePtr, iGlobalDoiCount, iGlobalDoiMax, fGlobalDoiCitationsBySection, frmSearch)
        PmcSaveDoiCitationsBySection(sGlobalDoi, iGlobalDoiCount, fGlobalDoiCitationsBySection, sSaveFile)
    End Sub

    Private Sub PmcSaveDoiCitationsBySection(ByRef sDoi() As String, iDoiCount As Integer, fDoiCitations(,) As Double, ByRef sSaveFile As String)
        Dim swOut As New StreamWriter(sSaveFile)
        ' The header lists seven section columns after the DOI, which line up with the values when
        ' igPmcSectionCount is 6.
        swOut.WriteLine("DOI" & vbTab & "Other/none" & vbTab & "introduction" & vbTab & "background" & vbTab & "materials|methods" & vbTab & "results" & vbTab & "discussion" & vbTab & "conclusion")
        Dim i, j As Integer
        ' Rows run from index 1 to the DOI count, the same range the merge loops over.
        For i = 1 To iDoiCount
            swOut.Write(sDoi(i))
            For j = 0 To igPmcSectionCount
                ' Positive values are written to two decimals, for example 0.6667 as "0.67"; zero
                ' is written as a bare "0".
                If fDoiCitations(j, i) > 0 Then
                    swOut.Write(vbTab & Format(fDoiCitations(j, i), "0.00"))
                Else
                    swOut.Write(vbTab & "0")
                End If
            Next
            swOut.WriteLine()
        Next
        swOut.Close()
    End Sub

    ''' <summary>
    ''' Reads lines of the form citing DOI, an unused field, section heading, space-separated cited
    ''' DOIs. Lines for one citing DOI must be consecutive, because counts are flushed into the
    ''' global arrays whenever the first field changes.
    ''' </summary>
    Private Sub PmcLoadDoiCitationsBySection(ByRef sReferenceDoiListFile As String, ByRef sDoi() As String, ByRef iDoiLessPtr() As Integer, ByRef iDoiMorePtr() As Integer, ByRef iDoiCount As Integer, ByRef iDoiMax As Integer, ByRef fDoiCitations(,) As Double, ByRef frmSearch As Search)
        Dim srIn As New StreamReader(sReferenceDoiListFile)

        Dim sLine, sFirstDoi As String
        Dim sCurrentDoi As String, sTDoi() As String
        Dim i As Integer, iPos As Integer
        Dim iRefs As Integer
        Dim bSectionOtherThan0Used As Boolean = False

        ' Used to record each entry
        Dim iRefCitationsMax As Integer = 400
        ' Per-article buffers that are rebuilt after each flush; a trie keyed by cited DOI gives
        ' each distinct DOI a position.
        Dim sRefCitDoi(iRefCitationsMax) As String
        Dim iRefCitDoiLessPtr(iRefCitationsMax) As Integer
        Dim iRefCitDoiMorePtr(iRefCitationsMax) As Integer
        Dim iSectionsCitingDoi As Integer
        ' Per-article counts indexed by section then cited DOI position, with the DOI position
        ' last so it can grow with ReDim Preserve.
        Dim iSectionCitationsArray(igPmcSectionCount, iRefCitationsMax) As Integer

        sLine = srIn.ReadLine
        ' The first line of the file is read and discarded.
        If Not sLine Is Nothing Then sLine = srIn.ReadLine ' Ignore file descriptor
        While Not sLine Is Nothing
            ' Option Strict Off lets the vbTab string stand in for the Char separator.
            sTDoi = sLine.Split(vbTab)

            iRefs += 1
            ' Every 1000 lines the count is shown in the form caption, and DoEvents keeps the
            ' window responsive.
            If iRefs Mod 1000 = 0 Then
                frmSearch.Text = CStr(iRefs)
                Application.DoEvents()
            End If

            ' Confirm that doi and at least one reference exist
            If UBound(sTDoi) > 2 Then
                sCurrentDoi = sTDoi(0)

                ' When a new document is encountered, add the retained on to the global records
                If sCurrentDoi <> sFirstDoi Then
                    ' On the very first line sFirstDoi is Nothing, so the comparison differs but
                    ' nothing is flushed because no DOIs are counted yet.
                    If iSectionsCitingDoi > 0 Then
                        AddArticleDoiCitationsBySectionToGlobalCitationIndexBySection(sRefCitDoi, iSectionCitationsArray, iSectionsCitingDoi, sDoi, iDoiLessPtr, iDoiMorePtr, iDoiCount, iDoiMax, fDoiCitations, bSectionOtherThan0Used)

                        ' Reset all DOIs to zero citations for each new source document DOI
                        bSectionOtherThan0Used = False
                        ' Clearing the count and reallocating the buffers starts the next article
                        ' with an empty trie and zero counts.
                        iSectionsCitingDoi = 0
                        ReDim sRefCitDoi(iRefCitationsMax)
                        ReDim iRefCitDoiLessPtr(iRefCitationsMax)
                        ReDim iRefCitDoiMorePtr(iRefCitationsMax)
                        ReDim iSectionCitationsArray(igPmcSectionCount, iRefCitationsMax)
                    End If

                    sFirstDoi = sCurrentDoi
                End If

                ' The section heading text is mapped to a section index; any index above 0
                ' switches the article to fractional counting.
                Dim iSection As Integer = i_PmcIdentifySection(sTDoi(2))
                If iSection > 0 Then bSectionOtherThan0Used = True

                ' DOIs are lower-cased so case variants of one DOI share a trie entry; empty items
                ' from repeated spaces are skipped below.
                Dim sDoiList() As String = sTDoi(3).ToLower.Split(" ")
                For i = 0 To UBound(sDoiList)
                    If sDoiList(i) <> "" Then
                        ' The buffers double, for example from 400 to 800, when the count reaches
                        ' capacity, leaving room for the new entry the trie lookup may add.
                        If iSectionsCitingDoi = iRefCitationsMax Then
                            iRefCitationsMax *= 2
                            ReDim Preserve sRefCitDoi(iRefCitationsMax)
                            ReDim Preserve iRefCitDoiLessPtr(iRefCitationsMax)
                            ReDim Preserve iRefCitDoiMorePtr(iRefCitationsMax)
                            ReDim Preserve iSectionCitationsArray(igPmcSectionCount, iRefCitationsMax)
                        End If

                        ' The position is found, or created, for this DOI in the per-article trie.
                        iPos = i_GetTriePositionForString(sDoiList(i), sRefCitDoi, iRefCitDoiLessPtr, iRefCitDoiMorePtr, iSectionsCitingDoi, False)
                        ' Each mention adds 1 to its section, so a DOI cited three times in one
                        ' section counts 3 there.
                        iSectionCitationsArray(iSection, iPos) += 1
                    End If
                Next
            End If
            sLine = srIn.ReadLine
        End While
        ' The last article has no following DOI change to trigger its flush, so it is merged here.
        If iSectionsCitingDoi > 0 Then
            AddArticleDoiCitationsBySectionToGlobalCitationIndexBySection(sRefCitDoi, iSectionCitationsArray, iSectionsCitingDoi, sDoi, iDoiLessPtr, iDoiMorePtr, iDoiCount, iDoiMax, fDoiCitations, bSectionOtherThan0Used)
        End If

        srIn.Close()
    End Sub

    ''' <summary>
    ''' Merges one article's per-section counts into the global table so that each distinct cited
    ''' DOI adds a total of 1 per citing article, split over sections in proportion to its mentions.
    ''' </summary>
    Private Sub AddArticleDoiCitationsBySectionToGlobalCitationIndexBySection(ByRef sArticleDoi() As String, ByRef iArticleDoiCitations As Integer(,), iArticleDoiCount As Integer, ByRef sGlobalDoi() As String, ByRef iGlobalDoiLessPtr() As Integer, ByRef iGlobalDoiMorePtr() As Integer, ByRef iGlobalDoiCount As Integer, ByRef iGlobalDoiMax As Integer, ByRef fGlobalDoiCitations(,) As Double, bSectionOtherThan0Used As Boolean)
        ' Pre: sArticleDoi is a list of DOI normalised for using across PubMed
        '      iArticleDoiCitations is an array of all of the in-text DOIs cited by the same section in the first array
        '      sArticleDoiCount is the number of DOIs cited by the first parameter
        '      sGlobalRefCitDoi is a list of DOI normalised for using across all that will be merged into
        '      iGlobalDoiLessPtr is an array recording the bst tree
        '      iGlobalDoiMorePtr is an array recording the bst tree
        '      iGlobalDoiCount is the size of the global array
        '      iGlobalDoiMax is the max size of all three
        '      fGlobalDoiCitations is the array of indexes of double that add up to one
        '      bSectionOtherThan0Used confirms how teh array should be usd
        ' Post: The global arrays are updated with the Article DOI totals going to fDoiCitations(0,x)

        If iGlobalDoiMax <= iGlobalDoiCount + iArticleDoiCount Then
            ' Capacity doubles once whenever the current count plus this article's DOIs could
            ' reach it.
            iGlobalDoiMax *= 2
            ReDim Preserve sGlobalDoi(iGlobalDoiMax)
            ReDim Preserve iGlobalDoiLessPtr(iGlobalDoiMax)
            ReDim Preserve iGlobalDoiMorePtr(iGlobalDoiMax)
            ReDim Preserve fGlobalDoiCitations(igPmcSectionCount, iGlobalDoiMax)
        End If

        Dim i, iGlobalRefCitPos, iDoiCitationsTotal, k As Integer

        If bSectionOtherThan0Used Then
            ' Count fractional citations
            For i = 1 To iArticleDoiCount
                ' Match each DOI from the file to the Global Record
                iGlobalRefCitPos = i_GetTriePositionForString(sArticleDoi(i), sGlobalDoi, iGlobalDoiLessPtr, iGlobalDoiMorePtr, iGlobalDoiCount, False)

                ' Add up the total number of DOI citations from this list
                iDoiCitationsTotal = 0
                ' Totals one DOI's mentions across every section of this article.
                For k = 0 To igPmcSectionCount
                    iDoiCitationsTotal += iArticleDoiCitations(k, i)
                Next
                ' Each section receives its share of 1; a DOI cited twice in one section and once
                ' in another adds 2/3 and 1/3.
                For k = 0 To igPmcSectionCount
                    If iArticleDoiCitations(k, i) > 0 Then
                        fGlobalDoiCitations(k, iGlobalRefCitPos) += CDbl(iArticleDoiCitations(k, i) / CDbl(iDoiCitationsTotal))
                    End If
                Next
            Next
        Else
            ' Count only article based citations
            For i = 1 To iArticleDoiCount
                ' Match each DOI from the file to the Global Record
                iGlobalRefCitPos = i_GetTriePositionForString(sArticleDoi(i), sGlobalDoi, iGlobalDoiLessPtr, iGlobalDoiMorePtr, iGlobalDoiCount, False)

                ' With no line of the article in a section above 0, each distinct cited DOI adds a
                ' whole citation to column 0, however many times it was mentioned.
                fGlobalDoiCitations(0, iGlobalRefCitPos) += 1
            Next
        End If
    End Sub

End Module
