' Reads tab-separated bibliographic exports and filters their rows by document sub-type and by a
' year substring. For each article it takes the author countries and the citation and reader
' counts, and turns them into country-level totals or per-article shares. Column numbers arrive
' 1-based and are shifted to 0-based before each line is split on tabs. Country names become array
' indices through Trie.i_GetTriePositionForString over a name list with less/more pointer arrays,
' so results are only comparable when every call gets the same list. The reader-counting routines
' first map each per-country reader column of the header to a country index, then add each data
' row into caller-owned arrays that are not cleared here, so repeated calls accumulate.
Partial Module WoSandScopus

    ''' <summary>
    ''' Fills per-file, per-country accumulators through CalculateScopusAuthorData for every file in
    ''' sFileList, then writes one tab-separated row per file to sSaveFile. Each of the ten column
    ''' groups is one total column followed by one column per country in list order, so the header
    ''' loops and the data loops must stay in the same order.
    ''' </summary>
    Public Sub CalculateNormalisedImpactForCountries(ByRef sFileList() As String, ByRef iCitationCol As Integer, ByRef iAltmetricCol As Integer, ByRef iYearCol As Integer, ByRef sYear As String, ByRef iAuthorCol As Integer, _
                                                     ByRef iCountryCol As Integer, ByRef iSubTypeCol As Integer, ByRef sDocumentType As String, ByRef sSaveFile As String, ByRef frmSearch As Search)

        ' UBound gives the last index, not the count: three files give 2, so the loops below run 0
        ' to 2, and the accumulators use this as the bound of their first dimension.
        Dim iFileCount As Integer = UBound(sFileList)
        ' Upper bound of the country dimension of every accumulator; the output only reads indices
        ' 1 to iCountryCount, so index 0 is never written out.
        Dim iCountryLimit As Integer = 500

        ' Country names plus the less/more pointer arrays form the lookup structure that maps a
        ' name to its column index.
        Dim sCountry(iCountryLimit) As String
        Dim iCountryLessPtr(iCountryLimit) As Integer
        Dim iCountryMorePtr(iCountryLimit) As Integer
        Dim iCountryCount As Integer

        Dim iCounter As Integer
        Dim iFile As Integer

        ' Indexed (file, country). 'All' and 'Exact' arrays are kept side by side, and the output
        ' divides each citation or altmetric sum by the authorship number of the same kind.
        Dim fAllAuthorshipNumber(iFileCount, iCountryLimit) As Double
        Dim fExactAuthorshipNumber(iFileCount, iCountryLimit) As Double
        Dim fAllAuthorshipCitations(iFileCount, iCountryLimit) As Double
        Dim fAllAuthorshipLogCitations(iFileCount, iCountryLimit) As Double
        Dim fExactAuthorshipCitations(iFileCount, iCountryLimit) As Double
        Dim fExactAuthorshipLogCitations(iFileCount, iCountryLimit) As Double
        Dim fAllAuthorshipAltmetric(iFileCount, iCountryLimit) As Double
        Dim fAllAuthorshipLogAltmetric(iFileCount, iCountryLimit) As Double
        Dim fExactAuthorshipAltmetric(iFileCount, iCountryLimit) As Double
        Dim fExactAuthorshipLogAltmetric(iFileCount, iCountryLimit) As Double
        ' Per-file article counts, used as the denominators of each group's total column.
        Dim iAllAuthorshipArticleCount(iFileCount) As Integer
        Dim iExactAuthorshipArticleCount(iFileCount) As Integer


        ' Runs once, before the file loop, so every file shares one country list and index order
        ' and the output columns line up across rows.
        Call PreloadMainScopusCountries(sCountry, iCountryLessPtr, iCountryMorePtr, iCountryCount)


        For iFile = 0 To iFileCount
            ' Shows progress such as "2/5: name" in the form title; DoEvents lets the window
            ' repaint during a long run.
            frmSearch.Text = (iFile + 1).ToString & "/" & CStr(iFileCount + 1) & ": " & sFileList(iFile)
            System.Windows.Forms.Application.DoEvents()

            ' Adds this file's articles into row iFile of every accumulator. The header is written
            ' only after all files are read because it uses the iCountryCount value left after
            ' these ByRef calls.
            Call CalculateScopusAuthorData(sFileList(iFile), iFile, iFileCount, iAuthorCol, iCountryCol, iCitationCol, iAltmetricCol, iYearCol, sYear, iSubTypeCol, sDocumentType, sCountry, iCountryLessPtr, iCountryMorePtr, _
                                                              iCountryCount, iCountryLimit, iAllAuthorshipArticleCount, iExactAuthorshipArticleCount, fAllAuthorshipNumber, fExactAuthorshipNumber, _
                                                              fAllAuthorshipCitations, fAllAuthorshipLogCitations, fExactAuthorshipCitations, fExactAuthorshipLogCitations, _
                                                              fAllAuthorshipAltmetric, fAllAuthorshipLogAltmetric, fExactAuthorshipAltmetric, fExactAuthorshipLogAltmetric)

        Next iFile


        ' Creating the StreamWriter with a path replaces any existing file there.
        Dim swOutputFile As New System.IO.StreamWriter(sSaveFile)

        ' Each group label heads that group's total column and the country names head the rest; in
        ' the two number groups the total column holds the article count.
        swOutputFile.Write("File" & vbTab & "ExactAuthorshipNumber")
        For iCounter = 1 To iCountryCount
            swOutputFile.Write(vbTab & sCountry(iCounter))
        Next iCounter
        swOutputFile.Write(vbTab & "AllAuthorshipNumber")
        For iCounter = 1 To iCountryCount
            swOutputFile.Write(vbTab & sCountry(iCounter))
        Next iCounter
        swOutputFile.Write(vbTab & "ExactAuthorshipCitations/FractionalAuthorshipNumber")
        For iCounter = 1 To iCountryCount
            swOutputFile.Write(vbTab & sCountry(iCounter))
        Next iCounter
        swOutputFile.Write(vbTab & "AllAuthorshipCitations/AllAuthorshipNumber")
        For iCounter = 1 To iCountryCount
            swOutputFile.Write(vbTab & sCountry(iCounter))
        Next iCounter
        swOutputFile.Write(vbTab & "ExactAuthorshipAltmetric/FractionalAuthorshipNumber")
        For iCounter = 1 To iCountryCount
            swOutputFile.Write(vbTab & sCountry(iCounter))
        Next iCounter
        swOutputFile.Write(vbTab & "AllAuthorshipAltmetric/AllAuthorshipNumber")
        For iCounter = 1 To iCountryCount
            swOutputFile.Write(vbTab & sCountry(iCounter))
        Next iCounter
        swOutputFile.Write(vbTab & "ExactAuthorshipLogCitations/FractionalAuthorshipNumber")
        For iCounter = 1 To iCountryCount
            swOutputFile.Write(vbTab & sCountry(iCounter))
        Next iCounter
        swOutputFile.Write(vbTab & "AllAuthorshipLogCitations/AllAuthorshipNumber")
        For iCounter = 1 To iCountryCount
            swOutputFile.Write(vbTab & sCountry(iCounter))
        Next iCounter
        swOutputFile.Write(vbTab & "ExactAuthorshipLogAltmetric/FractionalAuthorshipNumber")
        For iCounter = 1 To iCountryCount
            swOutputFile.Write(vbTab & sCountry(iCounter))
        Next iCounter
        swOutputFile.Write(vbTab & "AllAuthorshipLogAltmetric/AllAuthorshipNumber")
        For iCounter = 1 To iCountryCount
            swOutputFile.Write(vbTab & sCountry(iCounter))
        Next iCounter
        ' Ends the header. Each data row must write the same number of cells, 1 + 10 ×
        ' (iCountryCount + 1), e.g. 41 cells for 3 countries.
        swOutputFile.WriteLine()

        Dim fSumExactAuthorshipCitations As Double
        Dim fSumAllAuthorshipCitations As Double
        Dim fSumExactAuthorshipAltmetric As Double
        Dim fSumAllAuthorshipAltmetric As Double
        Dim fSumExactAuthorshipLogCitations As Double
        Dim fSumAllAuthorshipLogCitations As Double
        Dim fSumExactAuthorshipLogAltmetric As Double
        Dim fSumAllAuthorshipLogAltmetric As Double

        ' One output row per file; the sums are reset here so that no totals carry over from the
        ' previous file.
        For iFile = 0 To iFileCount
            fSumExactAuthorshipCitations = 0
            fSumAllAuthorshipCitations = 0
            fSumExactAuthorshipAltmetric = 0
            fSumAllAuthorshipAltmetric = 0
            fSumExactAuthorshipLogCitations = 0
            fSumAllAuthorshipLogCitations = 0
            fSumExactAuthorshipLogAltmetric = 0
            fSumAllAuthorshipLogAltmetric = 0
            ' Sums each metric over countries 1 to iCountryCount to form the file-level totals;
            ' anything stored at country index 0 is left out.
            For iCounter = 1 To iCountryCount
                fSumExactAuthorshipCitations += fExactAuthorshipCitations(iFile, iCounter)
                fSumAllAuthorshipCitations += fAllAuthorshipCitations(iFile, iCounter)
                fSumExactAuthorshipAltmetric += fExactAuthorshipAltmetric(iFile, iCounter)
                fSumAllAuthorshipAltmetric += fAllAuthorshipAltmetric(iFile, iCounter)
                fSumExactAuthorshipLogCitations += fExactAuthorshipLogCitations(iFile, iCounter)
                fSumAllAuthorshipLogCitations += fAllAuthorshipLogCitations(iFile, iCounter)
                fSumExactAuthorshipLogAltmetric += fExactAuthorshipLogAltmetric(iFile, iCounter)
                fSumAllAuthorshipLogAltmetric += fAllAuthorshipLogAltmetric(iFile, iCounter)
            Next iCounter

            ' The first number after the file name is the exact-authorship article count, which
            ' sits under the ExactAuthorshipNumber heading.
            swOutputFile.Write(sFileList(iFile) & vbTab & CStr(iExactAuthorshipArticleCount(iFile)))

            For iCounter = 1 To iCountryCount
                ' Fractional authorship numbers are printed with three decimals; Format uses the
                ' current culture's decimal separator.
                swOutputFile.Write(vbTab & Format(fExactAuthorshipNumber(iFile, iCounter), "0.000"))
            Next iCounter
            swOutputFile.Write(vbTab & CStr(iAllAuthorshipArticleCount(iFile)))
            For iCounter = 1 To iCountryCount
                swOutputFile.Write(vbTab & Format(fAllAuthorshipNumber(iFile, iCounter), "0.000"))
            Next iCounter

            ' File-level mean is the sum over countries divided by the article count, e.g. 30
            ' summed citations over 12 articles gives 2.500; a zero count writes 0 instead of
            ' dividing.
            If iExactAuthorshipArticleCount(iFile) > 0 Then
                swOutputFile.Write(vbTab & Format(fSumExactAuthorshipCitations / iExactAuthorshipArticleCount(iFile), "0.000"))
            Else
                swOutputFile.Write(vbTab & "0")
            End If
            For iCounter = 1 To iCountryCount
                ' Per-country ratio: a country with a citation sum of 7.5 and an authorship number
                ' of 2.5 gets 3.000; a country with no authorship gets 0.
                If fExactAuthorshipNumber(iFile, iCounter) > 0 Then
                    swOutputFile.Write(vbTab & Format(fExactAuthorshipCitations(iFile, iCounter) / fExactAuthorshipNumber(iFile, iCounter), "0.000"))
                Else
                    swOutputFile.Write(vbTab & "0")
                End If
            Next iCounter
            If iAllAuthorshipArticleCount(iFile) > 0 Then
                swOutputFile.Write(vbTab & Format(fSumAllAuthorshipCitations / iAllAuthorshipArticleCount(iFile), "0.000"))
            Else
                swOutputFile.Write(vbTab & "0")
            End If
            For iCounter = 1 To iCountryCount
                If fAllAuthorshipNumber(iFile, iCounter) > 0 Then
                    swOutputFile.Write(vbTab & Format(fAllAuthorshipCitations(iFile, iCounter) / fAllAuthorshipNumber(iFile, iCounter), "0.000"))
                Else
                    swOutputFile.Write(vbTab & "0")
                End If
            Next iCounter
            ' The altmetric groups repeat the citation pattern with the altmetric accumulators and
            ' the same denominators.
            If iExactAuthorshipArticleCount(iFile) > 0 Then
                swOutputFile.Write(vbTab & Format(fSumExactAuthorshipAltmetric / iExactAuthorshipArticleCount(iFile), "0.000"))
            Else
                swOutputFile.Write(vbTab & "0")
            End If
            For iCounter = 1 To iCountryCount
                If fExactAuthorshipNumber(iFile, iCounter) > 0 Then
                    swOutputFile.Write(vbTab & Format(fExactAuthorshipAltmetric(iFile, iCounter) / fExactAuthorshipNumber(iFile, iCounter), "0.000"))
                Else
                    swOutputFile.Write(vbTab & "0")
                End If
            Next iCounter
            If iAllAuthorshipArticleCount(iFile) > 0 Then
                swOutputFile.Write(vbTab & Format(fSumAllAuthorshipAltmetric / iAllAuthorshipArticleCount(iFile), "0.000"))
            Else
                swOutputFile.Write(vbTab & "0")
            End If
            For iCounter = 1 To iCountryCount
                If fAllAuthorshipNumber(iFile, iCounter) > 0 Then
                    swOutputFile.Write(vbTab & Format(fAllAuthorshipAltmetric(iFile, iCounter) / fAllAuthorshipNumber(iFile, iCounter), "0.000"))
                Else
                    swOutputFile.Write(vbTab & "0")
                End If
            Next iCounter
            ' The log groups divide summed log values, so each cell is a mean of logs per
            ' authorship unit, not the log of a mean.
            If iExactAuthorshipArticleCount(iFile) > 0 Then
                swOutputFile.Write(vbTab & Format(fSumExactAuthorshipLogCitations / iExactAuthorshipArticleCount(iFile), "0.000"))
            Else
                swOutputFile.Write(vbTab & "0")
            End If
            For iCounter = 1 To iCountryCount
                If fExactAuthorshipNumber(iFile, iCounter) > 0 Then
                    swOutputFile.Write(vbTab & Format(fExactAuthorshipLogCitations(iFile, iCounter) / fExactAuthorshipNumber(iFile, iCounter), "0.000"))
                Else
                    swOutputFile.Write(vbTab & "0")
                End If
            Next iCounter
            If iAllAuthorshipArticleCount(iFile) > 0 Then
                swOutputFile.Write(vbTab & Format(fSumAllAuthorshipLogCitations / iAllAuthorshipArticleCount(iFile), "0.000"))
            Else
                swOutputFile.Write(vbTab & "0")
            End If
            For iCounter = 1 To iCountryCount
                If fAllAuthorshipNumber(iFile, iCounter) > 0 Then
                    swOutputFile.Write(vbTab & Format(fAllAuthorshipLogCitations(iFile, iCounter) / fAllAuthorshipNumber(iFile, iCounter), "0.000"))
                Else
                    swOutputFile.Write(vbTab & "0")
                End If
            Next iCounter
            If iExactAuthorshipArticleCount(iFile) > 0 Then
                swOutputFile.Write(vbTab & Format(fSumExactAuthorshipLogAltmetric / iExactAuthorshipArticleCount(iFile), "0.000"))
            Else
                swOutputFile.Write(vbTab & "0")
            End If
            For iCounter = 1 To iCountryCount
                If fExactAuthorshipNumber(iFile, iCounter) > 0 Then
                    swOutputFile.Write(vbTab & Format(fExactAuthorshipLogAltmetric(iFile, iCounter) / fExactAuthorshipNumber(iFile, iCounter), "0.000"))
                Else
                    swOutputFile.Write(vbTab & "0")
                End If
            Next iCounter
            If iAllAuthorshipArticleCount(iFile) > 0 Then
                swOutputFile.Write(vbTab & Format(fSumAllAuthorshipLogAltmetric / iAllAuthorshipArticleCount(iFile), "0.000"))
            Else
                swOutputFile.Write(vbTab & "0")
            End If
            For iCounter = 1 To iCountryCount
                If fAllAuthorshipNumber(iFile, iCounter) > 0 Then
                    swOutputFile.Write(vbTab & Format(fAllAuthorshipLogAltmetric(iFile, iCounter) / fAllAuthorshipNumber(iFile, iCounter), "0.000"))
                Else
                    swOutputFile.Write(vbTab & "0")
                End If
            Next iCounter
            swOutputFile.WriteLine()
        Next iFile

        ' Closing flushes the buffered rows to the file.
        swOutputFile.Close()

    End Sub

    ''' <summary>
    ''' Spreads each article's per-country reader counts over that article's author countries and
    ''' adds the result into fAuthorReaderCountry(author country, reader country). Author countries
    ''' are looked up in the Scopus list and reader-country headers in the Mendeley list, so each
    ''' list indexes its own dimension. The matrix is never cleared here, so repeated calls add up.
    ''' </summary>
    Public Sub CountReadersByAuthorCountry(ByRef sScopusInputFile As String, ByVal iAuthorCol As Integer, ByVal iAuthorCountryCol As Integer, ByVal iYearCol As Integer, ByRef sYear As String, _
                                                    ByVal iSubTypeCol As Integer, ByRef sDocumentType As String, ByRef sMendeleyCountryList() As String, ByRef iMendeleyCountryListLessPtr() As Integer, _
                                                    ByRef iMendeleyCountryListMorePtr() As Integer, ByRef iMendeleyCountryListCount As Integer, ByRef iMendeleyCountryListMax As Integer, _
                                                    ByRef sScopusCountryList() As String, ByRef iScopusCountryListLessPtr() As Integer, ByRef iScopusCountryListMorePtr() As Integer, ByRef iScopusCountryListCount As Integer, _
                                                    ByRef iScopusCountryListMax As Integer, ByRef fAuthorReaderCountry(,) As Double)

        ' Column arguments are 1-based and passed ByVal, so this shift to 0-based split indices
        ' stays local to the call.
        iAuthorCol = iAuthorCol - 1
        iAuthorCountryCol = iAuthorCountryCol - 1
        iSubTypeCol = iSubTypeCol - 1
        iYearCol = iYearCol - 1

        Dim iMaxFilePtr As Integer
        Dim iReaders As Integer
        Dim sLine As String
        Dim sFileLine() As String
        Dim iFileCounter As Integer
        Dim iAuthorCountCount As Integer
        Dim iMendeleyCountryPtr As Integer
        Dim iAuthorListPtr As Integer
        ' Starts at 0 and is raised to the first reader-country column, so it becomes the minimum
        ' row width.
        Dim iMendeleyCountryListMin As Integer
        Dim iCountryFrequencyPtr() As Integer

        ' Upper bound on the distinct author countries one article can contribute through the
        ' helper.
        Dim iAuthorCountLimit As Integer = 1000

        Dim sAuthorCountryList(iAuthorCountLimit) As String
        Dim iAuthorCountryListFrequency(iAuthorCountLimit) As Integer
        Dim iAuthorListCount As Integer
        Dim iArticleAuthorsCountryCount As Integer
        Dim iArticleExactAuthorsCountryCount As Integer

        Dim srFile As New System.IO.StreamReader(sScopusInputFile)

        'Find AuthorCountry columns
        sLine = srFile.ReadLine
        If sLine IsNot Nothing Then
            ' The returned index is where the per-country reader columns begin; every header cell
            ' from there to the end of the line is mapped to a Mendeley country index.
            iMaxFilePtr = i_GetFirstCountryReaderCountColumn(sLine)
            If iMaxFilePtr > iMendeleyCountryListMin Then iMendeleyCountryListMin = iMaxFilePtr
            sFileLine = sLine.Split(CChar(vbTab))
            ' The 1000 spare slots let data rows wider than the header index zero entries instead
            ' of running off the array, so such columns land on reader-country index 0.
            ReDim iCountryFrequencyPtr(UBound(sFileLine) + 1000)
            For iFileCounter = iMaxFilePtr To UBound(sFileLine)
                iCountryFrequencyPtr(iFileCounter) = Trie.i_GetTriePositionForString(sFileLine(iFileCounter), sMendeleyCountryList, iMendeleyCountryListLessPtr, iMendeleyCountryListMorePtr, iMendeleyCountryListCount, False)
            Next
            ' Moves past the header so the loop below sees only data rows.
            sLine = srFile.ReadLine
        End If

        While sLine IsNot Nothing
            sFileLine = sLine.Split(CChar(vbTab))

            ' Rows too short to reach the first reader column are skipped.
            If UBound(sFileLine) >= iMendeleyCountryListMin Then
                ' An empty sDocumentType or sYear switches that filter off. The type must equal
                ' the sub-type cell exactly, while the year only has to occur inside the year
                ' cell, so "201" matches "2015".
                If sDocumentType = "" OrElse sDocumentType = sFileLine(iSubTypeCol) Then
                    If sYear = "" OrElse sFileLine(iYearCol).IndexOf(sYear) >= 0 Then

                        ' Reset for each article before the helper fills the author-country list
                        ' and its frequencies.
                        iAuthorListCount = 0
                        iArticleAuthorsCountryCount = 0
                        iArticleExactAuthorsCountryCount = 0
                        Call GetCountryAffliationFrequenciesFromScopusAuthorInformation(sFileLine(iAuthorCol), sFileLine(iAuthorCountryCol), sAuthorCountryList, iAuthorCountryListFrequency, iAuthorListCount, iAuthorCountLimit, iArticleAuthorsCountryCount, iArticleExactAuthorsCountryCount)

                        'Count the total number of articles by author countries.
                        iAuthorListPtr = 0
                        ' iAuthorListPtr becomes the total of all author-country frequencies, the
                        ' denominator of each country's share.
                        For iAuthorCountCount = 1 To iAuthorListCount
                            iAuthorListPtr += iAuthorCountryListFrequency(iAuthorCountCount)
                        Next iAuthorCountCount

                        'Find, if Mendeley reader is in Author Countries, the country in Scopus country varable.
                        If iArticleExactAuthorsCountryCount > 0 AndAlso iAuthorListPtr > 0 Then

                            ' Reached only when at least one author country matched exactly and
                            ' the frequencies sum above zero, which also keeps the division below
                            ' away from zero; each remaining column holds one country's reader
                            ' count.
                            For iFileCounter = iMaxFilePtr To UBound(sFileLine)
                                Try
                                    ' Val reads the leading number and gives 0 for text, so blank
                                    ' or non-numeric cells fail the > 0 test; the Catch drops
                                    ' cells too large to convert to Integer.
                                    iReaders = CInt(Val(sFileLine(iFileCounter)))
                                    If iReaders > 0 Then
                                        For iAuthorCountCount = 1 To iAuthorListCount
                                            ' The author-country index depends only on the author
                                            ' entry, not on the reader column being spread.
                                            iMendeleyCountryPtr = Trie.i_GetTriePositionForString(sAuthorCountryList(iAuthorCountCount), sScopusCountryList, iScopusCountryListLessPtr, iScopusCountryListMorePtr, iScopusCountryListCount, False)
                                            ' Each author country gets readers × its frequency /
                                            ' total frequency. With 10 readers and authors from A
                                            ' twice and B once, A gets 6.667 and B 3.333, so the
                                            ' shares from one column sum to its count.
                                            fAuthorReaderCountry(iMendeleyCountryPtr, iCountryFrequencyPtr(iFileCounter)) = fAuthorReaderCountry(iMendeleyCountryPtr, iCountryFrequencyPtr(iFileCounter)) + (iReaders * iAuthorCountryListFrequency(iAuthorCountCount) / iAuthorListPtr)
                                        Next iAuthorCountCount
                                    End If
                                Catch ex As Exception

                                End Try
                            Next iFileCounter
                        End If
                    End If
                End If
            End If

            sLine = srFile.ReadLine
        End While

        ' Closes the input once all rows are read.
        srFile.Close()

    End Sub


    Public Sub CountReadersAndSelfReadersByCountry(ByRef sScopusInputFile As String, ByVal iFile As Integer, ByVal iLastFile As Integer, ByVal iAuthorCol As Integer, ByVal iAuthorCountryCol As Integer, _
                                                   ByVal iCitationsCol As Integer, ByVal iAltmetricCol As Integer, ByVal iYearCol As Integer, ByRef sYear As String, ByVal iSubTypeCol As Integer, ByRef sDocumentType As String, _
                                                   ByRef sCountryList() As String, ByRef iCountryListLessPtr() As Integer, ByRef iCountryListMorePtr() As Integer, ByRef iCountryListCount As Integer, ByRef iCountryListMax As Integer, _
                                                   ByRef iCountryListReaderCount(,) As Integer, ByRef fCountryListSelfReaderCount(,) As Double, ByRef fCountryListReadbyCount(,) As Double, _
                                                   ByRef iCountryReaders As Integer, ByRef iTotalReaders As Integer)

        If MsgBox("aLL CODE AFTER THIS LINE NEEDS TO BE REWRITTEN") <> 0 Then Exit Sub


        Dim sLine As String
        Dim iReaders As Integer
        Dim iFileCounter As Integer
        Dim sFile() As String
        Dim iAuthorCountryHash() As Integer

        Dim iTempPtr As Integer

        Dim iMaxFilePtr As Integer

        iAuthorCol = iAuthorCol - 1
        iAuthorCountryCol = iAuthorCountryCol - 1
        iCitationsCol = iCitationsCol - 1
        iAltmetricCol = iAltmetricCol - 1
        iSubTypeCol = iSubTypeCol - 1
        iYearCol = iYearCol - 1

        iCountryReaders = 0
        iTotalReaders = 0

        'Find AuthorCountry columns
        iMaxFilePtr = Math.Max(iCitationsCol, iAltmetricCol)
        Dim srFile As New System.IO.StreamReader(sScopusInputFile)
        sLine = srFile.ReadLine
        If sLine IsNot Nothing Then
            iTempPtr = i_GetFirstCountryReaderCountColumn(sLine)
            If iTempPtr > iMaxFilePtr Then iMaxFilePtr = iTempPtr
            sFile = sLine.Split(CChar(vbTab))
            ReDim iAuthorCountryHash(UBound(sFile) + 1000)
            For iFileCounter = iTempPtr To UBound(sFile)
                iAuthorCountryHash(iFileCounter) = Trie.i_GetTriePositionForString(sFile(iFileCounter), sCountryList, iCountryListLessPtr, iCountryListMorePtr, iCountryListCount, False)
            Next
            sLine = srFile.ReadLine
        End If

        While sLine IsNot Nothing
            sFile = sLine.Split(CChar(vbTab))
            If UBound(sFile) >= iMaxFilePtr Then
                If sDocumentType = "" OrElse sDocumentType = sFile(iSubTypeCol) Then
                    If sYear = "" OrElse sFile(iYearCol).IndexOf(sYear) >= 0 Then
                        Try
                            iReaders = CInt(Val(sFile(iAltmetricCol)))
                            If iReaders > 0 Then iTotalReaders += iReaders
                        Catch ex As Exception

                        End Try
                        For iFileCounter = iTempPtr To UBound(sFile)
                            Try
                                iReaders = CInt(Val(sFile(iFileCounter)))
                                If iReaders > 0 Then
                                    iCountryListReaderCount(iFile, iAuthorCountryHash(iFileCounter)) += iReaders
                                    iCountryReaders += iReaders
                                End If
                            Catch ex As Exception

                            End Try
                        Next iFileCounter
                    End If
                End If
            End If
            sLine = srFile.ReadLine
        End While

        srFile.Close()

    End Sub
    ''' <summary>
    ''' Adds the per-country reader counts of every qualifying row into row iFile of
    ''' iCountryListReaderCount, using the header to map each reader column to a country.
    ''' iTotalReaders sums the overall reader column and iCountryReaders sums the per-country
    ''' columns. Both are zeroed on entry, so they describe this file alone, while the matrix row
    ''' keeps accumulating.
    ''' </summary>
    Public Sub CountReadersByCountry(ByRef sScopusInputFile As String, ByVal iFile As Integer, ByVal iLastFile As Integer, ByVal iAuthorCol As Integer, ByVal iAuthorCountryCol As Integer, _
                                                   ByVal iCitationsCol As Integer, ByVal iAltmetricCol As Integer, ByVal iYearCol As Integer, ByRef sYear As String, ByVal iSubTypeCol As Integer, ByRef sDocumentType As String, _
                                                   ByRef sCountryList() As String, ByRef iCountryListLessPtr() As Integer, ByRef iCountryListMorePtr() As Integer, ByRef iCountryListCount As Integer, ByRef iCountryListMax As Integer, _
                                                   ByRef iCountryListReaderCount(,) As Integer, ByRef iCountryReaders As Integer, ByRef iTotalReaders As Integer)

        Dim sLine As String
        Dim iReaders As Integer
        Dim iFileCounter As Integer
        Dim sFile() As String
        Dim iAuthorCountryBasePtr As Integer
        Dim iAuthorCountryHash() As Integer


        ' The 1-based column numbers become 0-based split indices; being ByVal, the caller's
        ' values are unchanged.
        iAuthorCol = iAuthorCol - 1
        iAuthorCountryCol = iAuthorCountryCol - 1
        iCitationsCol = iCitationsCol - 1
        iAltmetricCol = iAltmetricCol - 1
        iSubTypeCol = iSubTypeCol - 1
        iYearCol = iYearCol - 1


        iCountryReaders = 0
        iTotalReaders = 0


        'Find AuthorCountry columns
        Dim iReaderHashSpan As Integer = Math.Max(iCitationsCol, iAltmetricCol)
        Dim srFile As New System.IO.StreamReader(sScopusInputFile)
        sLine = srFile.ReadLine
        If sLine IsNot Nothing Then
            iAuthorCountryBasePtr = i_GetFirstCountryReaderCountColumn(sLine)
            ' iReaderHashSpan ends as the largest of the citation, reader and first reader-country
            ' columns, which is the minimum UBound a row needs; columns 12, 14 and 20 (0-based)
            ' require at least 20.
            If iAuthorCountryBasePtr > iReaderHashSpan Then iReaderHashSpan = iAuthorCountryBasePtr
            sFile = sLine.Split(CChar(vbTab))
            ' The spare slots keep wider data rows inside the array, and their unmapped columns
            ' count toward country index 0.
            ReDim iAuthorCountryHash(UBound(sFile) + 1000)
            For iFileCounter = iAuthorCountryBasePtr To UBound(sFile)
                iAuthorCountryHash(iFileCounter) = Trie.i_GetTriePositionForString(sFile(iFileCounter), sCountryList, iCountryListLessPtr, iCountryListMorePtr, iCountryListCount, False)
            Next
            sLine = srFile.ReadLine
        End If

        While sLine IsNot Nothing
            sFile = sLine.Split(CChar(vbTab))
            If UBound(sFile) >= iReaderHashSpan Then
                ' Same filters as the other readers: an empty filter passes everything, the
                ' sub-type must match exactly and the year is a substring test.
                If sDocumentType = "" OrElse sDocumentType = sFile(iSubTypeCol) Then
                    If sYear = "" OrElse sFile(iYearCol).IndexOf(sYear) >= 0 Then
                        Try
                            ' The altmetric column gives the article's total reader count, kept
                            ' apart from iCountryReaders, which counts only readers listed in a
                            ' country column.
                            iReaders = CInt(Val(sFile(iAltmetricCol)))
                            If iReaders > 0 Then iTotalReaders += iReaders
                        Catch ex As Exception

                        End Try
                        For iFileCounter = iAuthorCountryBasePtr To UBound(sFile)
                            Try
                                ' Non-numeric cells become 0 through Val and are skipped;
                                ' oversized values are dropped by the Catch.
                                iReaders = CInt(Val(sFile(iFileCounter)))
                                If iReaders > 0 Then
                                    ' The column index maps through the header table to a country,
                                    ' so two columns mapped to the same country both add into it.
                                    iCountryListReaderCount(iFile, iAuthorCountryHash(iFileCounter)) += iReaders
                                    iCountryReaders += iReaders
                                End If
                            Catch ex As Exception

                            End Try
                        Next iFileCounter
                    End If
                End If
            End If
            sLine = srFile.ReadLine
        End While

        srFile.Close()

    End Sub


    ''' <summary>
    ''' Writes one line per qualifying article to sAuthorShareOutputFile: its ID, citations,
    ''' readers, zero-clamped readers, log-transformed counts and each country's share of the
    ''' article's authors. Also counts articles per file in the two ByRef count arrays. Every
    ''' article with any author country is counted in iCountryListAllAuthorsCount, but only those
    ''' whose author countries all matched exactly get a line.
    ''' </summary>
    Public Sub CalculateAndSaveScopusAuthorData(ByRef sScopusInputFile As String, ByVal iFile As Integer, ByVal iLastFile As Integer, ByVal iIDCol As Integer, ByVal iAuthorCol As Integer, ByVal iCountryCol As Integer, _
                                                   ByVal iCitationsCol As Integer, ByVal iAltmetricCol As Integer, ByVal iYearCol As Integer, ByRef sYear As String, ByVal iSubTypeCol As Integer, ByRef sDocumentType As String, _
                                                   ByRef sCountryList() As String, ByRef iCountryListLessPtr() As Integer, ByRef iCountryListMorePtr() As Integer, ByRef iCountryListCount As Integer, ByRef iCountryListMax As Integer, _
                                                   ByRef iCountryListAllAuthorsCount() As Integer, ByRef iCountryListExactAuthorsOnlyCount() As Integer, ByRef sAuthorShareOutputFile As String)

        iIDCol = iIDCol - 1
        iAuthorCol = iAuthorCol - 1
        iCountryCol = iCountryCol - 1
        iCitationsCol = iCitationsCol - 1
        iAltmetricCol = iAltmetricCol - 1
        iSubTypeCol = iSubTypeCol - 1
        iYearCol = iYearCol - 1

        Dim sLine As String
        Dim sFile() As String
        Dim iCounter As Integer

        'Find AuthorCountry columns
        Dim iMaxFilePtr As Integer = Math.Max(iCitationsCol, iAltmetricCol)

        Dim iCountryListPtr As Integer
        Dim flogCitations As Double
        Dim flogReaders As Double

        ' Upper bound on the author-country entries kept for one article.
        Dim iArticleAuthorLimit As Integer = 300

        Dim sAuthorCountry(iArticleAuthorLimit) As String
        Dim iAuthorCountryFrequency(iArticleAuthorLimit) As Integer
        Dim iArticleAuthorCount As Integer
        Dim iArticleAuthorsCountryCount As Integer
        Dim iArticleExactAuthorsCountryCount As Integer
        Dim iCitations, iReaders As Integer
        Dim iLogAltmetric As Integer

        ' Indexed by country list position 0 to iCountryListCount and cleared again for each
        ' article.
        Dim fCountryCount(iCountryListCount) As Double 'Will have zeros to start by default.

        Dim srFile As New System.IO.StreamReader(sScopusInputFile)
        ' The output file is replaced if it already exists.
        Dim swAuthorShare As New System.IO.StreamWriter(sAuthorShareOutputFile)

        swAuthorShare.Write("ID" & vbTab & "Citations" & vbTab & "Readers" & vbTab & "ReadersZ" & vbTab & "GeoCitations" & vbTab & "GeoReaders")
        For iCounter = 1 To iCountryListCount
            ' Country headings drop spaces, parentheses and commas, so "Hong Kong (China)" becomes
            ' "HongKongChina".
            swAuthorShare.Write(vbTab & sCountryList(iCounter).Replace(" ", "").Replace("(", "").Replace(")", "").Replace(",", ""))
        Next iCounter
        swAuthorShare.WriteLine()

        'Heading Line to skip
        sLine = srFile.ReadLine

        ' The first read above took the header, so this second read starts the data.
        If sLine IsNot Nothing Then sLine = srFile.ReadLine
        While sLine IsNot Nothing
            sFile = sLine.Split(CChar(vbTab))

            'Make sure a reader is not be searched for in a column that doesn't exist.
            If UBound(sFile) >= iMaxFilePtr Then
                ' Only the citation and reader columns are checked against the row width; the ID,
                ' author, country, sub-type and year columns are expected to lie within it.
                If sDocumentType = "" OrElse sDocumentType = sFile(iSubTypeCol) Then
                    If sYear = "" OrElse sFile(iYearCol).IndexOf(sYear) >= 0 Then

                        Call GetCountryAffliationFrequenciesFromScopusAuthorInformation(sFile(iAuthorCol), sFile(iCountryCol), sAuthorCountry, iAuthorCountryFrequency, iArticleAuthorCount, iArticleAuthorLimit, iArticleAuthorsCountryCount, iArticleExactAuthorsCountryCount)

                        ' Cleared for each article because only the current authors' countries are
                        ' assigned below.
                        For iCounter = 1 To iCountryListCount
                            fCountryCount(iCounter) = 0
                        Next iCounter

                        ' Articles with no author-country entries are neither counted nor written.
                        If iArticleAuthorCount > 0 Then
                            iCountryListAllAuthorsCount(iFile) += 1
                            ' Equal exact and total counts mean every author country matched
                            ' exactly; only such articles count as exact-only and get an output
                            ' line.
                            If iArticleExactAuthorsCountryCount = iArticleAuthorsCountryCount Then
                                iCountryListExactAuthorsOnlyCount(iFile) += 1

                            End If
                            Try
                                ' Val turns non-numeric cells into 0; the Catch sets 0 when the
                                ' value is too large for Integer.
                                iCitations = CInt(Val(sFile(iCitationsCol)))
                            Catch ex As Exception
                                iCitations = 0
                            End Try
                            Try
                                iReaders = CInt(Val(sFile(iAltmetricCol)))
                            Catch ex As Exception
                                iReaders = 0
                            End Try

                            For iCounter = 1 To iArticleAuthorCount
                                iCountryListPtr = Trie.i_GetTriePositionForString(sAuthorCountry(iCounter), sCountryList, iCountryListLessPtr, iCountryListMorePtr, iCountryListCount, False)
                                ' A country's share is its frequency divided by the exact-match
                                ' count, so A twice and B once give 0.6667 and 0.3333. With an
                                ' exact count of 0 the Double division raises no exception, and
                                ' the test below keeps such articles out of the file.
                                fCountryCount(iCountryListPtr) = iAuthorCountryFrequency(iCounter) / iArticleExactAuthorsCountryCount
                            Next iCounter

                            If iArticleExactAuthorsCountryCount = iArticleAuthorsCountryCount AndAlso iArticleExactAuthorsCountryCount > 0 Then

                                Try
                                    ' The natural log of 1 + count keeps zero counts at 0; 9
                                    ' citations give ln 10 = 2.3026.
                                    flogCitations = Math.Log(CDbl(1 + iCitations))
                                Catch ex As Exception
                                    flogCitations = -1
                                End Try
                                ' A negative reader count writes GeoReaders as 0 instead of taking
                                ' a log.
                                If iReaders >= 0 Then
                                    Try
                                        flogReaders = Math.Log(CDbl(1 + iReaders))
                                    Catch ex As Exception
                                        flogReaders = -1
                                    End Try
                                Else
                                    flogReaders = 0
                                End If
                                ' ReadersZ is the reader count with negatives clamped to 0, so -1
                                ' becomes 0 and 5 stays 5.
                                If iReaders < 0 Then
                                    iLogAltmetric = 0
                                Else
                                    iLogAltmetric = iReaders
                                End If

                                ' Column order matches the header: ID, Citations, Readers,
                                ' ReadersZ, GeoCitations, GeoReaders, then the country shares.
                                swAuthorShare.Write(sFile(iIDCol) & vbTab & CStr(iCitations) & vbTab & CStr(iReaders) & vbTab & CStr(iLogAltmetric) & vbTab & Format(flogCitations, "0.0000") & vbTab & Format(flogReaders, "0.0000"))
                                For iCounter = 1 To iCountryListCount
                                    ' "0.####" prints up to four decimals and drops trailing
                                    ' zeros, so a country not among the authors prints 0.
                                    swAuthorShare.Write(vbTab & Format(fCountryCount(iCounter), "0.####"))
                                Next iCounter
                                swAuthorShare.WriteLine()

                            End If
                        End If
                    End If
                End If
            End If

            sLine = srFile.ReadLine
        End While

        ' Closing the writer flushes every buffered article line.
        srFile.Close()
        swAuthorShare.Close()

    End Sub


End Module
