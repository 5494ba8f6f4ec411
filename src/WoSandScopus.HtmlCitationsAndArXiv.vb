' Filters tab-separated citation exports by a minimum citation count, turns saved journal article
' pages into tab-separated rows of bibliographic fields and references, supplies the string
' helpers those parsers share, and harvests arXiv metadata page by page. For the article pages, a
' root call writes the header, a recursive folder walk hands each .htm file to a dispatcher, and
' the dispatcher picks a site-specific parser by which site marker appears first; all parsers
' append to one shared StreamWriter that only the root call opens and closes. The arXiv routines
' loop on a resumption token returned by s_ExtractArXivRecords until it comes back empty, pausing
' between requests.
Partial Module WoSandScopus

    ''' <summary>
    ''' Copies the header line, plus each data row whose citation column is non-empty and whose
    ''' leading number, as read by Val, is at least iMinCitations. Rows too short to reach the
    ''' column are dropped. iCiteCol is 1-based, so passing 3 tests the third tab field.
    ''' </summary>
    Public Sub RemoveScopusUncited(ByVal sInputTSVFile As String, _
                                   ByVal iCiteCol As Integer, _
                                   ByVal iMinCitations As Integer, _
                                   ByVal sOutFile As String)
        Dim strmReader As New System.IO.StreamReader(sInputTSVFile)
        Dim strmWriter As New System.IO.StreamWriter(sOutFile)

        Dim sLine As String = strmReader.ReadLine()
        Dim sLineElements() As String
        Dim iSaveRec As Integer
        Dim iTotalRec As Integer

        ' Converts the 1-based column to the 0-based array index that Split produces.
        iCiteCol -= 1
        ' The first line is treated as the header and written without filtering.
        strmWriter.WriteLine(sLine)

        sLine = strmReader.ReadLine()
        Do Until sLine Is Nothing

            sLineElements = sLine.Split(vbTab)
            iTotalRec += 1
            ' Lets pending window messages be processed so the form stays responsive during long
            ' files.
            System.Windows.Forms.Application.DoEvents()

            If UBound(sLineElements) >= iCiteCol Then

                Try
                    ' Val reads only the leading digits, so "12 citations" counts as 12 and
                    ' non-numeric text counts as 0. With iMinCitations 0, every row with a
                    ' non-empty field passes.
                    If sLineElements(iCiteCol) <> "" AndAlso Val(sLineElements(iCiteCol)) >= iMinCitations Then
                        strmWriter.WriteLine(sLine)
                        iSaveRec += 1
                    End If

                Catch ex As System.Exception
                End Try
            End If

            sLine = strmReader.ReadLine()
        Loop

        strmReader.Close()
        strmWriter.Close()
        ' Reports kept rows against total data rows; the header is excluded from both counts.
        MsgBox("Saved " & iSaveRec & " cited >= " & iMinCitations & " records out of " & iTotalRec & " to " & sOutFile)
    End Sub

    ''' <summary>
    ''' Entry point for a folder of saved pages. It opens the output, writes the ten-column header
    ''' that the article parsers fill in order, walks the tree, then closes the file; the overload
    ''' below never closes the writer.
    ''' </summary>
    Public Sub ExtractCitationAndReferencesFromSocSciBotSavedOnlineJournal(ByRef sRootFolder As String, _
                                                                           ByRef sSaveFileName As String)
        Dim strmWriter As New System.IO.StreamWriter(sSaveFileName)
        strmWriter.WriteLine("Authors" & vbTab & "Year" & vbTab & "Title" & vbTab & "Journal" & vbTab & "Volume" & vbTab & "Issue" & _
                             vbTab & "URL" & vbTab & "Abstract" & vbTab & "References HTML" & vbTab & "References (|-separated)")
        ExtractCitationAndReferencesFromSocSciBotSavedOnlineJournal(sRootFolder, strmWriter)
        strmWriter.Close()
    End Sub

    Public Sub ExtractCitationAndReferencesFromSocSciBotSavedOnlineJournal(ByRef sFolder As String, _
                                                                           ByRef swOut As System.IO.StreamWriter)
        Dim sHTMLFiles() As String = System.IO.Directory.GetFiles(sFolder, "*.htm")
        Dim sHTMLFile As String
        Dim sSubFolders() As String
        Dim sSubFolder As String

        For Each sHTMLFile In sHTMLFiles
            ExtractCitationAndReferencesFromSocSciBotSavedOnlineArticle(sHTMLFile, swOut)
        Next

        ' Subfolders are visited after the folder's own pages, depth first, so rows come out
        ' grouped by folder.
        sSubFolders = System.IO.Directory.GetDirectories(sFolder)
        For Each sSubFolder In sSubFolders
            ExtractCitationAndReferencesFromSocSciBotSavedOnlineJournal(sSubFolder, swOut)
        Next
    End Sub

    ''' <summary>
    ''' Reads a whole saved page and routes it by which site marker occurs first. A page with
    ''' neither marker, or with a marker only at position 0, writes nothing.
    ''' </summary>
    Public Sub ExtractCitationAndReferencesFromSocSciBotSavedOnlineArticle(ByRef sHTMLFile As String, _
                                                                           ByRef swOut As System.IO.StreamWriter)
        Dim strmReader As New System.IO.StreamReader(sHTMLFile)
        Dim sHTML As String = strmReader.ReadToEnd
        Dim iDSOrg As Integer
        Dim iDHQOrg As Integer

        strmReader.Close()
        iDSOrg = sHTML.IndexOf("www.digitalstudies.org")
        iDHQOrg = sHTML.IndexOf("digitalhumanities.org/dhq")
        ' The first marker's parser is used when that marker appears and either precedes the
        ' second marker or the second marker is absent.
        If iDSOrg > 0 AndAlso (iDHQOrg < 0 OrElse iDSOrg < iDHQOrg) Then
            ExtractCitationAndReferencesFromSocSciBotSavedDigitalStudiesArticle(sHTML, swOut)
        ElseIf iDHQOrg > 0 Then
            ExtractCitationAndReferencesFromSocSciBotSavedDHQArticle(sHTML, swOut)
        End If
    End Sub

    ''' <summary>
    ''' Fills the ten columns from citation meta tags, the saved page URL, the abstract block and
    ''' the Works Cited block, trying alternative markup when the first form is not found.
    ''' </summary>
    Public Sub ExtractCitationAndReferencesFromSocSciBotSavedDigitalStudiesArticle(ByRef sHTML As String, _
                                                                                   ByRef swOut As System.IO.StreamWriter)
        Dim sAuthors As String = s_ExtractMetaTagContent(sHTML, "citation_authors")
        Dim sYear As String = s_ExtractMetaTagContent(sHTML, "citation_date")
        Dim sTitle As String = s_ExtractMetaTagContent(sHTML, "citation_title")
        Dim sSource As String = s_ExtractMetaTagContent(sHTML, "citation_journal_title")
        Dim sVolume As String = s_ExtractMetaTagContent(sHTML, "DC.Source.Volume")
        Dim sIssue As String = s_ExtractMetaTagContent(sHTML, "DC.Source.Issue")
        Dim sURL As String = s_ExtractSocSciBotSavedPageURL(sHTML)
        Dim sAbstract As String
        Dim sReferences As String
        Dim sOutput As String

        ' The abstract runs from an h2 Abstract heading to the next closing div, falling back to
        ' an h4 heading.
        sAbstract = s_ExtractTextBetweenTags(sHTML, "<h2>Abstract</h2>", "</div>")
        If sAbstract = "" Then
            sAbstract = s_ExtractTextBetweenTags(sHTML, "<h4>Abstract</h4>", "</div>")
        End If
        ' Whitespace is normalized before tag stripping so the result fits in one tab-separated
        ' field.
        sAbstract = s_ConvertWhiteSpaceToSpace(sAbstract)
        StripOutTagsFromHTML(sAbstract)
        StripMultipleSpaces(sAbstract)

        sReferences = s_ExtractTextBetweenTags(sHTML, "<h2 id=""references"">Works Cited</h2>", "</div>")
        ' The alternative reference layouts are only tried when a title was found.
        If sTitle <> "" AndAlso sReferences = "" Then
            sReferences = s_ExtractTextBetweenTags(sHTML, "<a name=""_Works_Cited"">", "<div align=""center"">")
            If sReferences = "" Then
                sReferences = s_ExtractTextBetweenTags(sHTML, "<div id=""bibl"">", "</div>")
            End If
        End If
        sReferences = s_ConvertWhiteSpaceToSpace(sReferences)
        StripMultipleSpaces(sReferences)

        ' Paragraph and list-item ends become "|" before tags are removed, so each reference
        ' survives as its own item; "<p>A</p><p>B</p>" becomes "A|B|".
        sOutput = sReferences.Replace("</p>", "|")
        sOutput = sOutput.Replace("</li>", "|")
        StripOutTagsFromHTML(sOutput)

        ' Column nine keeps the reference HTML. The row is skipped only when both title and
        ' abstract are empty.
        If sTitle <> "" OrElse sAbstract <> "" Then
            swOut.WriteLine(sAuthors & vbTab & sYear & vbTab & sTitle & vbTab & sSource & vbTab & sVolume & vbTab & sIssue & vbTab & sURL & _
                            vbTab & sAbstract & vbTab & sReferences & vbTab & sOutput)
        End If
    End Sub

    ''' <summary>
    ''' Builds a row from author divs, the pubInfo block, the article title, the page URL, the
    ''' abstract and the Works Cited section; the source column is fixed.
    ''' </summary>
    Public Sub ExtractCitationAndReferencesFromSocSciBotSavedDHQArticle(ByRef sHTML As String, _
                                                                        ByRef swOut As System.IO.StreamWriter)
        Dim sAuthors As String
        Dim sAuthor As String
        Dim sYear As String
        Dim sTitle As String
        Dim sSource As String = "DHQ"
        Dim sVolume As String
        Dim sIssue As String
        Dim sURL As String
        Dim sAbstract As String
        Dim sReferences As String
        Dim sOutput As String
        Dim iStart As Integer
        Dim iPos As Integer
        Dim sVI As String
        Dim aVI() As String

        ' iStart begins at 0, and s_ExtractTextBetweenTags advances it past each match. It sets
        ' iStart to -1 when no further author div is found, which ends the loop; names are joined
        ' with "; ".
        Do Until iStart < 0
            sAuthor = s_ExtractTextBetweenTags(sHTML, "<div class=""author"">", "</a>", iStart)
            sAuthors = s_ConvertWhiteSpaceToSpace(sAuthors)
            StripMultipleSpaces(sAuthors)
            StripOutTagsFromHTML(sAuthors)
            If sAuthor <> "" Then sAuthors &= sAuthor & "; "
        Loop

        ' pubInfo is read as lines separated by "<br />". When the first break comes after
        ' position 12, the text up to it is dropped and the next break is used; the part before
        ' that break becomes the year.
        sVI = s_ExtractTextBetweenTags(sHTML, "<div id=""pubInfo"">", "</div>")
        If sVI <> "" Then
            iPos = sVI.IndexOf("<br />")
            If iPos > 12 Then
                sVI = sVI.Substring(iPos + 6)
                iPos = sVI.IndexOf("<br />")
            End If

            If iPos > 0 Then
                sYear = sVI.Substring(0, iPos)
                StripOutTagsFromHTML(sYear)
                iStart = iPos + 6

                sVI = sVI.Substring(iPos)
                StripOutTagsFromHTML(sVI)
                ' After tags are stripped, the remainder is split on spaces. Exactly four words,
                ' as in "Volume 5 Number 2", give volume 5 and issue 2; otherwise the whole text
                ' fills both columns.
                aVI = sVI.Split(" ")
                If aVI.GetUpperBound(0) = 3 Then
                    sVolume = aVI(1)
                    sIssue = aVI(3)
                Else
                    sVolume = sVI
                    sIssue = sVI
                End If
            End If
        End If

        sTitle = s_ExtractTextBetweenTags(sHTML, "<h1 class=""articleTitle"">", "</h1>")
        sTitle = s_ConvertWhiteSpaceToSpace(sTitle)
        StripOutTagsFromHTML(sTitle)

        sURL = s_ExtractSocSciBotSavedPageURL(sHTML)
        If sURL <> "" Then
            ' Volume and issue from the URL replace those from pubInfo. Splitting on "/" makes
            ' "http:" element 0 and the empty text between the slashes element 1, so elements 5
            ' and 6 are the third and fourth path segments. They are read only when at least eight
            ' elements exist.
            aVI = sURL.Split("/")
            If UBound(aVI) > 6 Then
                sVolume = aVI(5)
                sIssue = aVI(6)
            End If
        End If

        sAbstract = s_ExtractTextBetweenTags(sHTML, "<h2>Abstract</h2>", "</div>")
        sAbstract = s_ConvertWhiteSpaceToSpace(sAbstract)
        StripOutTagsFromHTML(sAbstract)
        StripMultipleSpaces(sAbstract)

        ' References end at the toolbar div. Each bibl div opening becomes "|", so the stripped
        ' text is a |-separated list.
        sReferences = s_ExtractTextBetweenTags(sHTML, "<h2>Works Cited</h2>", "<div class=""toolbar"">")
        sReferences = s_ConvertWhiteSpaceToSpace(sReferences)
        StripMultipleSpaces(sReferences)
        sOutput = sReferences.Replace("<div class=""bibl"">", "|")
        StripOutTagsFromHTML(sOutput)

        ' Unlike the other parser, only a title is required for a row.
        If sTitle <> "" Then
            swOut.WriteLine(sAuthors & vbTab & sYear & vbTab & sTitle & vbTab & sSource & vbTab & sVolume & vbTab & sIssue & vbTab & sURL & _
                            vbTab & sAbstract & vbTab & sReferences & vbTab & sOutput)
        End If
    End Sub

    Public Function s_ExtractSocSciBotSavedPageURL(ByRef sHTML As String) As String
        Dim iStart As Integer
        Dim iEnd As Integer

        iStart = sHTML.IndexOf("http://")
        If iStart > 0 Then
            iEnd = sHTML.IndexOf(vbCr, iStart)
            If iEnd > 0 Then
                Return sHTML.Substring(iStart, iEnd - iStart)
            End If
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Returns the text between the first sStartTag at or after iStartPos and the next sEndTag,
    ''' excluding both tags. iStartPos is ByRef: it is set to the end tag's index on success or -1
    ''' on failure, so callers can loop to collect repeated blocks. A start tag at index 0 counts as
    ''' not found.
    ''' </summary>
    Public Function s_ExtractTextBetweenTags(ByRef sHTML As String, _
                                             ByRef sStartTag As String, _
                                             ByRef sEndTag As String, _
                                             Optional ByRef iStartPos As Integer = Nothing) As String
        Dim iStart As Integer
        Dim iEnd As Integer

        iStart = sHTML.IndexOf(sStartTag, iStartPos)
        If iStart > 0 Then
            iStart += sStartTag.Length
            iEnd = sHTML.IndexOf(sEndTag, iStart)
            If iEnd > 0 Then
                iStartPos = iEnd
                Return sHTML.Substring(iStart, iEnd - iStart)
            End If
        End If
        iStartPos = -1
        Return ""
    End Function

    ''' <summary>
    ''' Picks the stripping routine by length: below 500 characters it uses the repeated-rebuild
    ''' version, otherwise the single-pass StringBuilder version. The argument is ByVal, so the
    ''' caller's string is unchanged.
    ''' </summary>
    Public Function s_StripTagsFromHTML(ByVal sHTML As String) As String
        If sHTML.Length < 500 Then
            StripOutTagsFromHTML(sHTML)
            Return sHTML
        Else
            StripOutTagsFromHTMLLongText(sHTML)
            Return sHTML
        End If
    End Function

    ''' <summary>
    ''' Removes the first "&lt;...&gt;" span and rebuilds the string on each pass. It stops when no
    ''' "&lt;" remains, or when a "&lt;" has no later "&gt;", in which case the rest, including that
    ''' "&lt;", is kept. For example, "a&lt;b&gt;c&lt;i&gt;d" becomes "ac&lt;i&gt;d" and then "acd".
    ''' </summary>
    Public Sub StripOutTagsFromHTML(ByRef sShortText As String)
        Dim iStart As Integer
        Dim iEnd As Integer
        Dim sOutput As String
        Dim sSuffix As String

        Do Until sShortText.Length = 0
            iStart = sShortText.IndexOf("<")
            If iStart < 0 Then Exit Do

            iEnd = sShortText.IndexOf(">", iStart)
            If iEnd < 0 Then Exit Do

            ' When ">" is the last character, Substring(iEnd + 1) yields an empty suffix.
            If iEnd < sShortText.Length Then
                sSuffix = sShortText.Substring(iEnd + 1)
            Else
                sSuffix = ""
            End If

            If iStart > 0 Then
                sOutput = sShortText.Substring(0, iStart)
            Else
                sOutput = ""
            End If

            sShortText = sOutput & sSuffix
        Loop

    End Sub

    ''' <summary>
    ''' Works in a single pass. iIndex holds the position of the last "&gt;" consumed and starts at
    ''' -1, so the first copy begins at 0. Text after an unclosed "&lt;" is dropped, unlike in the
    ''' short-text routine. For "a&lt;b&gt;c", it appends "a", jumps to the "&gt;" at 3, then
    ''' appends "c".
    ''' </summary>
    Public Sub StripOutTagsFromHTMLLongText(ByRef sHTML As String)
        ' Loop through the HTML, assigning the non-tag chars
        ' into a StringBuilder, and don't output any tag.
        Dim sb As New System.Text.StringBuilder(sHTML.Length)
        Dim iStart As Integer
        Dim iIndex As Integer = -1

        Do
            ' do we have a start of a tag?
            iStart = sHTML.IndexOf("<", iIndex + 1)
            If iStart < 0 Then
                ' The guard avoids appending when the last ">" is the final character.
                If iIndex < sHTML.Length - 1 Then sb.Append(sHTML.Substring(iIndex + 1))
                Exit Do
            End If

            ' write to before this tag
            If iStart - iIndex > 1 Then
                sb.Append(sHTML.Substring(iIndex + 1, iStart - iIndex - 1))
            End If

            ' move to end of tag
            iIndex = sHTML.IndexOf(">", iStart)
        Loop Until iIndex < 0

        sHTML = sb.ToString()
    End Sub

    ''' <summary>
    ''' Finds the first meta tag with the given name attribute, then the first content=" after it,
    ''' and returns the text up to the next "/&gt;; 9 is the length of content=". When any search
    ''' fails no Return runs, so the result is Nothing, which compares equal to "" in VB string
    ''' tests.
    ''' </summary>
    Public Function s_ExtractMetaTagContent(ByRef sHTML As String, ByRef sTagName As String) As String
        Dim iStart As Integer
        Dim iEnd As Integer

        iStart = sHTML.IndexOf("<meta name=""" & sTagName & """")
        If iStart > 0 Then

            iStart = sHTML.IndexOf("content=""", iStart)
            If iStart > 0 Then
                iStart += 9
                iEnd = sHTML.IndexOf("""/>", iStart)
                If iEnd > 0 Then
                    Return sHTML.Substring(iStart, iEnd - iStart)
                Else
                End If
            Else
            End If

        Else

        End If
    End Function

    ''' <summary>
    ''' Returns the first space-separated word, after the first word, that is exactly four
    ''' characters and reads as a year from 1901 to 2019; otherwise it returns -1. "Smith J 2010
    ''' Title" gives 2010, while "2010." is skipped because it has five characters.
    ''' </summary>
    Public Function i_ExtractPublicationYear(ByRef sCitation As String) As Integer
        Dim aElements() As String = sCitation.Split(" ")
        Dim i As Integer
        Dim iYear As Integer

        For i = 1 To UBound(aElements)
            If aElements(i).Length = 4 Then
                Try
                    iYear = Val(aElements(i))
                    If iYear > 1900 AndAlso iYear < 2020 Then Return iYear
                Catch ex As Exception
                End Try
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Finds a DOI after "doi:" or "doi ", either preceded by a space or at the very start, trims
    ''' spaces and dots, and cuts at the first space. A cut is accepted only when the part before
    ''' the space is longer than 12 characters; otherwise "" is returned. "x doi:10.1000/xyz123
    ''' more" gives "10.1000/xyz123", whose space is at 14. The result is lower-cased.
    ''' </summary>
    Public Function s_ExtractDoi(ByRef sCitation As String) As String
        Dim sCitLC As String = sCitation.ToLower
        Dim iDoi As Integer
        Dim sDoi As String
        Dim iEnd As Integer

        ' Exits early when the text has no "doi" at all.
        iDoi = sCitLC.IndexOf("doi")
        If iDoi < 0 Then Return ""

        ' The leading space keeps "doi:" from matching inside another word; adding 5 skips the
        ' space and "doi:".
        iDoi = sCitLC.IndexOf(" doi:")
        If iDoi > 0 Then
            sDoi = sCitLC.Substring(iDoi + 5)
        End If
        If sDoi = "" AndAlso sCitLC.IndexOf("doi:") = 0 Then
            sDoi = sCitLC.Substring(4)
        End If
        If sDoi = "" Then
            iDoi = sCitLC.IndexOf(" doi ")
            If iDoi >= 0 Then
                sDoi = sCitLC.Substring(iDoi + 5)
            End If
            If sDoi = "" AndAlso sCitLC.IndexOf("doi ") = 0 Then
                sDoi = sCitLC.Substring(4)
            End If
        End If
        If sDoi = "" Then Return ""

        ' Spaces are trimmed before dots, so "10.1000/abc. " becomes "10.1000/abc." and then
        ' "10.1000/abc".
        sDoi = sDoi.Trim(" "c).Trim("."c)
        If sDoi = "" Then Return ""

        iEnd = sDoi.IndexOf(" ")
        ' With no space at all, the whole trimmed remainder is returned.
        If iEnd > 0 Then
            If iEnd > 12 Then
                sDoi = sDoi.Substring(0, iEnd).Trim("."c)
            Else
                Return ""
            End If
        End If

        Return sDoi
    End Function

    ''' <summary>
    ''' Lower-cases and trims in place, then removes the text up to and including the first "doi:",
    ''' or else a leading "doi :" or one of the two address prefixes; 15 and 18 are those prefix
    ''' lengths. Strings without "doi" come back only lower-cased and trimmed.
    ''' </summary>
    Public Sub CleanDoi(ByRef sDoi As String)
        Dim iStart As Integer

        sDoi = sDoi.ToLower.Trim
        If sDoi.IndexOf("doi") < 0 Then Exit Sub

        iStart = sDoi.IndexOf("doi:")
        If iStart >= 0 Then
            sDoi = sDoi.Substring(iStart + 4).Trim
        ElseIf sDoi.IndexOf("doi :") = 0 Then
            sDoi = sDoi.Substring(5).Trim
        ElseIf sDoi.IndexOf("http://doi.org/") = 0 Then
            sDoi = sDoi.Substring(15).Trim
        ElseIf sDoi.IndexOf("http://dx.doi.org/") = 0 Then
            sDoi = sDoi.Substring(18).Trim
        End If
    End Sub

    ''' <summary>
    ''' Performs the same search as s_ExtractMetaTagContent but ends at "&gt;, for meta tags closed
    ''' without a slash. It also returns Nothing on failure.
    ''' </summary>
    Public Function s_ExtractMetaTagContentNoSlashEnd(ByRef sHTML As String, ByRef sTagName As String) As String
        Dim iStart As Integer
        Dim iEnd As Integer

        iStart = sHTML.IndexOf("<meta name=""" & sTagName & """")
        If iStart > 0 Then

            iStart = sHTML.IndexOf("content=""", iStart)
            If iStart > 0 Then
                iStart += 9
                iEnd = sHTML.IndexOf(""">", iStart)
                If iEnd > 0 Then
                    Return sHTML.Substring(iStart, iEnd - iStart)
                Else
                End If
            Else
            End If

        Else

        End If
    End Function

    ''' <summary>
    ''' Finds sStarterText first, then the first sBeforeText at or after it, and returns the text up
    ''' to the next sAfterText. Anchoring on the starter restricts a common delimiter to one
    ''' section; any miss gives "".
    ''' </summary>
    Public Function s_ExtractTextAfterStarterTextBetweenTwoStrings(ByRef sHTML As String, _
                                                                         ByRef sStarterText As String, _
                                                                         ByRef sBeforeText As String, _
                                                                         ByRef sAfterText As String) As String
        Dim iStart As Integer
        Dim iEnd As Integer

        iStart = sHTML.IndexOf(sStarterText)
        If iStart < 0 Then Return ""

        iStart = sHTML.IndexOf(sBeforeText, iStart)
        If iStart > 0 Then
            iStart += sBeforeText.Length
            iEnd = sHTML.IndexOf(sAfterText, iStart)
            If iEnd > 0 Then
                Return sHTML.Substring(iStart, iEnd - iStart)
            End If
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Works like the above without an anchor. Unlike the other extractors, it accepts a match at
    ''' index 0, and a missing delimiter gives "".
    ''' </summary>
    Public Function s_ExtractTextBetweenTwoStrings(ByRef sHTML As String, _
                                                                         ByRef sBeforeText As String, _
                                                                         ByRef sAfterText As String) As String
        Dim iStart As Integer
        Dim iEnd As Integer

        iStart = sHTML.IndexOf(sBeforeText)
        If iStart = -1 Then
            Return ""
        End If
        iStart += sBeforeText.Length
        iEnd = sHTML.IndexOf(sAfterText, iStart)
        If iEnd < 0 Then
            Return ""
        End If

        Return sHTML.Substring(iStart, iEnd - iStart)
    End Function

    ''' <summary>
    ''' Harvests metadata pages through WebDownload.Download, reading status, headers and body from
    ''' httpClass fields. It appends records through s_ExtractArXivRecords and logs each step to a
    ''' .log file beside the output.
    ''' </summary>
    Public Sub DownloadArXiV_old(ByVal sStartURL As String, _
                             ByRef sSaveFileName As String, _
                             ByRef frmForm As Form)
        Dim sResumptionToken As String
        Dim sURL As String
        Dim iStart As Integer
        Dim iCnt As Integer
        Dim iSec As Integer
        Dim strmWriter As New System.IO.StreamWriter(sSaveFileName)
        Dim strmWriterLog As New System.IO.StreamWriter(sSaveFileName & ".log")

        strmWriter.WriteLine("Identifier" & vbTab & "DateStamp" & vbTab & "SetSpec" & vbTab & "ID" & _
                             vbTab & "Submitter" & vbTab & "Title" & vbTab & "Authors" & vbTab & "Categories" & _
                             vbTab & "Journal" & vbTab & "DOI" & vbTab & "Abstract" & vbTab & "Date" & _
                             vbTab & "Size" & vbTab & "ACMClass" & vbTab & "License" & _
                             vbTab & "Comments" & vbTab & "MscClass" & vbTab & "ReportNo")

        Do
            ' The first request uses the start URL as given; later ones append the token returned
            ' by the previous page.
            If sResumptionToken = "" Then
                sURL = sStartURL
            Else
                sURL = sStartURL & "&resumptionToken=" & sResumptionToken
            End If

            WebDownload.Download(sURL)

            ' On a 503, the wait comes from the Retry-After header value, or 200 seconds if
            ' parsing throws. The token is not updated on this or the timeout branch, so when a
            ' token is held the same page is requested again.
            If httpClass.igHttpResponseType = 503 Then
                strmWriterLog.WriteLine(httpClass.sgResponseHeader)
                iStart = httpClass.sgResponseHeader.IndexOf("Retry-After: ")
                If iStart > 0 Then
                    iStart += 13
                    Try
                        iSec = Val(httpClass.sgResponseHeader.Substring(iStart))
                    Catch ex As Exception
                        iSec = 200
                        strmWriterLog.WriteLine("Exception " & ex.Message)
                    End Try
                    strmWriterLog.WriteLine("Waiting " & iSec & " seconds")
                    System.Threading.Thread.Sleep(iSec * 1000)
                End If
            ElseIf httpClass.sgHTML.IndexOf("The operation has timed out") >= 0 Then
                strmWriterLog.WriteLine("Timed out - waiting " & 100 & " seconds")
                System.Threading.Thread.Sleep(1000 * 100)
            Else

                iCnt += 1
                frmForm.Text = CStr(iCnt) & " " & Format(Now(), "General date") & " " & sResumptionToken
                sResumptionToken = s_ExtractArXivRecords(httpClass.sgHTML, strmWriter)
                strmWriterLog.WriteLine(iCnt & vbTab & Format(Now(), "General date") & vbTab & sResumptionToken)
                ' Pauses five seconds between successful pages.
                System.Threading.Thread.Sleep(1000 * 5)

            End If
        Loop Until sResumptionToken = ""

        strmWriter.Close()
        strmWriterLog.Close()
    End Sub

    ''' <summary>
    ''' Harvests pages until the returned token is empty, optionally resuming from a given token. It
    ''' saves each raw response as a numbered .xml file in sSaveFolder and appends parsed records to
    ''' a tab-separated file, with a .log beside it; the form caption shows progress.
    ''' </summary>
    Public Sub DownloadArXiV(ByVal sStartURL As String, _
                             ByVal sResumptionToken As String, _
                             ByRef sSaveFileName As String, _
                             ByRef sSaveFolder As String, _
                             ByRef frmForm As Form)
        Dim sURL As String
        Dim sResult As String
        Dim iCnt As Integer
        Dim iSec As Integer
        Dim strmWriter As New System.IO.StreamWriter(sSaveFileName)
        Dim strmWriterLog As New System.IO.StreamWriter(sSaveFileName & ".log")
        Dim sParameter As String

        strmWriter.WriteLine("Identifier" & vbTab & "DateStamp" & vbTab & "SetSpec" & vbTab & "ID" & _
                             vbTab & "Submitter" & vbTab & "Title" & vbTab & "Authors" & vbTab & "Categories" & _
                             vbTab & "Journal" & vbTab & "DOI" & vbTab & "Abstract" & vbTab & "Date" & _
                             vbTab & "Size" & vbTab & "ACMClass" & vbTab & "License" & _
                             vbTab & "Comments" & vbTab & "MscClass" & vbTab & "ReportNo")

        If Not System.IO.Directory.Exists(sSaveFolder) Then
            System.IO.Directory.CreateDirectory(sSaveFolder)
        End If


        ' sStartURL must contain "&". Text from the first "&" is kept as the query parameters,
        ' used only while no token is held; later requests send just the base plus
        ' resumptionToken. Without "&", IndexOf returns -1 and Substring throws.
        sParameter = sStartURL.Substring(sStartURL.IndexOf("&"))
        sStartURL = sStartURL.Substring(0, sStartURL.IndexOf("&"))

        Do
            ' The counter rises on every attempt, including failed ones, so file numbers and
            ' logged counts include retries.
            iCnt += 1
            If sResumptionToken = "" Then
                sURL = sStartURL & sParameter
            Else
                sURL = sStartURL & "&resumptionToken=" & sResumptionToken
            End If

            sResult = FileDownload.s_DownloadTextURL(sURL, _
                                                          sSaveFolder & "\" & iCnt & ".xml", 300)

            ' An empty result is logged and followed by a 100-second wait. The token is unchanged,
            ' so with a token held the same page is retried.
            If sResult = "" Then
                strmWriterLog.WriteLine("Empty response")
                iSec = 100
                System.Threading.Thread.Sleep(iSec * 1000)
            ElseIf sResult.IndexOf("The operation has timed out") >= 0 Then
                strmWriterLog.WriteLine("Timed out - waiting " & 100 & " seconds")
                System.Threading.Thread.Sleep(1000 * 100)
            Else
                frmForm.Text = CStr(iCnt) & " " & Format(Now(), "General date") & " " & sResumptionToken
                sResumptionToken = s_ExtractArXivRecords(sResult, strmWriter)
                strmWriterLog.WriteLine(iCnt & vbTab & Format(Now(), "General date") & vbTab & sResumptionToken)
                ' Pauses twenty seconds between successful pages.
                System.Threading.Thread.Sleep(1000 * 20)
            End If
        Loop Until sResumptionToken = ""

        strmWriter.Close()
        strmWriterLog.Close()
    End Sub

    ''' <summary>
    ''' Runs the record parser on one saved XML file, writing the same header and rows, and shows
    ''' the resumption token it found, so parsing can be checked without downloading.
    ''' </summary>
    Public Sub TestArXivExtract(ByVal sArXivXMLFile As String, ByRef sSaveFileName As String)
        Dim strmWriter As New System.IO.StreamWriter(sSaveFileName)
        Dim strmReader As System.IO.StreamReader
        Dim sXml As String
        Dim sResumptionToken As String

        strmWriter.WriteLine("Identifier" & vbTab & "DateStamp" & vbTab & "SetSpec" & vbTab & "ID" & _
                             vbTab & "Submitter" & vbTab & "Title" & vbTab & "Authors" & vbTab & "Categories" & _
                             vbTab & "Journal" & vbTab & "DOI" & vbTab & "Abstract" & vbTab & "Date" & _
                             vbTab & "Size" & vbTab & "ACMClass" & vbTab & "License" & _
                             vbTab & "Comments" & vbTab & "MscClass" & vbTab & "ReportNo")


        strmReader = New System.IO.StreamReader(sArXivXMLFile)
        sXml = strmReader.ReadToEnd
        strmReader.Close()
        sResumptionToken = s_ExtractArXivRecords(sXml, strmWriter)
        MsgBox(sResumptionToken & " is resumption token")
        strmWriter.Close()

    End Sub

End Module
