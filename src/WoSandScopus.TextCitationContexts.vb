Partial Module WoSandScopus
    'Constants referring to PMC XML major document sections...

    ''' <summary>
    ''' Matches the whole heading exactly against the listed lower-case forms, so callers must
    ''' normalise headings first. Empty or unlisted headings give 0.
    ''' </summary>
    Private Function i_PmcIdentifySection(ByRef sSectionName As String) As Integer
        'Identifies and codes major PMC XML document sections, despite commonly used synonyms...
        Select Case sSectionName
            Case ""
                Return 0
            Case "materials|methods" : Return igPmcSection_Methods
            Case "introduction" : Return igPmcSection_Intro
            Case "results" : Return igPmcSection_Results
            Case "discussion" : Return igPmcSection_Discussion
            Case "methods" : Return igPmcSection_Methods
            Case "conclusion" : Return igPmcSection_Conclusion
            Case "intro" : Return igPmcSection_Intro
            Case "conclusions" : Return igPmcSection_Conclusion
            Case "materialsandmethods" : Return igPmcSection_Methods
            Case "materials" : Return igPmcSection_Methods
            Case "background" : Return igPmcSection_Background
            Case "literature review" : Return igPmcSection_Background
            Case "statistical analysis" : Return igPmcSection_Methods
            Case "data analysis" : Return igPmcSection_Methods
            Case "statistical analyses" : Return igPmcSection_Methods
            Case "statistics" : Return igPmcSection_Methods
            Case "limitations" : Return igPmcSection_Discussion
            Case "related literature" : Return igPmcSection_Background
            Case "study design" : Return igPmcSection_Methods
            Case "study population" : Return igPmcSection_Methods
            Case "data collection" : Return igPmcSection_Methods
            Case "procedure" : Return igPmcSection_Methods
            Case "summary" : Return igPmcSection_Conclusion
            Case "statistical methods" : Return igPmcSection_Methods
            Case "concluding remarks" : Return igPmcSection_Conclusion
            Case "measures" : Return igPmcSection_Methods
            Case "patients and methods" : Return igPmcSection_Methods
            Case "data" : Return igPmcSection_Methods
            Case "strengths and limitations" : Return igPmcSection_Discussion
            Case "experimental design" : Return igPmcSection_Methods
            Case "research design and methods" : Return igPmcSection_Methods
            Case "data extraction" : Return igPmcSection_Methods
            Case "sample collection" : Return igPmcSection_Methods
            Case "study limitations" : Return igPmcSection_Discussion
            Case "experimental procedures" : Return igPmcSection_Methods
            Case "methods/design" : Return igPmcSection_Methods
            Case "summary and conclusions" : Return igPmcSection_Conclusion
            Case "summary and conclusion" : Return igPmcSection_Conclusion
            Case "conclusions and outlook" : Return igPmcSection_Conclusion
            Case "conclusions and perspectives" : Return igPmcSection_Conclusion
            Case "conclusions and recommendations" : Return igPmcSection_Conclusion
            Case "conclusion and perspectives" : Return igPmcSection_Conclusion
            Case "conclusion and outlook" : Return igPmcSection_Conclusion
            Case "conclusions and future work" : Return igPmcSection_Conclusion
            Case "conclusion and future work" : Return igPmcSection_Conclusion
            Case Else : Return 0
        End Select
    End Function

    Public Sub ExtractCitationContextsText(ByRef sInputFullTextFile As String, bRepeatForAllFiles As Boolean, bIncludeFilename As Boolean, bIncludeMetadata As Boolean, ByRef sPubMedJournalNameAbbrList As String, ByRef sSaveFile As String, ByRef frmSearch As Search)

        'Purpose: Extract as many citation contexts as possible from scientific full text in TXT format

        Dim sJournalMedAbbr() As String = Nothing
        Dim sJournalFullName() As String = Nothing
        Dim iJournalMedAbbrIndex() As Integer = Nothing
        Dim iErrorCode As Integer
        Dim iJournalCount As Integer
        ' Without a journal list the arrays stay Nothing and iJournalCount stays 0.
        If Not sPubMedJournalNameAbbrList = "" Then LoadAndIndexedSortStringsWithStrings(sPubMedJournalNameAbbrList, 0, 1, True, sJournalMedAbbr, sJournalFullName, iJournalMedAbbrIndex, iJournalCount, iErrorCode)
        'Next: load a list of journal abbr names, to be added to process and searches for sJournals(),  and corresponding index array...

        Dim i As Integer
        Dim x As Integer

        Dim iProgress As Integer
        Dim iProgressTotal As Integer
        iProgressTotal = 20 '10000
        ' The file list is taken before the output file is created, so a new save file in this
        ' folder is not read as input.
        Dim sFiles() As String = System.IO.Directory.GetFiles(s_FolderOfFile(sInputFullTextFile), "*.txt")

        ' One writer, opened in overwrite mode, collects rows from every file so the result is a
        ' single table. It must stay open until all files are done.
        Dim swOut As New System.IO.StreamWriter(sSaveFile)
        Try
        ' The metadata header wins over the filename header; with neither option set, no header is
        ' written.
        If bIncludeMetadata Then swOut.WriteLine("ID" & vbTab & "Journal" & vbTab & "Year" & vbTab & "Citation context")
        If bIncludeFilename AndAlso Not bIncludeMetadata Then swOut.WriteLine("File" & vbTab & "CitationContext")

        If bRepeatForAllFiles Then
            Dim sSubFolders() As String
            For x = 0 To UBound(sFiles)
                ExtractCitationContextsTextFile(sFiles(x), bIncludeFilename, bIncludeMetadata, sJournalMedAbbr, sJournalFullName, iJournalMedAbbrIndex, iJournalCount, swOut)
                ' The form title shows the file just finished, and DoEvents keeps the window
                ' responsive during long runs.
                frmSearch.Text = s_FileNameOfFile(sFiles(x))
                Application.DoEvents()
            Next x
            ' Only direct subfolders of the input folder are processed; deeper folders are not.
            sSubFolders = System.IO.Directory.GetDirectories(s_FolderOfFile(sInputFullTextFile))
            For i = 0 To UBound(sSubFolders)
                sFiles = System.IO.Directory.GetFiles(sSubFolders(i), "*.txt")
                frmSearch.Text = sSubFolders(i)
                For x = 0 To UBound(sFiles)
                    ExtractCitationContextsTextFile(sFiles(x), bIncludeFilename, bIncludeMetadata, sJournalMedAbbr, sJournalFullName, iJournalMedAbbrIndex, iJournalCount, swOut)
                    Application.DoEvents()
                Next x
            Next i
        Else
            ExtractCitationContextsTextFile(sInputFullTextFile, bIncludeFilename, bIncludeMetadata, sJournalMedAbbr, sJournalFullName, iJournalMedAbbrIndex, iJournalCount, swOut)
        End If
        Finally
            swOut.Close()
        End Try

    End Sub
    Public Sub ExtractCitationContextsTextFile(ByRef sInputPubMedTextFile As String, bIncludeFilename As Boolean, bIncludeMetadata As Boolean, ByRef sJournalMedAbbr() As String, ByRef sJournalFullName() As String, ByRef iJournalMedAbbrIndex() As Integer, iJournalCount As Integer, ByRef swOut As System.IO.StreamWriter)

        Const sInLinePublicationYearStartBracket As String = ""
        Dim sBracketStartSave As String = ""
        Dim sBracketEndSave As String
        Dim sJournal As String
        Dim sShortFileName As String
        Dim sTempShortFileName As String
        Dim sFolderName As String
        Dim iYear As Integer
        Dim iPos As Integer
        Dim sLine As String
        Dim iEndPos As Integer
        Dim sSentence_ As String
        Dim iFirstSpace As Integer
        Dim iNextSpace As Integer
        Dim bYearTest As Boolean = False
        Dim i As Integer
        Dim bSkip As Boolean = False
        Dim bBody As Boolean = False
        Dim bFront As Boolean = False
        Dim bRefs As Boolean = False
        Dim sSplit() As String
        Dim x As Integer
        Dim sYearString As String
        Dim iCurrentSection As Integer
        Dim iFileSuffixStart As Integer
        Dim iStartBracketPosition As Integer
        Dim iStartParenthesisPosition As Integer
        Dim iInLineBracket As Integer
        Dim sSearchFor As String
        Dim iPosDot As Integer
        Dim iPosEtAl As Integer

        Dim srIn As New System.IO.StreamReader(sInputPubMedTextFile)
        Try
        ' The first line holds the file name and is skipped. An empty file gives Nothing and the
        ' loop never runs.
        sLine = srIn.ReadLine
        'IMPORTANT: skip first line of file which is the file name!
        If sLine IsNot Nothing Then sLine = srIn.ReadLine
        Do While sLine IsNot Nothing
            If Not sLine = "" Then
                ' Marker lines start with "====" and name the section after that point. "Refs"
                ' clears both flags so reference-list lines are ignored. A marker naming none of
                ' the three sections leaves the flags as they were.
                If sLine.IndexOf("====") = 0 Then 'new section
                    If sLine.IndexOf("Body") > 0 Then 'body
                        bBody = True
                        bFront = False
                    ElseIf sLine.IndexOf("Front") > 0 Then 'front
                        bFront = True
                        bBody = False
                    ElseIf sLine.IndexOf("Refs") > 0 Then 'refs
                        bBody = False
                        bFront = False
                    End If
                Else
                    If bFront Then
                        ' sJournal starts as Nothing, which VB treats as equal to "". So this
                        ' block runs on the first front line, and again on each later front line
                        ' for as long as no journal name has been set.
                        If bIncludeMetadata AndAlso sJournal = "" Then 'includeMetadata comes before any other items sought in front section
                            'Compose ID (year-file), year, journal, and source file strings...
                            sShortFileName = s_FileNameOfFile(sInputPubMedTextFile)
                            sTempShortFileName = s_ChopFileNameExtension(sShortFileName)
                            sFolderName = s_FolderFinalOfFile(sInputPubMedTextFile)
                            ' The file name is expected to start with the folder name plus one
                            ' separator, then a four-character year. Example: folder "Nature" with
                            ' file "Nature_2015_abc" gives "2015"; names too short for this give
                            ' "0".
                            If sTempShortFileName.Length > sFolderName.Length + 5 Then sYearString = sTempShortFileName.Substring(sFolderName.Length + 1, 4) Else sYearString = "0"
                            'IMPORTANT: Extract 4-digit year if it is possible that date is at the end of file name... 
                            If b_IsYear(sYearString) Then
                                bYearTest = True
                            Else
                                GetYearFromCopyright(sLine, sYearString)
                                If b_IsYear(sYearString) Then bYearTest = True
                            End If
                            ' Removes the folder-name prefix and any leading or trailing
                            ' underscores, leaving the ID written in the first output column.
                            If sTempShortFileName.IndexOf(sFolderName) = 0 Then sTempShortFileName = sTempShortFileName.Substring(sFolderName.Length).Trim("_")
                            'IMPORTANT: Eliminate journal folder previx...
                            'Next: assign journal full name, or a journal name guess...
                            sShortFileName = sFolderName.Replace("_", " ")
                            'Now for Europe PMC only, obtain official journal name for the sShortFileName as folder journal name
                            iPosDot = i_FastFindStringInIndexSortedList(sShortFileName, sJournalMedAbbr, iJournalMedAbbrIndex, 1, iJournalCount)
                            If iPosDot > 0 Then
                                sJournal = sJournalFullName(iJournalMedAbbrIndex(iPosDot))
                            Else  'assign a guessed journal name...
                                'Two cases: One word in folder name vs FirstnameLastword Journalsentence
                                If b_DigitInString(sFolderName) Then
                                    'if there is a digit in the folder name, then the whole folder name is the journal name (normal)
                                    sJournal = sFolderName.Replace("_", " ")
                                Else
                                    'if the folder name has no digit, then the first part of the first line is the journal name (edge case)
                                    x = i_FindDigitInString(sLine, sFolderName.Length)
                                    ' Only when x is not before the end of the folder-name prefix
                                    ' is the text from that prefix up to x taken as the journal
                                    ' name.
                                    If Not x < sFolderName.Length Then
                                        sJournal = sLine.Substring(sFolderName.Length, x - sFolderName.Length)
                                        ' A guess at least twice the folder-name length that still
                                        ' starts with the folder name, underscores read as spaces,
                                        ' has that prefix removed.
                                        If sJournal.Length >= sFolderName.Length * 2 Then
                                            sFolderName = sFolderName.Replace("_", " ")
                                            If sJournal.IndexOf(sFolderName) = 0 Then sJournal = sJournal.Substring(sFolderName.Length)
                                        End If
                                        'Extra step for files with no journal name delimiters... specifically, for Elsevier ScienceDirect pripr files in author-year-Journal-Pages-Pii format...
                                        StringStartAtFirstCapitalLetter(sJournal)
                                    End If
                                    'Extra step for JAMA research letters to eLife journal...
                                    If sJournal IsNot Nothing AndAlso Not sJournal.IndexOf("LifeeLife") < 0 Then sJournal = "eLife"
                                End If
                                'Clip any excessive length journal names to stop any system overload...
                                If sJournal IsNot Nothing AndAlso sJournal.Length > 239 Then sJournal = sJournal.Substring(0, 239)
                            End If
                        Else
                            If Not bYearTest Then
                                GetYearFromCopyright(sLine, sYearString)
                                If b_IsYear(sYearString) Then bYearTest = True
                            End If
                        End If
                    ElseIf bBody Then
                        'Purpose: extract and copy citation context...
                        'Step 1: obtain publication date (ideally set first), reset to 2030 if not in 1900-2030 range...
                        If sYearString = "0" Then
                            'For PsycArticles, as there is no publication year in document
                            sYearString = "2030"
                        Else
                            Try
                                iYear = CInt(Val(sYearString))
                                If (iYear < 1900 OrElse iYear > 2030) Then sYearString = 2030 Else sYearString = iYear
                            Catch ex As Exception
                                sYearString = "2030"
                            End Try
                        End If

                        'Step 2: set brackets only once... 
                        If sBracketStartSave = "" Then
                            iStartBracketPosition = sLine.IndexOf("[")
                            iStartParenthesisPosition = sLine.IndexOf("(")
                            If iStartBracketPosition > 0 AndAlso sLine.IndexOf("]", iStartBracketPosition) > 0 Then
                                If b_LineContainsCitation(sLine, "[", "]") Then
                                    sBracketStartSave = "["
                                    sBracketEndSave = "]"
                                End If
                            ElseIf iStartParenthesisPosition > 0 AndAlso sLine.IndexOf(")", iStartParenthesisPosition) > 0 Then
                                If b_LineContainsCitation(sLine, "(", ")") Then
                                    sBracketStartSave = "("
                                    sBracketEndSave = ")"
                                End If
                            End If
                        End If

                        'Step 3: identify brackets as citation seeding locations...
                        If sBracketStartSave <> "" Then
                            iInLineBracket = 0
                            Do While Not iInLineBracket < 0
                                iEndPos = sLine.IndexOf(". ", iInLineBracket + 1)
                                'Loop to eliminate any sentences ending with abbreviation "et al."...
                                Do While iEndPos > iInLineBracket + 5
                                    ' The search starts five characters before the ". " just
                                    ' found, so this test passes only when that full stop belongs
                                    ' to "et al. ". The sentence end then moves on to the next ".
                                    ' " after the abbreviation. Example: in "as Smith et al.
                                    ' showed. Next", the first stop is skipped and the sentence
                                    ' ends at "showed".
                                    iPosEtAl = sLine.IndexOf("et al. ", iEndPos - 5)
                                    If iPosEtAl >= 0 AndAlso iPosEtAl <= iEndPos - 5 Then
                                        iEndPos = sLine.IndexOf(". ", iPosEtAl + 6)
                                    Else
                                        Exit Do
                                    End If
                                Loop
                                ' With no further ". " the end becomes the line length, so
                                ' Substring runs through the line's final character and the
                                ' sentence keeps it.
                                If iEndPos < 0 Then iEndPos = sLine.Length

                                'Step 4a: Select and extract any valid sentences with citations...
                                sSentence_ = sLine.Substring(iInLineBracket, iEndPos - iInLineBracket)
                                ' Fragments of 20 characters or fewer are skipped.
                                If sSentence_.Length > 20 Then
                                    ' Sentences holding a tab are dropped because a tab would
                                    ' split the citation context across columns of the
                                    ' tab-delimited output.
                                    If b_LineContainsCitation(sSentence_, sBracketStartSave, sBracketEndSave) AndAlso sSentence_.IndexOf(vbTab) < 0 Then
                                        'Save finished sentences to file using Streamwriter...
                                        Try
                                            ' Row columns match the header written in
                                            ' ExtractCitationContextsText. Metadata rows take
                                            ' precedence over filename rows, and the filename row
                                            ' carries the full path.
                                            If bIncludeMetadata Then
                                                swOut.WriteLine(sTempShortFileName & vbTab & sJournal & vbTab & sYearString & vbTab & sSentence_.Trim)
                                            ElseIf bIncludeFilename Then
                                                swOut.WriteLine(sInputPubMedTextFile & vbTab & sSentence_.Trim)
                                            Else
                                                swOut.WriteLine(sSentence_.Trim)
                                            End If
                                        Catch ex As Exception
                                            ' Yes deletes the input file and ends the whole
                                            ' program, and No ends it without deleting. Cancel
                                            ' abandons only this file, so the caller carries on
                                            ' with the next one.
                                            Select Case MsgBox("Possibly fatal error in file " & vbCrLf & sInputPubMedTextFile & vbCrLf & "Line" & vbCrLf & sSentence_ & vbCrLf & ex.Message & vbCrLf & vbCrLf & "Delete file and give up?" & vbCrLf & "No to give up without deleting, Cancel to continue", vbYesNoCancel)
                                                Case vbYes
                                                    srIn.Close() 'release file
                                                    Application.DoEvents()
                                                    System.IO.File.Delete(sInputPubMedTextFile)
                                                    End
                                                Case vbNo
                                                    End
                                                Case vbCancel
                                                    srIn.Close() 'release file
                                                    Application.DoEvents()
                                                    Exit Sub
                                            End Select
                                        End Try
                                    End If
                                End If

                                ' Stop once the end falls within the last four characters of the
                                ' line. Otherwise the next sentence starts at the space after the
                                ' full stop, which Trim removes on output. Each pass moves forward
                                ' because the next search starts past this point.
                                If iEndPos >= sLine.Length - 4 Then iInLineBracket = -1 Else iInLineBracket = iEndPos + 1
                            Loop
                        End If
                    End If
                End If
            End If
            sLine = srIn.ReadLine
        Loop
        Finally
            srIn.Close()
        End Try

    End Sub

    ''' <summary>
    ''' For a line starting with a digit, the name runs up to the next occurrence of that same
    ''' digit, or the whole line if it never recurs; "2015abc2x" gives "2015abc". Otherwise the
    ''' camel-case start and the longer name come from TextProcessing. The longer name drops the
    ''' short one as a prefix when it is at least twice as long. Lines under three characters give
    ''' empty names.
    ''' </summary>
    Private Sub GuessLongJournalNameFromFileStart(ByRef sLine As String, ByRef sShortJournalName As String, ByRef sJournalName As String)
        'PURPOSE: Attempt to guess the journal name as upper camelcase words, or all digit names, at the start of the line...
        'ASSUME that there is always at least one nonletter and nonnumerical character (the carriage return at the end of the line) after camelcase or digitcase string

        Dim iPos As Integer
        Dim sSearchFor As String

        If sLine.Length < 3 Then
            sJournalName = ""
            sShortJournalName = ""
        Else
            sSearchFor = sLine.Substring(0, 1)
            If Char.IsDigit(sSearchFor) Then
                'Case 1. numerical four digit year
                iPos = sLine.IndexOf(sSearchFor, 1)
                If iPos < 0 Then
                    sShortJournalName = sLine
                    sJournalName = sLine
                Else
                    sShortJournalName = sLine.Substring(0, iPos)
                    sJournalName = sShortJournalName
                End If
            Else
                'Case 2. not starting with digit (camelcase)
                'Step 1. extract camelcase string at start...
                sShortJournalName = TextProcessing.s_ExtractBeforeCamelCase(sLine, 4)
                'Step 2. extract longer mix of camelcase words and middle digit characters...
                sJournalName = TextProcessing.s_ExtractMiddleBeforeDigit(sLine, sShortJournalName.Length)
                'Step 3.  Apply simple camelcase rules...
                'PROBLEM: Need to find additional test to separate a proceeding text sentence from the uppercase journal name, like a digit following the capital...
                '         Started coding the TextProcessing.s_ExtractMiddleBeforeDigit function with sShortJournalName variable to do this for us...
                'PROBLEM: If there is a returnable full author, we can derive the full journal name by comparing the full author minus the journal short name!!!
                If Not sJournalName.Length < sShortJournalName.Length * 2 Then
                    If sJournalName.IndexOf(sShortJournalName) = 0 Then sJournalName = sJournalName.Substring(sShortJournalName.Length)
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Same steps as GuessLongJournalNameFromFileStart, line for line, so a change to one needs the
    ''' same change in the other.
    ''' </summary>
    Private Sub GuessShortAndLongJournalNameFromFileStart(ByRef sLine As String, ByRef sShortJournalName As String, ByRef sJournalName As String)
        'PURPOSE: Attempt to guess the journal name as upper camelcase words, or all digit names, at the start of the line...
        'ASSUME that there is always at least one nonletter and nonnumerical character (the carriage return at the end of the line) after camelcase or digitcase string

        Dim iPos As Integer
        Dim sSearchFor As String

        If sLine.Length < 3 Then
            sJournalName = ""
            sShortJournalName = ""
        Else
            sSearchFor = sLine.Substring(0, 1)
            If Char.IsDigit(sSearchFor) Then
                'Case 1. numerical four digit year
                iPos = sLine.IndexOf(sSearchFor, 1)
                If iPos < 0 Then
                    sShortJournalName = sLine
                    sJournalName = sLine
                Else
                    sShortJournalName = sLine.Substring(0, iPos)
                    sJournalName = sShortJournalName
                End If
            Else
                'Case 2. not starting with digit (camelcase)
                'Step 1. extract camelcase string at start...
                sShortJournalName = TextProcessing.s_ExtractBeforeCamelCase(sLine, 4)
                'Step 2. extract longer mix of camelcase words and middle digit characters...
                sJournalName = TextProcessing.s_ExtractMiddleBeforeDigit(sLine, sShortJournalName.Length)
                'Step 3.  Apply simple camelcase rules...
                'PROBLEM: Need to find additional test to separate a proceeding text sentence from the uppercase journal name, like a digit following the capital...
                '         Started coding the TextProcessing.s_ExtractMiddleBeforeDigit function with sShortJournalName variable to do this for us...
                'PROBLEM: If there is a returnable full author, we can derive the full journal name by comparing the full author minus the journal short name!!!
                If Not sJournalName.Length < sShortJournalName.Length * 2 Then
                    If sJournalName.IndexOf(sShortJournalName) = 0 Then sJournalName = sJournalName.Substring(sShortJournalName.Length)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Scans from the © sign for the first digit that begins a four-character string b_IsYear
    ''' accepts; digits before the sign are never examined. sYear is left unchanged when nothing
    ''' qualifies, so callers can go on testing the earlier value. Example: "1999 © 2015 Elsevier"
    ''' gives "2015".
    ''' </summary>
    Public Sub GetYearFromCopyright(ByRef sLine As String, ByRef sYear As String)

        'Purpose: Only find year in lines after but not before or including the copyright symbol...
        Dim iCopyright As Integer
        Dim iPos As Integer
        Dim sSearchFor As String
        'Extra test to make sure a copyright year is not accidentally selected because a digit falls
        'immediately before the © symbol...

        iCopyright = sLine.IndexOf("©")
        ' This bound keeps Substring(iPos, 4) inside the line.
        If iCopyright >= 0 AndAlso iCopyright <= sLine.Length - 4 Then
            For iPos = iCopyright To sLine.Length - 4
                If Char.IsDigit(sLine.Substring(iPos, 1)) Then
                    sSearchFor = sLine.Substring(iPos, 4)
                    If b_IsYear(sSearchFor) Then
                        'ASSUME: This is part of the copywright statement with the year at end of string...
                        sYear = sSearchFor
                        Exit For
                    End If
                End If
            Next iPos
        End If
    End Sub
    ''' <summary>
    ''' Only the first opening bracket in the string, and the first closing bracket after it, are
    ''' examined. Square brackets pass when everything inside is digits, spaces, commas or
    ''' semicolons, so "[1, 3]" passes and "[1-3]" does not. Parentheses pass with at least four
    ''' characters containing "19" or "20", so "(Smith, 2015)" passes and "(p&lt;0.05)" does not.
    ''' Empty brackets never pass.
    ''' </summary>
    Public Function b_LineContainsCitation(ByRef sLine As String, ByRef sBracketStart As String, ByRef sBracketEnd As String) As Boolean
        'Purpose: determine if in-line bracketed string is a citation...

        Dim sInsideBracket As String
        Dim iStartBracketPosition As Integer
        Dim iEndBracketPosition As Integer
        Dim c As Integer
        Dim sCharacternside As String

        iStartBracketPosition = sLine.IndexOf(sBracketStart)
        If iStartBracketPosition < 0 Then
            Return False
        Else
            iEndBracketPosition = sLine.IndexOf(sBracketEnd, iStartBracketPosition)
            If iEndBracketPosition < 0 Then
                Return False
            ElseIf iEndBracketPosition = iStartBracketPosition + 1 Then
                Return False
            End If
        End If

        sInsideBracket = sLine.Substring(iStartBracketPosition + 1, iEndBracketPosition - iStartBracketPosition - 1)
        If sBracketStart = "[" Then
            'Case 1: Numerical citation
            For c = 0 To sInsideBracket.Length - 1
                sCharacternside = sInsideBracket.Substring(c, 1)
                If (sCharacternside = " " OrElse sCharacternside = "," OrElse sCharacternside = ";") OrElse (sCharacternside >= "0" AndAlso Not sCharacternside > "9") Then
                Else
                    Return False
                End If
            Next c

        Else
            'Case 2: Author name citation
            If sInsideBracket.Length < 4 Then
                Return False
            Else
                If sInsideBracket.IndexOf("20") < 0 AndAlso sInsideBracket.IndexOf("19") < 0 Then
                    Return False
                End If
            End If
        End If
        Return True

    End Function

    ''' <summary>
    ''' Writes the header, then hands each file to CountCorrespondingAuthorsByAuthorshipPositionFile
    ''' with the same writer, so all files share one table.
    ''' </summary>
    Public Sub CountCorrespondingAuthorsByAuthorshipPosition(ByRef sInputScopusFile As String, bRepeatForAllFiles As Boolean, iAuthorCol As Integer, iCorrespondingAuthorCol As Integer, ByRef sCountry As String, ByRef sSaveFile As String, ByRef frmSearch As Search)
        'Purpose: Count corresponding authors and their authorship positions...
        'Coded for WoS export tables using the tab="Other Information" export view with a preset field order...

        Dim i As Integer
        Dim x As Integer

        Dim iProgress As Integer
        Dim iProgressTotal As Integer
        iProgressTotal = 20 '10000
        ' Only the input file's own folder is scanned, without subfolders.
        Dim sFiles() As String = System.IO.Directory.GetFiles(s_FolderOfFile(sInputScopusFile), "*.txt")


        Dim swOut As New System.IO.StreamWriter(sSaveFile)
        swOut.Write("File" & vbTab & "records")
        ' The header gets one count column for each position from 1 to iProgressTotal, so changing
        ' that value changes the table width.
        For i = 1 To iProgressTotal
            swOut.Write(vbTab & i & "CorespondingAuthorCount")
        Next i
        swOut.WriteLine(vbTab & "FirstAuthorCorresponding" & vbTab & "FirstAuthorNotCorresponding" & vbTab & "Checked" & vbTab & "ProportionFirstAuthorsCorresponding")

        If bRepeatForAllFiles Then
            For x = 0 To UBound(sFiles)
                CountCorrespondingAuthorsByAuthorshipPositionFile(sFiles(x), iAuthorCol, iCorrespondingAuthorCol, sCountry, swOut)
                frmSearch.Text = sFiles(x)
                Application.DoEvents()
            Next x
        Else
            CountCorrespondingAuthorsByAuthorshipPositionFile(sInputScopusFile, iAuthorCol, iCorrespondingAuthorCol, sCountry, swOut)
        End If
        swOut.Close()

    End Sub

End Module
