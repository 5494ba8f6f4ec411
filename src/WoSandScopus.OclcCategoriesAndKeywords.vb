Partial Module WoSandScopus

    Public Function s_AddGBSFilteredMatchesToOriginalResults1(ByRef sResFile As String, _
                                                     ByRef sMatchesFile As String, _
                                                     ByVal bAgressiveMatching As Boolean, _
                                                     ByRef sExtendedResFile As String) As String
        Dim sLine As String
        Dim sCurLine() As String
        Dim iMachLines As Integer
        Dim iGoodMatches As Integer
        Dim iPos As Integer
        Dim iResPos As Integer
        ' One slot per input line plus one: slot 0 keeps the header line and the trie positions
        ' index the others.
        Dim i_ResCount As Integer = modBasicFileOperations.i_CountLinesInFile(sResFile, False) + 1
        Dim a_sOutputRes(i_ResCount) As String
        Dim a_sTempNames(i_ResCount) As String
        Dim a_iTempSizes(i_ResCount) As Integer
        Dim a_iTempPositions(i_ResCount) As Integer
        Dim a_iMatchesInResults(i_ResCount) As Integer
        Dim i_NumOfTriedTerms As Integer

        'get results first
        Dim oResReader As New System.IO.StreamReader(sResFile)
        sLine = oResReader.ReadLine
        If sLine Is Nothing = False Then
            a_sOutputRes(0) = sLine
            sLine = oResReader.ReadLine
        End If
        While sLine Is Nothing = False
            If Not (sLine = "") Then
                sCurLine = sLine.Split(Chr(9))
                ' With aggressive matching, double quotes are removed and the key is trimmed in
                ' both files, so a quoted key and a bare key compare alike.
                If bAgressiveMatching = True Then
                    sCurLine(0) = sCurLine(0).Replace(Chr(34), "").Trim
                End If
                ' The whole original line is stored at the position the trie returns for its key;
                ' the write loop later reads slots 1 through i_NumOfTriedTerms.
                a_sOutputRes(Trie.i_GetTriePositionForString(sCurLine(0), a_sTempNames, a_iTempSizes, a_iTempPositions, i_NumOfTriedTerms, False)) = sLine
            End If
            sLine = oResReader.ReadLine
        End While

        oResReader.Close()
        Dim oMatchesReader As New System.IO.StreamReader(sMatchesFile)
        Dim oBadMatchesWriter As New System.IO.StreamWriter(modSiteNameExtractionAndSiteADMs.s_ChopFileNameExtension(sExtendedResFile) & "_bad.txt", False, System.Text.Encoding.UTF8)
        sLine = oMatchesReader.ReadLine

        ' The first line of the matches file is a header and is skipped.
        If sLine Is Nothing = False Then sLine = oMatchesReader.ReadLine  'don't need the first line
        While sLine Is Nothing = False
            If Not (sLine = "") Then
                sCurLine = sLine.Split(Chr(9))
                If bAgressiveMatching = True Then
                    sCurLine(0) = sCurLine(0).Replace(Chr(34), "").Trim
                End If
                ' Keys are cleaned as in the results pass. This call passes True where the loading
                ' pass passed False, and any position above zero counts as a hit for that result
                ' line.
                iPos = Trie.i_GetTriePositionForString(sCurLine(0), a_sTempNames, a_iTempSizes, a_iTempPositions, i_NumOfTriedTerms, True)
                If iPos > 0 Then  'match found
                    a_iMatchesInResults(iPos) += 1
                    iGoodMatches += 1
                Else
                    ' Unmatched lines are copied unchanged to a file named after the extended
                    ' results file, so out.txt gives out_bad.txt.
                    oBadMatchesWriter.WriteLine(sLine)
                End If
                iMachLines += 1
            End If
            sLine = oMatchesReader.ReadLine
        End While
        oMatchesReader.Close()
        oBadMatchesWriter.Close()

        'save results
        Dim oResWriter As New System.IO.StreamWriter(sExtendedResFile, False, System.Text.Encoding.UTF8)
        ' The header gains the new column name, and each stored line gains its hit count.
        oResWriter.WriteLine(a_sOutputRes(0) & Chr(9) & "Filtered matches")
        For iResPos = 1 To i_NumOfTriedTerms
            oResWriter.WriteLine(a_sOutputRes(iResPos) & Chr(9) & a_iMatchesInResults(iResPos))
        Next
        oResWriter.Close()
        ' Example: 15 non-empty match lines of which 12 hit a key returns "12 matched lines saved
        ' out of 15".
        Return iGoodMatches & " matched lines saved out of " & iMachLines

    End Function

    Public Sub GetCategoriesForISBNFromOCLC(ByRef sInputFile As String, _
                                            ByVal iISBNCol As Integer, _
                                            ByRef sSaveFile As String, _
                                            ByRef frmForm As System.Windows.Forms.Form)
        Dim iTotalLines As Integer = modBasicFileOperations.i_CountLinesInFile(sInputFile, False)
        ' The caller gives a 1-based column number; it is turned into an array index here.
        iISBNCol -= 1
        Dim oReader As New System.IO.StreamReader(sInputFile)
        Dim oWriter As New System.IO.StreamWriter(sSaveFile)
        Try
        Dim sLine As String = oReader.ReadLine
        If sLine Is Nothing = False Then
            ' The header row goes through with "-1", which WriteOCLCCats takes as a request for
            ' column names.
            WriteOCLCCats(sLine, "-1", oWriter)
            sLine = oReader.ReadLine
        End If
        Dim iISBN As Long
        Dim sCurLine() As String
        Dim sCurISBN As String
        Dim iLineCount As Integer
        While sLine Is Nothing = False
            iISBN = 0
            sCurISBN = ""
            iLineCount += 1
            ' Every fifth line the form title shows progress, such as "35/1200", against the
            ' file's total line count.
            If iLineCount Mod 5 = 0 Then frmForm.Text = iLineCount & "/" & iTotalLines

            If sLine.IndexOf(vbTab) >= 0 Then
                sCurLine = sLine.Split(Chr(9))
                If iISBNCol <= UBound(sCurLine) Then sCurISBN = sCurLine(iISBNCol)
            Else
                ' A line without tabs is a single cell, so it can only supply an ISBN when column
                ' 1 was requested.
                If iISBNCol = 0 Then sCurISBN = sLine
            End If
            If Not (sCurISBN = "") Then
                ' The ISBN is sent as written, less hyphens and spaces, so leading zeros and an X
                ' check digit are kept; Val only tells whether the cell starts with a number.
                sCurISBN = System.Text.RegularExpressions.Regex.Match(sCurISBN.Replace("-", "").Replace(" ", ""), "^[0-9]+[Xx]?").Value
                Try
                    ' Val reads only the leading digits and gives 0 for an empty string. For
                    ' example, "0-12-345678-X" is sent as "012345678X", and Val gives 12345678, so
                    ' the lookup runs.
                    iISBN = Val(sCurISBN)
                Catch ex As Exception
                End Try
            End If
            ' Rows without a usable ISBN are not written at all, so the output can have fewer rows
            ' than the input.
            If iISBN > 0 Then
                WriteOCLCCats(sLine, sCurISBN, oWriter)
                ' Pauses 100 ms between requests and lets the form process pending events.
                Threading.Thread.Sleep(100)
                System.Windows.Forms.Application.DoEvents()
            End If
            sLine = oReader.ReadLine
        End While
        Finally
            ' If a web request throws, the loop ends, but both files are still closed, keeping the
            ' rows already written.
            oReader.Close()
            oWriter.Close()
        End Try
    End Sub

    Public Sub WriteOCLCCats(ByRef sLineStart As String, _
                             ByVal sISBN As String, _
                             ByRef swOut As System.IO.StreamWriter)
        ' The "-1" value writes column names in the same order as the data row written at the end.
        If sISBN = "-1" Then
            swOut.WriteLine(sLineStart & Chr(9) & _
                            "DDC_MostPopular_a" & Chr(9) & _
                            "DDC_MostPopular_a_norm" & Chr(9) & _
                            "LCC_MostPopular" & Chr(9) & _
                            "LCC_MostPopular_subfield_a" & _
                             " http://www.oclc.org/developer/documentation/classify/response-details")
        Else
            Dim sWholeFile As String = ""
            Using oWebClient As New System.Net.WebClient
                ' Any network or HTTP error from OpenRead propagates to the caller. The response
                ' is read whole into a string, and the stream is closed afterwards.
                Dim oData As System.IO.Stream = oWebClient.OpenRead("http://classify.oclc.org/classify2/Classify?isbn=" & sISBN & "&summary=true")
                Try
                    Dim oReader As New System.IO.StreamReader(oData)
                    sWholeFile = oReader.ReadToEnd
                Finally
                    oData.Close()
                End Try
            End Using

            'get DDC cat
            Dim iPos, iEnd As Integer
            ' Every result starts empty, so a missing block or tag still produces a row with empty
            ' columns.
            Dim sDDCText As String = ""
            Dim sFinalDDCCat As String = ""
            Dim sFinalDDCCat_norm As String = ""
            Dim sT1, sT2 As String
            iPos = sWholeFile.IndexOf("<ddc>")
            If iPos > 0 Then
                iEnd = sWholeFile.IndexOf("</ddc>", iPos + 4)
                If iEnd > 0 Then
                    iPos = sWholeFile.IndexOf("<mostPopular holdings=", iPos + 4)
                    ' The mostPopular tag is searched for after <ddc> and accepted only if it
                    ' starts before </ddc>, so a tag from another block is not taken.
                    If iPos > 0 AndAlso iPos < iEnd Then
                        iEnd = sWholeFile.IndexOf(">", iPos + 4)
                        If iEnd > 0 Then
                            ' Tag text runs from "<mostPopular" up to, but not including, the
                            ' closing ">".
                            sDDCText = sWholeFile.Substring(iPos, iEnd - iPos)
                            sT1 = " sfa=" & Chr(34)
                            sT2 = Chr(34)
                            SearchYouTube.ExtractText(sDDCText, sT1, sT2, sFinalDDCCat)
                            sT2 = " nsfa=" & Chr(34)
                            sT1 = Chr(34)
                            ' Here sT2 holds the opening nsfa marker and sT1 the closing quote, so
                            ' the argument order is still opening marker then closing marker.
                            SearchYouTube.ExtractText(sDDCText, sT2, sT1, sFinalDDCCat_norm)

                        End If
                    End If
                End If
            End If

            'get LCC
            iPos = sWholeFile.IndexOf("<lcc>")
            Dim sLCCText As String = ""
            Dim sFinalLCCCat As String = ""
            Dim sFinalLCCCat_As As String = ""
            If iPos > 0 Then
                iEnd = sWholeFile.IndexOf("</lcc>", iPos + 4)
                If iEnd > 0 Then
                    iPos = sWholeFile.IndexOf("<mostPopular holdings=", iPos + 4)
                    If iPos > 0 AndAlso iPos < iEnd Then
                        iEnd = sWholeFile.IndexOf(">", iPos + 4)
                        If iEnd > 0 Then
                            sLCCText = sWholeFile.Substring(iPos, iEnd - iPos)
                            sT1 = " sfa=" & Chr(34)
                            sT2 = Chr(34)
                            SearchYouTube.ExtractText(sLCCText, sT1, sT2, sFinalLCCCat)
                            sT2 = " nsfa=" & Chr(34)
                            sT1 = Chr(34)
                            SearchYouTube.ExtractText(sLCCText, sT2, sT1, sFinalLCCCat_As)
                        End If
                    End If
                End If
            End If
            swOut.WriteLine(sLineStart & Chr(9) & _
                            sFinalDDCCat & Chr(9) & _
                            sFinalDDCCat_norm & Chr(9) & _
                             sFinalLCCCat & Chr(9) & _
                            sFinalLCCCat_As)
        End If
    End Sub
    Private Sub CleanKeywords(ByRef sKeywordList As String)
        ' A list is left unchanged unless it contains "©" or "eywords", the latter matching both
        ' "Keywords" and "keywords".
        If sKeywordList.IndexOf("©") < 0 Then
            If sKeywordList.IndexOf("eywords") < 0 Then Exit Sub
        End If
        ' A flagged list with no "|" separator is a single metadata entry, so the whole list is
        ' cleared.
        If sKeywordList.IndexOf("|") < 0 Then
            sKeywordList = ""
            Exit Sub
        End If
        Dim a_sKeywords() As String = sKeywordList.Split(Chr(124))
        Dim iPos As Integer
        For iPos = 0 To UBound(a_sKeywords)
            ' Example: "Keywords|heat|© 2010" has its first and last entries blanked, leaving only
            ' "heat" with content.
            If a_sKeywords(iPos).IndexOf("©") >= 0 Then a_sKeywords(iPos) = ""
            If Not (a_sKeywords(iPos).IndexOf("eywords") < 0) Then a_sKeywords(iPos) = ""
        Next
        sKeywordList = TextProcessing.s_ConvertStringArrayToString(a_sKeywords, "|")
    End Sub
    Public Sub CleanTitleFromStandardStarts(ByRef sTitle As String)
        Dim iPos As Integer
        Dim sTemp As String = "Chapter"
        iPos = sTitle.IndexOf(sTemp)
        ' Index 0 or 1 allows one leading character before "Chapter", but Replace removes every
        ' occurrence in the title, not just the first.
        If iPos = 0 Or iPos = 1 Then sTitle = sTitle.Replace(sTemp, "").Trim
        sTemp = "Data Descriptor:"
        ' Each phrase is removed wherever it occurs and the match is case-sensitive, hence both
        ' spellings; "Data Descriptor: Soil samples" becomes "Soil samples".
        If sTitle.IndexOf(sTitle) >= 0 Then sTitle = sTitle.Replace(sTemp, "").Trim
        sTemp = "Data descriptor:"
        If sTitle.IndexOf(sTitle) >= 0 Then sTitle = sTitle.Replace(sTemp, "").Trim
        sTemp = ": Research letter"
        If sTitle.IndexOf(sTitle) >= 0 Then sTitle = sTitle.Replace(sTemp, "").Trim
        sTemp = ": RESEARCH LETTER"
        If sTitle.IndexOf(sTitle) >= 0 Then sTitle = sTitle.Replace(sTemp, "").Trim
    End Sub
    Public Sub RemoveMetadataKeywordsFromKeywordList(ByRef sKeywordList As String)
        If sKeywordList Is Nothing Then Exit Sub
        If sKeywordList = "" Then Exit Sub

        ' The whole-string test is a quick check before splitting on "|".
        If sKeywordList.IndexOf("Issue ") >= 0 Then
            Dim a_sKeywords() As String = sKeywordList.Split(Chr(124))
            Dim iPos As Integer
            For iPos = 0 To UBound(a_sKeywords)
                ' The per-entry test requires a space before "Issue", so "Vol 2 Issue 3" is
                ' blanked while an entry starting "Issue 3" is kept.
                If a_sKeywords(iPos).IndexOf(" Issue ") >= 0 Then a_sKeywords(iPos) = ""
            Next
            ' The entries are rejoined with "|" over the full index range, including any blanked
            ' ones.
            sKeywordList = modBasicFileOperations.s_ConvertArrayToList(a_sKeywords, 0, UBound(a_sKeywords), "|")
        End If
    End Sub

End Module
