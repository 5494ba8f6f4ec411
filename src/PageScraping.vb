' Turns saved web pages and text exports into tab-separated files. Each public entry point opens
' its output writers and writes a header row. It then walks the input folder: recursively for the
' two HTML scrapers, and only the top level for the .txt records. Every file is read whole and its
' fields are cut out by finding marker strings with IndexOf and Substring. One row is written per
' page, review comment or matched record. The writers are shared by every call down the chain, and
' they are closed only after the whole walk returns.
Imports System.IO
Imports System.Text

Partial Module PageScraping
#Region "Drugs.com"
    ''' <summary>
    ''' Creates the four output files, overwriting any existing ones, each as UTF-8 with its header
    ''' row. It then scans the whole folder tree into them and closes them. The three reference
    ''' files get one row per reference found. The main file gets one row per page.
    ''' </summary>
    Sub DrugsComExtractInfo(ByRef sRootFolder As String, ByRef sDrugsComSaveFileName As String, _
           ByRef sSaveRefList1 As String, ByRef sSaveRefList2 As String, ByRef sSaveRefListIDs As String, _
           ByRef frmSearch As Search)
        Dim swDrugsComOut As New StreamWriter(sDrugsComSaveFileName, False, System.Text.Encoding.UTF8)
        swDrugsComOut.WriteLine("URL" & vbTab & "Title" & vbTab & "Description" & vbTab & "Keywords" & vbTab & "Drug" & vbTab & _
            "Class" & vbTab & "Brands" & vbTab & "GenericName" & vbTab & "CAS" & vbTab & "Publications")
        Dim swDrugsComRefList1 As New StreamWriter(sSaveRefList1, False, System.Text.Encoding.UTF8)
        swDrugsComRefList1.WriteLine("URL" & vbTab & "PubMed" & vbTab & "Doi" & vbTab & "Reference" & vbTab & _
               "Authors" & vbTab & "PubYear" & vbTab & "Title" & vbTab & "Source" & vbTab & "Volume" & vbTab & "PartPages")
        Dim swDrugsComRefList2 As New StreamWriter(sSaveRefList2, False, System.Text.Encoding.UTF8)
        swDrugsComRefList2.WriteLine("URL" & vbTab & "PubMed" & vbTab & "Doi" & vbTab & "Reference" & vbTab & _
               "Authors" & vbTab & "PubYear" & vbTab & "Title" & vbTab & "Source" & vbTab & "Volume" & vbTab & "PartPages")
        Dim swDrugsComRefListID As New StreamWriter(sSaveRefListIDs, False, System.Text.Encoding.UTF8)
        swDrugsComRefListID.WriteLine("URL" & vbTab & "PubMed" & vbTab & "Doi" & vbTab & "Reference")
        ' All four writers must stay open until the recursive walk finishes, because every page
        ' appends to them.
        ExtractDrugsComInfo(sRootFolder, swDrugsComOut, swDrugsComRefList1, swDrugsComRefList2, swDrugsComRefListID, frmSearch)
        swDrugsComOut.Close()
        swDrugsComRefList1.Close()
        swDrugsComRefList2.Close()
        swDrugsComRefListID.Close()
        ' Lets the form repaint after the last progress update.
        System.Windows.Forms.Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Processes the .htm files of this folder before descending depth-first into each subfolder
    ''' with the same writers. Files with other extensions are never read.
    ''' </summary>
    Private Sub ExtractDrugsComInfo(ByRef sFolder As String, _
    ByRef swDrugsComOut As StreamWriter, ByRef swDrugsComRefList1 As StreamWriter, _
    ByRef swDrugsComRefList2 As StreamWriter, ByRef swDrugsComRefListID As StreamWriter, _
    ByRef frmSearch As Search)
        Dim sFile As String
        Dim sSubFolder As String
        For Each sFile In Directory.GetFiles(sFolder, "*.htm")
            ExtractDrugsComInfoFromSocSciBotSavedPage(sFile, swDrugsComOut, swDrugsComRefList1, _
             swDrugsComRefList2, swDrugsComRefListID, frmSearch)
        Next
        For Each sSubFolder In Directory.GetDirectories(sFolder)
            ExtractDrugsComInfo(sSubFolder, swDrugsComOut, swDrugsComRefList1, swDrugsComRefList2, _
            swDrugsComRefListID, frmSearch)
        Next
    End Sub

    ''' <summary>
    ''' Reads one saved page and hands its text to the parser, updating the form caption every 100
    ''' files.
    ''' </summary>
    Private Sub ExtractDrugsComInfoFromSocSciBotSavedPage(ByRef sHTMLFile As String, _
     ByRef swDrugsComOut As StreamWriter, ByRef swDrugsComRefList1 As StreamWriter, _
     ByRef swDrugsComRefList2 As StreamWriter, ByRef swDrugsComRefListID As StreamWriter, ByRef frmSearch As Search)
        Dim sHTMLContent As String
        ' The Static counter keeps its value for the life of the process. It is never reset, so a
        ' second run in the same session continues the count.
        Static iDrugsComFileCount As Integer
        iDrugsComFileCount = iDrugsComFileCount + 1
        If iDrugsComFileCount Mod 100 = 0 Then
            frmSearch.Text = iDrugsComFileCount & " Drugs.com files processed"
            System.Windows.Forms.Application.DoEvents()
        End If
        ' ReadToEnd loads the whole file into memory. The reader is closed before parsing starts.
        With New StreamReader(sHTMLFile)
            sHTMLContent = .ReadToEnd
            .Close()
        End With
        ExtractDrugsComInfoAspectsFromSocSciBotSavedPage(sHTMLContent, swDrugsComOut, swDrugsComRefList1, swDrugsComRefList2, swDrugsComRefListID)
    End Sub

    ''' <summary>
    ''' Despite its name, sHTMLFile holds the page text, not a path. The method pulls the page
    ''' metadata and drug fields from it. It then tries four reference layouts in a fixed order and
    ''' uses the first one whose section is non-empty. Each reference goes both into the "|"-joined
    ''' Publications column and into the three reference files.
    ''' </summary>
    Private Sub ExtractDrugsComInfoAspectsFromSocSciBotSavedPage(ByRef sHTMLFile As String, _
     ByRef swDrugsComOut As StreamWriter, ByRef swDrugsComRefList1 As StreamWriter, _
     ByRef swDrugsComRefList2 As StreamWriter, ByRef swDrugsComRefListID As StreamWriter)
        Dim iRefCounter As Integer
        Dim iPos As Integer
        Dim iPos2 As Integer
        Dim sCAS As String
        Dim sURL As String
        Dim sTitle As String
        Dim sDescription As String
        Dim sKeywords As String
        Dim sDrug As String
        Dim sClass As String
        Dim sDrugBrands As String
        Dim sGenericName As String
        Dim sRefSection As String
        Dim sPublication As String
        Dim sRest As String
        Dim iPos3 As Integer
        Dim bProceed As Boolean = False
        Dim sbPublications As New StringBuilder(10000)

        ' The page URL is taken as the first "http" in the text up to the next carriage return. A
        ' page without either is skipped completely, and no row is written for it.
        iPos = sHTMLFile.IndexOf("http")
        If iPos < 0 Then Exit Sub
        iPos2 = iPos
        iPos2 = sHTMLFile.IndexOf(vbCr, iPos2)
        If iPos2 < 0 Then Exit Sub
        sURL = sHTMLFile.Substring(iPos, iPos2 - iPos)
        iPos = iPos2

        ' Each field is the text between a fixed opening marker and a closing marker, passed
        ' through s_StripLfCrTab. The meta fields end at the next double quote. The labelled
        ' fields (Class, CAS, Brands) end at the next "<".
        sTitle = s_StripLfCrTab(s_TextInMiddle(sHTMLFile, "<title>", "</title>"))
        sDescription = s_StripLfCrTab(s_TextInMiddle(sHTMLFile, "<meta name=""description"" content=""", """")).Trim
        sKeywords = s_StripLfCrTab(s_TextInMiddle(sHTMLFile, "<meta name=""keywords"" content=""", """")).Trim
        sDrug = s_StripLfCrTab(s_TextInMiddle(sHTMLFile, "<div class='pronounce-title clearAfter'><h1>", "</h1>")).Trim
        sClass = s_StripLfCrTab(s_TextInMiddle(sHTMLFile, "<b>Class:</b>", "<")).Trim
        sCAS = s_StripLfCrTab(s_TextInMiddle(sHTMLFile, "<b>CAS Number:</b>", "<")).Trim
        sDrugBrands = s_StripLfCrTab(s_TextInMiddle(sHTMLFile, "<b>Brands:</b>", "<")).Trim
        ' Generic Name runs to the closing paragraph tag, so it is tag-stripped and then trimmed
        ' further below.
        sGenericName = s_StripTagsFromHTML(s_StripLfCrTab(s_TextInMiddle(sHTMLFile, "<b>Generic Name:</b>", "</p>"))).Trim
        ' Keeps only the text before the first "<br />", but only when that marker is not at
        ' position 0.
        iPos = sGenericName.IndexOf("<br />")
        If iPos > 0 Then
            sGenericName = sGenericName.Substring(0, iPos)
        End If
        ' Strips tags a second time if a link tag is still present.
        iPos = sGenericName.IndexOf("<a href=")
        If iPos >= 0 Then
            sGenericName = s_StripTagsFromHTML(sGenericName)
        End If

        ' First layout: a section under an h2 References heading, up to the next closing div.
        sRefSection = s_StripLfCrTab(s_TextInMiddle(sHTMLFile, "<h2>References</h2>", "</div>"))

        If sRefSection <> "" Then
            'type ~~~~~~~~~~~~~~~~~~~~~~~~~~ CAREFUL - bottom type is different, uses <h4>
            '<h2>References</h2> 
            iRefCounter = 1
            ' Each reference starts at an anchor whose id begins with "r".
            iPos = sRefSection.IndexOf("<a id=""r")
            Do While iPos >= 0
                ' Skips 26 characters past the anchor start, then finds the paragraph. The
                ' reference text starts after the first ". ", which drops the leading number.
                ' Example: "<p>1. Smith J. Drug X.</p>" gives "Smith J. Drug X.".
                iPos = sRefSection.IndexOf("<p>", iPos + 26)
                If iPos < 0 Then Exit Do
                iPos = sRefSection.IndexOf(". ", iPos)
                If iPos < 0 Then Exit Do
                iPos = iPos + 2
                iPos2 = sRefSection.IndexOf("</p>", iPos)
                If iPos2 < 0 Then Exit Do
                ' A "|" goes before every reference except the first, so three references become
                ' "A|B|C".
                If iRefCounter > 1 Then sbPublications.Append("|")
                sPublication = sRefSection.Substring(iPos, iPos2 - iPos).Trim
                ' Right single quote entities become plain apostrophes, and empty superscript tags
                ' are dropped.
                If sPublication.IndexOf("&rsquo;") >= 0 Then
                    sPublication = sPublication.Replace("&rsquo;", "'")
                End If
                If sPublication.IndexOf("<sup></sup>") >= 0 Then
                    sPublication = sPublication.Replace("<sup></sup>", "")
                End If
                sbPublications.Append(sPublication)
                PrintReferenceFormats(sURL, sPublication, swDrugsComRefList1, swDrugsComRefList2, swDrugsComRefListID)
                iPos = iPos2
                iRefCounter = iRefCounter + 1
                ' The search for the next anchor resumes just past the closing paragraph tag of
                ' the current reference.
                iPos = sRefSection.IndexOf("<a id=""r", iPos + 3)
            Loop
        Else
            ' Second layout: references under the h4 heading with id refs. Each is a paragraph
            ' whose id starts with "ref".
            sRefSection = s_StripLfCrTab(s_TextInMiddle(sHTMLFile, "<h4 id=""refs"">References</h4>", "</div>"))

            If sRefSection <> "" Then
                'type
                '<h4 id="refs">References</h4> <p id="ref1">1. &ldquo;Concerta.&rdquo; Mayo Clinic. Sep. 22, 2015. https://www.mayoclinic.org/drugs-supplements/methylphenidate-oral-route/proper-use/drg-20069419 (Accessed Oct. 4, 2016).</p>
                iRefCounter = 1
                iPos = sRefSection.IndexOf("<p id=""ref")
                Do While iPos >= 0
                    ' Skips 10 characters into the opening tag, then moves to its closing ">". The
                    ' text starts after the number's ". ".
                    iPos = sRefSection.IndexOf(">", iPos + 10)
                    If iPos < 0 Then Exit Do
                    iPos = sRefSection.IndexOf(". ", iPos)
                    If iPos < 0 Then Exit Do
                    iPos = iPos + 2
                    iPos2 = sRefSection.IndexOf("</p>", iPos)
                    If iPos2 < 0 Then Exit Do
                    If iRefCounter > 1 Then sbPublications.Append("|")
                    sPublication = sRefSection.Substring(iPos, iPos2 - iPos).Trim
                    If sPublication.IndexOf("&rsquo;") >= 0 Then
                        sPublication = sPublication.Replace("&rsquo;", "'")
                    End If
                    If sPublication.IndexOf("<sup></sup>") >= 0 Then
                        sPublication = sPublication.Replace("<sup></sup>", "")
                    End If
                    ' Turns a quoted title into italics. The last double quote becomes "</i>", the
                    ' quote before it becomes "<i>", and any quotes left are removed. Example:
                    ' "\"Concerta.\" Mayo Clinic." becomes "<i>Concerta.</i> Mayo Clinic.".
                    iPos3 = sPublication.LastIndexOf("""")
                    If iPos3 > 0 AndAlso iPos3 < sPublication.Length Then
                        sPublication = sPublication.Substring(0, iPos3) & "</i>" & sPublication.Substring(iPos3 + 1)
                    ElseIf iPos3 > 0 Then
                        sPublication = sPublication.Substring(0, iPos3) & "</i>"
                    End If
                    iPos3 = sPublication.LastIndexOf("""")
                    ' A remaining quote at position 0 is replaced by a leading "<i>".
                    If iPos3 = 0 Then
                        sPublication = "<i>" & sPublication.Substring(iPos3 + 1)
                    End If
                    If iPos3 > 0 Then
                        sPublication = sPublication.Substring(0, iPos3) & "<i>" & sPublication.Substring(iPos3 + 1)
                    End If
                    ' Removes any quotes left after the pair has been converted, so only the last
                    ' two quotes ever become tags.
                    If sPublication.LastIndexOf("""") >= 0 Then
                        sPublication = sPublication.Replace("""", "")
                    End If
                    sbPublications.Append(sPublication)
                    PrintReferenceFormats(sURL, sPublication, swDrugsComRefList1, swDrugsComRefList2, swDrugsComRefListID)
                    iPos = iPos2
                    iRefCounter = iRefCounter + 1
                    iPos = sRefSection.IndexOf("<p id=""ref", iPos + 3)
                Loop
            Else
                'Old type
                '<h4>References for Type 1 Diabetes Mellitus</h4><div style="column-count:2"><ul><li><a href="http://www.diabetesresearch.org/research/clinical-trials/alefacept-for-treatment-of-type-1-diabetes">"Alefacept for the Treatment of Type 1 Diabetes."</a>  
                '</li> <li><a href="http://www.diabetesresearch.org/research/clinical-trials/interleukin-1-beta-silencing-rna-for-treatment-of-type-1-diabetes">"Interleukin-1 Beta Silencing RNA for the Treatment of Type 1 Diabetes."</a>  
                '    Nature Publishing Group. Retrieved 2014-12-27.
                '</li>...
                'type 2 ~~~~~~~~~~~~~~~~~~~~~~~~~~ CAREFUL - top type is different, uses <h3>
                '<h3>  References</h3>  <p>1. To see references for a primary source, visit the link for that source in the reference article.</p>  <p>2. ...</p>  <p>3. https://www.ncbi.nlm.nih.gov/m/pubmed/29237802/</p>
                iPos = sHTMLFile.IndexOf("<h4>References for ")
                ' Third layout: one or more sections headed "References for ...". sRest starts at
                ' the first such heading, or is empty, which sends control to the fourth layout.
                If iPos >= 0 Then
                    sRest = sHTMLFile.Substring(iPos)
                Else
                    sRest = ""
                End If
                ' Takes the first section, up to its closing div, as the starting sRefSection for
                ' the section loop.
                sRefSection = s_StripLfCrTab(s_TextInMiddle(sRest, "<h4>References for ", "</div>"))

                If sRefSection <> "" Then
                    iRefCounter = 1
                    ' Each pass handles one section's list items. It then moves sRest forward and
                    ' extracts the next section. The loop ends when no section text is found.
                    Do While sRefSection <> ""
                        ' iRefCounter is set once for all sections, so a "|" is also added between
                        ' the last reference of one section and the first of the next.
                        iPos = sRefSection.IndexOf("<li>")
                        Do While iPos >= 0
                            ' Skips the 4 characters of "<li>". Each reference is the whole list
                            ' item text, including any link markup.
                            iPos = iPos + 4
                            iPos2 = sRefSection.IndexOf("</li>", iPos)
                            If iPos2 < 0 Then Exit Do

                            If iRefCounter > 1 Then sbPublications.Append("|")
                            sPublication = sRefSection.Substring(iPos, iPos2 - iPos).Trim
                            If sPublication.IndexOf("&rsquo;") >= 0 Then
                                sPublication = sPublication.Replace("&rsquo;", "'")
                            End If
                            If sPublication.IndexOf("<sup></sup>") >= 0 Then
                                sPublication = sPublication.Replace("<sup></sup>", "")
                            End If
                            ' Applies the same quote-to-italics conversion as the second layout.
                            ' For example, a link whose text is "Title." ends up as <i>Title.</i>.
                            iPos3 = sPublication.LastIndexOf("""")
                            If iPos3 > 0 AndAlso iPos3 < sPublication.Length Then
                                sPublication = sPublication.Substring(0, iPos3) & "</i>" & sPublication.Substring(iPos3 + 1)
                            ElseIf iPos3 > 0 Then
                                sPublication = sPublication.Substring(0, iPos3) & "</i>"
                            End If
                            iPos3 = sPublication.LastIndexOf("""")
                            If iPos3 = 0 Then
                                sPublication = "<i>" & sPublication.Substring(iPos3 + 1)
                            End If
                            If iPos3 > 0 Then
                                sPublication = sPublication.Substring(0, iPos3) & "<i>" & sPublication.Substring(iPos3 + 1)
                            End If
                            If sPublication.LastIndexOf("""") >= 0 Then
                                sPublication = sPublication.Replace("""", "")
                            End If
                            sbPublications.Append(sPublication)

                            PrintReferenceFormats(sURL, sPublication, swDrugsComRefList1, swDrugsComRefList2, swDrugsComRefListID)
                            iPos = iPos2
                            iRefCounter = iRefCounter + 1
                            ' Looks for the next list item starting just past this item's closing
                            ' tag.
                            iPos = sRefSection.IndexOf("<li>", iPos + 3)
                        Loop
                        ' Drops the first sRefSection.Length characters of sRest before searching
                        ' for the next heading.
                        sRest = sRest.Substring(sRefSection.Length)
                        sRefSection = s_StripLfCrTab(s_TextInMiddle(sRest, "<h4>References for ", "</div>"))
                    Loop

                Else
                    '<p> 1. To see references for a primary source, visit the link for that source in the reference article.</p> 
                    '<p> 2. To see a list of references for this article, visit the original article: figure. Avoidance of Opioids in Postpartum Women for Pain Management.</p> 
                    '<p> 3. https://www.ncbi.nlm.nih.gov/m/pubmed/9707083/</p>  <p> 4. https://www.ncbi.nlm.nih.gov/m/pubmed/11169326/</p> 
                    sRefSection = s_StripLfCrTab(s_TextInMiddle(sHTMLFile, "<h3>  References</h3>", "<h3>"))
                    ' Fourth layout: numbered paragraphs under an h3 References heading, ending at
                    ' the next h3. This layout starts scanning at the first "1. ".
                    iRefCounter = 1
                    iPos = sRefSection.IndexOf("1. ")
                    Do While iPos >= 0
                        ' On the first pass this finds the ". " of "1. " itself. Later passes find
                        ' the first ". " after the next "<p>".
                        iPos = sRefSection.IndexOf(". ", iPos)
                        If iPos < 0 Then Exit Do
                        iPos = iPos + 2
                        iPos2 = sRefSection.IndexOf("</p>", iPos)
                        If iPos2 < 0 Then Exit Do
                        If iRefCounter > 1 Then sbPublications.Append("|")
                        sPublication = sRefSection.Substring(iPos, iPos2 - iPos).Trim
                        If sPublication.IndexOf("&rsquo;") >= 0 Then
                            sPublication = sPublication.Replace("&rsquo;", "'")
                        End If
                        If sPublication.IndexOf("<sup></sup>") >= 0 Then
                            sPublication = sPublication.Replace("<sup></sup>", "")
                        End If
                        ' Only this layout strips HTML tags from the reference. A linked entry
                        ' such as "3. <a ...>url</a>" is reduced to the bare URL text.
                        If sPublication.IndexOf("<") >= 0 Then
                            sPublication = s_StripTagsFromHTML(sPublication)
                        End If
                        iPos3 = sPublication.LastIndexOf("""")
                        If iPos3 > 0 AndAlso iPos3 < sPublication.Length Then
                            sPublication = sPublication.Substring(0, iPos3) & "</i>" & sPublication.Substring(iPos3 + 1)
                        ElseIf iPos3 > 0 Then
                            sPublication = sPublication.Substring(0, iPos3) & "</i>"
                        End If
                        iPos3 = sPublication.LastIndexOf("""")
                        If iPos3 = 0 Then
                            sPublication = "<i>" & sPublication.Substring(iPos3 + 1)
                        End If
                        If iPos3 > 0 Then
                            sPublication = sPublication.Substring(0, iPos3) & "<i>" & sPublication.Substring(iPos3 + 1)
                        End If
                        If sPublication.LastIndexOf("""") >= 0 Then
                            sPublication = sPublication.Replace("""", "")
                        End If

                        sbPublications.Append(sPublication)

                        PrintReferenceFormats(sURL, sPublication, swDrugsComRefList1, swDrugsComRefList2, swDrugsComRefListID)
                        iPos = iPos2
                        iRefCounter = iRefCounter + 1
                        ' Moves on to the next paragraph after this one's closing tag. References
                        ' without a numbered ". " prefix still lose their text up to the first ".
                        ' ".
                        iPos = sRefSection.IndexOf("<p>", iPos + 3)
                    Loop
                End If
            End If
        End If

        ' Exactly one row is written per page that has a URL line, even when no reference layout
        ' matched. In that case the Publications column is empty.
        swDrugsComOut.WriteLine(sURL & vbTab & sTitle & vbTab & sDescription & vbTab & sKeywords & vbTab & sDrug & vbTab & _
               sClass & vbTab & sDrugBrands & vbTab & sGenericName & vbTab & sCAS & vbTab & sbPublications.ToString)
    End Sub

    ''' <summary>
    ''' Writes one reference to all three reference files, tagged with the page URL. ParseReference
    ''' is called once with mode 1 and once with mode 2, then ParseReferenceForIDs is called. The
    ''' same local variables receive each call's results before each write.
    ''' </summary>
    Private Sub PrintReferenceFormats(ByRef sURL As String, ByRef sReference As String, _
     ByRef swDrugsComRefList1 As StreamWriter, ByRef swDrugsComRefList2 As StreamWriter, ByRef swDrugsComRefListID As StreamWriter)
        Dim sAuthors As String
        Dim sPubYear As String
        Dim sTitle As String
        Dim sSource As String
        Dim sVolume As String
        Dim sPages As String
        Dim sPMID As String
        Dim sDOI As String

        ParseReference(sReference, 1, sAuthors, sPubYear, sTitle, sSource, sVolume, sPages, sPMID, sDOI)
        swDrugsComRefList1.WriteLine(sURL & vbTab & sDOI & vbTab & sPMID & vbTab & sReference & vbTab & _
            sAuthors & vbTab & sPubYear & vbTab & sTitle & vbTab & sSource & vbTab & sVolume & vbTab & sPages)
        ParseReference(sReference, 2, sAuthors, sPubYear, sTitle, sSource, sVolume, sPages, sPMID, sDOI)
        swDrugsComRefList2.WriteLine(sURL & vbTab & sDOI & vbTab & sPMID & vbTab & sReference & vbTab & _
        sAuthors & vbTab & sPubYear & vbTab & sTitle & vbTab & sSource & vbTab & sVolume & vbTab & sPages)

        ParseReferenceForIDs(sReference, sPMID, sDOI)
        swDrugsComRefListID.WriteLine(sURL & vbTab & sDOI & vbTab & sPMID & vbTab & sReference)
    End Sub

#End Region

#Region "Reevoo (www.reevoo.com)"
    ''' <summary>
    ''' Opens the review output with StreamWriter's default encoding and writes the header. It walks
    ''' the folder tree and then closes the file. Each output row is one pros or cons comment,
    ''' marked 1 or -1.
    ''' </summary>
    Public Sub ExtractReevooAspects(ByRef sRootFolder As String, _
ByRef sSaveFileName As String, ByRef frmSearch As Search)
        Dim swOut As New StreamWriter(sSaveFileName)
        swOut.WriteLine("Pos(1) or neg (-1)" & vbTab & "Comment" & vbTab & "Type" & vbTab & "Product" & vbTab & "Score")
        ' Calls the private overload with the same name, which takes the open writer instead of a
        ' file name.
        ExtractReevooAspects(sRootFolder, swOut, frmSearch)
        swOut.Close()
    End Sub

    ''' <summary>
    ''' Processes the .htm files of this folder and then recurses into each subfolder, sharing one
    ''' writer.
    ''' </summary>
    Private Sub ExtractReevooAspects(ByRef sFolder As String, _
    ByRef swOut As StreamWriter, ByRef frmSearch As Search)
        Dim sFile As String
        Dim sSubFolder As String
        For Each sFile In Directory.GetFiles(sFolder, "*.htm")
            ExtractReevooAspectsFromSocSciBotSavedPage(sFile, swOut, frmSearch)
        Next
        For Each sSubFolder In Directory.GetDirectories(sFolder)
            ExtractReevooAspects(sSubFolder, swOut, frmSearch)
        Next
    End Sub

    Private Sub ExtractReevooAspectsFromSocSciBotSavedPage( _
         ByRef sHTMLFile As String, ByRef swOut As StreamWriter, ByRef frmSearch As Search)
        Dim sHTMLContent As String
        ' This Static counter is separate from the drug page counter and also lasts for the whole
        ' process.
        Static iReevooFileCount As Integer
        iReevooFileCount = iReevooFileCount + 1
        If iReevooFileCount Mod 100 = 0 Then
            frmSearch.Text = iReevooFileCount & " files processed"
            System.Windows.Forms.Application.DoEvents()
        End If
        With New StreamReader(sHTMLFile)
            sHTMLContent = .ReadToEnd
            .Close()
        End With
        ' Only pages containing the customer review heading text after position 0 are parsed.
        ' Other pages are read and then ignored.
        If sHTMLContent.IndexOf("Some customer reviews of") > 0 Then
            ExtractReevooAspectsFromSocSciBotSavedReviewPage(sHTMLContent, swOut)
        End If
    End Sub

    ''' <summary>
    ''' Finds the product type and name once per page from the breadcrumb. It then loops over the
    ''' review blocks in document order, taking score, pros and cons from each. A missing marker
    ''' anywhere ends the scan of that page.
    ''' </summary>
    Private Sub ExtractReevooAspectsFromSocSciBotSavedReviewPage( _
      ByRef sHTMLFile As String, ByRef swOut As StreamWriter)
        Dim iPos As Integer
        Dim iPos2 As Integer
        Dim sType As String
        Dim sName As String
        Dim sScore As String
        Dim sPros As String
        Dim sCons As String
        Dim sLCPros As String
        Dim sLCCons As String
        iPos = sHTMLFile.IndexOf("<a href=""/categories"">All products</a>")
        If iPos < 0 Then Exit Sub
        ' Product type is the text of the first product_type link after the "All products"
        ' breadcrumb link.
        iPos = sHTMLFile.IndexOf("/browse/product_type/", iPos + 14)
        If iPos < 0 Then Exit Sub
        iPos = sHTMLFile.IndexOf(">", iPos)
        If iPos < 0 Then Exit Sub
        iPos = iPos + 1
        iPos2 = sHTMLFile.IndexOf("</a>", iPos)
        If iPos2 < 0 Then Exit Sub
        sType = sHTMLFile.Substring(iPos, iPos2 - iPos)
        iPos = iPos2 + 4
        iPos = sHTMLFile.IndexOf("<li class=""last productName"">", iPos)
        If iPos < 0 Then Exit Sub
        ' Skips the 29 characters of the opening tag, so the name is the list item's inner text.
        iPos = iPos + 29
        iPos2 = sHTMLFile.IndexOf("</li>", iPos)
        If iPos2 < 0 Then Exit Sub
        sName = sHTMLFile.Substring(iPos, iPos2 - iPos)
        iPos = iPos2 + 4


        Dim bProceedPros As Boolean
        Dim bProceedCons As Boolean
        Do

            iPos = sHTMLFile.IndexOf("<div class=""review comment", iPos)
            If iPos < 0 Then Exit Do
            ' The score is the text between "Score is " and " out of ". Adding 17 skips the marker
            ' and the following space. Example: title="Score is 8 out of 10" gives "8".
            Dim iPos3 As Integer = sHTMLFile.IndexOf(" title=""Score is", iPos)
            If iPos3 < 0 Then Exit Do
            iPos3 = iPos3 + 17
            Dim iPos4 As Integer = sHTMLFile.IndexOf(" out of ", iPos3)
            If iPos4 < 0 Then Exit Do
            sScore = sHTMLFile.Substring(iPos3, iPos4 - iPos3)
            iPos = iPos4 + 4

            iPos = sHTMLFile.IndexOf("<dd class=""pros"">", iPos)
            If iPos < 0 Then Exit Do
            ' Skips the 17-character opening pros tag and takes its text up to the closing dd.
            ' Cons are read the same way.
            iPos = iPos + 17
            iPos2 = sHTMLFile.IndexOf("</dd>", iPos)
            If iPos2 < 0 Then Exit Do
            sPros = sHTMLFile.Substring(iPos, iPos2 - iPos)
            iPos = iPos2 + 4

            iPos = sHTMLFile.IndexOf("<dd class=""cons"">", iPos)
            If iPos < 0 Then Exit Do
            iPos = iPos + 17
            iPos2 = sHTMLFile.IndexOf("</dd>", iPos)
            If iPos2 < 0 Then Exit Do
            sCons = sHTMLFile.Substring(iPos, iPos2 - iPos)
            iPos = iPos2 + 4
            ' Both sides are written unless a filter below recognises a placeholder answer.
            bProceedPros = True
            bProceedCons = True
            sPros = s_CleanTextFromTabCrLf(sPros).Trim
            sLCPros = sPros.ToLower
            sCons = s_CleanTextFromTabCrLf(sCons).Trim
            sLCCons = sCons.ToLower

            ' Short cons that only say there was nothing to report are dropped. The length limits
            ' keep longer comments that merely contain these words. Examples: "None" (4
            ' characters) and "Nothing really" (14) are dropped, while a 30-character cons
            ' containing "nothing" is kept.
            If sLCCons.IndexOf("none") >= 0 AndAlso sCons.Length <= 16 Then
                bProceedCons = False
            End If
            If sLCCons.IndexOf("nothing") >= 0 AndAlso sCons.Length <= 16 Then
                bProceedCons = False
            End If
            ' "no" only counts when the whole cons is at most 3 characters, such as "No" or "No.".
            If sLCCons.IndexOf("no") >= 0 AndAlso sCons.Length <= 3 Then
                bProceedCons = False
            End If
            If sLCCons.IndexOf("not find any") >= 0 AndAlso sCons.Length <= 21 Then
                bProceedCons = False
            End If
            If sLCCons.IndexOf("not found ") >= 0 AndAlso sCons.Length <= 21 Then
                bProceedCons = False
            End If
            If sLCCons.IndexOf("haven't found ") >= 0 AndAlso sCons.Length <= 21 Then
                bProceedCons = False
            End If
            If sLCCons.IndexOf("reviewer left no comment") >= 0 AndAlso sCons.Length <= 50 Then
                bProceedCons = False
            End If
            ' Pros are filtered only for the empty-review placeholder text.
            If sLCPros.IndexOf("reviewer left no comment") >= 0 AndAlso sPros.Length <= 50 Then
                bProceedPros = False
            End If
            If bProceedPros Then
                ' Pros are written with sentiment 1 and cons with -1. Both rows carry the same
                ' type, product and score.
                swOut.WriteLine("1" & vbTab & sPros & vbTab & sType & vbTab & sName & vbTab & sScore)
            End If
            If bProceedCons Then
                swOut.WriteLine("-1" & vbTab & sCons & vbTab & sType & vbTab & sName & vbTab & sScore)
            End If
        Loop
    End Sub
#End Region

#Region "ProQuest"

    ''' <summary>
    ''' Processes every .txt file directly in the folder, not in subfolders. Each one is split into
    ''' records, and the records that mention journals or citations are written to a UTF-8 output.
    ''' The totals are returned through sMessage.
    ''' </summary>
    Public Sub ExtractJournalMentionsFromProQuestFiles(ByRef sProQuestFolder As String, _
         ByRef sProQuestSaveFileName As String, ByRef frmSearch As Search, ByRef sMessage As String)
        Dim asFiles() As String = Directory.GetFiles(sProQuestFolder, "*.txt")
        Dim iFile As Integer
        Dim iSectionCount As Integer
        Dim iCitationsCount As Integer
        Dim iFileCount As Integer
        Dim swProQuestOut As New StreamWriter(sProQuestSaveFileName, False, System.Text.Encoding.UTF8)
        swProQuestOut.WriteLine("ProQuestID" & vbTab & "Journals" & vbTab & "JOURNALS" & vbTab & _
            "Citations" & vbTab & "Subject" & vbTab & "Title" & vbTab & "Publication" & vbTab & _
            "PublicationDate" & vbTab & "Section" & vbTab & "PublicationCountry" & vbTab & "PublicationSubject" & vbTab & _
            "SourceType" & vbTab & "Language" & vbTab & "DocumentType" & vbTab & "Database" & vbTab & "Abstract")

        ' The caption shows a zero-based index out of UBound. For 10 files it runs from 0/9 to
        ' 9/9.
        For iFile = 0 To UBound(asFiles)
            frmSearch.Text = iFile & "/" & UBound(asFiles) & " " & asFiles(iFile)
            System.Windows.Forms.Application.DoEvents()
            ' Skips the output file if it is in the same folder. The test is a plain string
            ' comparison with the path returned by GetFiles, so the two paths must be spelled
            ' identically.
            If asFiles(iFile) <> sProQuestSaveFileName Then
                ' The section and citation totals build up across all files through the ByRef
                ' counters.
                ExtractJournalMentionsFromProQuestFile(asFiles(iFile), swProQuestOut, iSectionCount, iCitationsCount)
                iFileCount = iFileCount + 1
            End If
        Next
        swProQuestOut.Close()
        sMessage = iFileCount & " files checked" & vbCrLf & iSectionCount & " sections checked" & vbCrLf & iCitationsCount & " citations found"
    End Sub

    ''' <summary>
    ''' Records are the text between consecutive underscore separator lines. Text before the first
    ''' separator is ignored, and text after the last one is ignored too. Example:
    ''' "head___R1___R2___tail" yields R1 and R2, adding 2 to iSectionCount.
    ''' </summary>
    Private Sub ExtractJournalMentionsFromProQuestFile(ByRef sProQuestFile As String, _
        ByRef swProQuestOut As StreamWriter, ByRef iSectionCount As Integer, ByRef iCitationsCount As Integer)
        Dim sSectionSeparator As String = "____________________________________________________________"
        Dim sProQuestContent As String
        Dim sSection As String

        Dim iPos As Integer
        With New StreamReader(sProQuestFile)
            sProQuestContent = .ReadToEnd
            .Close()
        End With
        System.Windows.Forms.Application.DoEvents()
        iPos = sProQuestContent.IndexOf(sSectionSeparator)
        Do While iPos >= 0
            iPos = iPos + sSectionSeparator.Length
            Dim iPos2 As Integer = sProQuestContent.IndexOf(sSectionSeparator, iPos)
            ' Leaves the method when no closing separator follows, which is how the loop normally
            ' ends.
            If iPos2 < 0 Then Exit Sub
            sSection = sProQuestContent.Substring(iPos, iPos2 - iPos)
            ' iSectionCount counts every record. iCitationsCount counts only the records that were
            ' written.
            If b_ExtractJournalMentionsFromProQuestFileRecord(sSection, swProQuestOut) Then
                iCitationsCount = iCitationsCount + 1
            End If
            iPos = iPos2
            iSectionCount = iSectionCount + 1
        Loop
    End Sub

    ''' <summary>
    ''' Writes one output row for a record and returns True, or returns False without writing when
    ''' nothing journal-related was found.
    ''' </summary>
    Private Function b_ExtractJournalMentionsFromProQuestFileRecord(ByRef sRecord As String, ByRef swProQuestOut As StreamWriter) As Boolean
        Dim sJournals As String
        Dim sCitations As String
        Dim iPos1 As Integer = sRecord.IndexOf("Full text: ")
        Dim iPos2 As Integer
        If iPos1 > 0 Then
            iPos2 = sRecord.IndexOf("Subject: ", iPos1)
        End If
        ' The three-argument overload supplies sJournals and sCitations. In Visual Basic an
        ' unassigned string compares equal to "", so a record is skipped only when both are empty
        ' or unset.
        ExtractJournalMentionsFromProQuestFile(sRecord, sJournals, sCitations)
        If sJournals = "" AndAlso sCitations = "" Then Return False

        Dim sTitle As String
        Dim sPublication As String
        Dim sMainSubject As String
        Dim sProQuestID As String
        Dim sPublicationDate As String
        Dim sSection As String
        Dim sPublicationCountry As String
        Dim sPublicationSubject As String
        Dim sSourceType As String
        Dim sLanguage As String
        Dim sDocumentType As String
        Dim sDatabase As String
        Dim sAbstract As String

        ' Each metadata field is the text after its label up to the next CRLF, trimmed. A label
        ' missing from the record leaves that column with whatever s_TextInMiddle returns.
        sMainSubject = s_TextInMiddle(sRecord, "Subject: ", vbCrLf).Trim
        sTitle = s_TextInMiddle(sRecord, "Title: ", vbCrLf).Trim
        sProQuestID = s_TextInMiddle(sRecord, "ProQuest document ID: ", vbCrLf).Trim
        sPublication = s_TextInMiddle(sRecord, "Publication title: ", vbCrLf).Trim()
        sPublicationDate = s_TextInMiddle(sRecord, "Publication date: ", vbCrLf).Trim()
        sSection = s_TextInMiddle(sRecord, "Section: ", vbCrLf).Trim()
        sPublicationCountry = s_TextInMiddle(sRecord, "Country of publication: ", vbCrLf).Trim()
        sPublicationSubject = s_TextInMiddle(sRecord, "Publication subject: ", vbCrLf).Trim()
        sSourceType = s_TextInMiddle(sRecord, "Source type: ", vbCrLf).Trim()
        sLanguage = s_TextInMiddle(sRecord, "Language of publication: ", vbCrLf).Trim()
        sDocumentType = s_TextInMiddle(sRecord, "Document type: ", vbCrLf).Trim()
        sDatabase = s_TextInMiddle(sRecord, "Database: ", vbCrLf).Trim()
        sAbstract = s_TextInMiddle(sRecord, "Abstract: ", vbCrLf).Trim()

        ' The Journals column is written twice: once as found and once uppercased.
        swProQuestOut.WriteLine(sProQuestID & vbTab & sJournals & vbTab & sJournals.ToUpper & vbTab & sCitations & vbTab & sMainSubject & vbTab & sTitle & vbTab & _
            sPublication & vbTab & sPublicationDate & vbTab & sSection & vbTab & _
            sPublicationCountry & vbTab & sPublicationSubject & vbTab & sSourceType & vbTab & sLanguage & vbTab & _
            sDocumentType & vbTab & sDatabase & vbTab & sAbstract)
        Return True
    End Function

#End Region
End Module
