Partial Module WoSandScopus
    Public Sub CopyFilesWithMatchingAuthorCounts(ByRef sScopusFolder As String, ByVal iAuthorIdsCol As Integer, ByRef iAuthorNamesCol As Integer, ByRef iAuthorCount As Integer, ByRef frmSearch As Search)
        'Search through all Scopus data files and copy articles with the matching number of unique authors to a file
        Dim sScopusFiles(-1) As String
        sScopusFiles = System.IO.Directory.GetFiles(sScopusFolder, "*.txt")
        If UBound(sScopusFiles) < 0 Then Exit Sub
        ' Maximum is the file count while Value is set to the 0-based index before each file, so
        ' the bar never reaches the end and the title shows files already done.
        frmSearch.progSearchProgressBar.Maximum = UBound(sScopusFiles) + 1
        frmSearch.progSearchProgressBar.Visible = True
        Dim FileCounter As Integer                          'Counts how many Scopus files processed so far
        For FileCounter = 0 To UBound(sScopusFiles)
            frmSearch.Text = FileCounter & "/" & UBound(sScopusFiles) + 1 & ": " & sScopusFiles(FileCounter)
            frmSearch.progSearchProgressBar.Value = FileCounter
            ' DoEvents lets the form repaint between files, and clicks queued meanwhile are
            ' handled here too.
            Application.DoEvents()
            ' Cancelling an overwrite prompt skips only that file; the loop carries on with the
            ' next one.
            CopyFileWithMatchingAuthorCounts(sScopusFiles(FileCounter), iAuthorIdsCol, iAuthorNamesCol, iAuthorCount)
        Next FileCounter
        frmSearch.progSearchProgressBar.Visible = False
    End Sub

    Public Sub CopyFilesWithMatchingCountryAffiliationsMultiple(ByRef sScopusFolder As String, ByRef sCountryName As String, ByVal bAllFromCountry As Boolean, ByVal bFirstFromCountryOnly As Boolean, ByVal bExactMatchOnly As Boolean, ByVal bExtraFiltering As Boolean, ByVal iCountryListCol As Integer, ByRef sAllowedFirstNames() As String, ByRef frmSearch As Search)
        'Search through all Scopus data files and copy articles with matching country names to a file
        Dim sScopusFiles(-1) As String
        sScopusFiles = System.IO.Directory.GetFiles(sScopusFolder, "*.txt")
        If UBound(sScopusFiles) < 0 Then Exit Sub
        frmSearch.progSearchProgressBar.Maximum = UBound(sScopusFiles) + 1
        frmSearch.progSearchProgressBar.Visible = True
        Dim FileCounter As Integer                          'Counts how many Scopus files processed so far
        For FileCounter = 0 To UBound(sScopusFiles)
            frmSearch.Text = FileCounter & "/" & UBound(sScopusFiles) + 1 & ": " & sScopusFiles(FileCounter)
            frmSearch.progSearchProgressBar.Value = FileCounter
            Application.DoEvents()
            CopyFileWithMatchingCountryAffiliationsMultiple(sScopusFiles(FileCounter), sCountryName, bAllFromCountry, bFirstFromCountryOnly, bExactMatchOnly, bExtraFiltering, iCountryListCol, sAllowedFirstNames)
        Next FileCounter
        frmSearch.progSearchProgressBar.Visible = False
    End Sub

    Public Sub CopyFileWithMatchingAuthorCounts(ByRef sScopusFile As String, ByVal iAuthorIdsCol As Integer, ByRef iAuthorNamesCol As Integer, ByRef iAuthorCount As Integer)
        'Search the passed Scopus data file and save all records with the passed number of authors to another file, with the original name + number of matching authors + ".txt" as an extension
        'Uses author IDs in column iAuthorIdsCol if it is non-blank, else it uses author names in column iAuthorNamesCol
        Dim iMinCol As Integer                      'Minimum number of columns that the row being processed must have
        ' A row must reach both columns, whichever one is used, so shorter rows are dropped
        ' without notice.
        iMinCol = Math.Max(iAuthorIdsCol, iAuthorNamesCol)

        Dim sDataLine As String                     'Stores line read from input file
        Dim sDataBits(-1) As String                 'Stores tab delimited elements of the line being processed
        Dim iUniqueAuthors As Integer               'Stores how many unique authors are listed in relevant field

        Dim sOutFile As String                      'Name of the file to be saved
        sOutFile = modSiteNameExtractionAndSiteADMs.s_ChopFileNameExtension(sScopusFile) & iAuthorCount & ".txt"    'Takes the filepath in sSCopusFile, chops off the ".txt" file extension and replaces it with the number of matching authors sought and ".txt"
        If System.IO.File.Exists(sOutFile) Then
            If MsgBox("Warning! " & sOutFile & " will be overwritten", MsgBoxStyle.OkCancel) = MsgBoxResult.Cancel Then Exit Sub
        End If

        'Create or overwrite this output file
        Dim swOut As System.IO.StreamWriter
        Try
            swOut = New System.IO.StreamWriter(sOutFile)
        Catch ex As Exception
            MsgBox("Fatal error! System error - can't create file " & sOutFile)
            End
        End Try
        Dim srIn As New System.IO.StreamReader(sScopusFile)
        sDataLine = srIn.ReadLine()                'Read in the next line of data from the input file to the string variable
        ' The first line is taken as the header and copied whatever it holds, so every output
        ' starts with the headings.
        If sDataLine Is Nothing = False Then        'Copy column headings
            swOut.WriteLine(sDataLine)
            sDataLine = srIn.ReadLine()
        End If
        Do Until sDataLine Is Nothing               'Check for the end-of-file character
            ' Blank lines are skipped and not copied.
            If sDataLine <> "" Then
                sDataBits = sDataLine.Split(CChar(vbTab))         'Separate tab delimited elements into sDataBits()
                If UBound(sDataBits) >= iMinCol Then
                    iUniqueAuthors = 0
                    ' IDs are preferred, and names are used only when the ID cell is empty, so a
                    ' row is never counted both ways.
                    If sDataBits(iAuthorIdsCol) <> "" Then
                        iUniqueAuthors = i_CountUniqueAuthorsAndRemoveDuplicates(sDataBits(iAuthorIdsCol))               'Get number of unique authors in Scopus authors field
                    Else                            'If there are no author IDs - which is frequent, annoyingly - then use author names instead
                        iUniqueAuthors = i_CountUniqueAuthorsAndRemoveDuplicates(sDataBits(iAuthorNamesCol))
                    End If
                    ' Only an exact match is written; rows with more or fewer authors are left
                    ' out.
                    If iUniqueAuthors = iAuthorCount Then       'Copy the outstring string to the output file
                        swOut.WriteLine(sDataLine)
                    End If
                End If
            End If
            sDataLine = srIn.ReadLine               'Read in the next line of data from the input file to the string variable
        Loop

        srIn.Close()                         'Close the input stream file
        swOut.Close()               'Close the output stream
    End Sub

    Public Sub CopyFileWithMatchingCountryAffiliationsMultiple(ByRef sScopusFile As String, ByRef sCountryNames As String, ByVal bAllAuthorsMustBeFromCountry As Boolean, ByVal bCheckFirstFromCountryOnly As Boolean, ByVal bExactMatchOnly As Boolean, ByVal bExtraFiltering As Boolean, ByVal iCountryListCol As Integer, ByRef sAllowedFirstNames() As String)
        'Search the passed Scopus data file and save all records with the passed country names in addresses to another file, with the original name + "-AnyAuthX", "-FirstAuthX" or "-OnlyX" instead of ".txt" as a file extension
        'Copies the row if any one or ALL authors are from the target country, depending on the setting of the bAllAuthorsMustBeFromCountry flag
        'Set bCheckFirstFromCountryOnly to just check the first author's affiliation
        'Set bExactMatchOnly to match abbreviations to abbreviations only rather than all partial matches
        'Filters rows by checking the first author's first name against a permitted list if one is specified
        Const iFirstNameCol As Integer = 15         'First name of the first author, usually used to determine gender
        Dim sDataLine As String                     'Stores line read from input file
        Dim sDataBits(-1) As String                 'Stores tab delimited elements of the line being processed
        Dim sCountryList(-1) As String              'Stores tab delimited list of countries in sDataBits(iCountryListCol)
        Dim sTargetCountries() As String            'Stores delimited list of countries being searched for
        Dim sFirstName As String                    'Store the first name of the first author
        Dim iCountryCounter As Integer              'Count the countries listed in sCountryList in case it contains multiple descriptions

        'Abbreviate the country names so there are enough chars for an extension; "United Kingdom" -> "Uk", "United States" -> "Usa", "Ireland" -> "Ie"
        sTargetCountries = sCountryNames.Split(CChar("|"))                                          'Split substrings delimited by "|" into an array
        If sAllowedFirstNames IsNot Nothing Then sAllowedFirstNames = String.Join("|", sAllowedFirstNames).ToLower.Split(CChar("|"))
        Dim sCountryNamesAbbreviated As String
        ' Replacements run in order on the whole string, and then the pipes are removed, so
        ' "United Kingdom|Ireland" gives "UkIe". Countries not listed here keep their full names
        ' in the file name.
        sCountryNamesAbbreviated = sCountryNames.Replace("United Kingdom", "Uk").Replace("United States", "Usa").Replace("Ireland", "Ie").Replace("Australia", "Aus").Replace("New Zealand", "Nz").Replace("South Africa", "Rsa").Replace("Canada", "Ca").Replace("|", "")

        Dim sOutFile As String                                                                      'Name of the file to be saved
        ' bAllAuthorsMustBeFromCountry picks the "-Only" name even when bCheckFirstFromCountryOnly
        ' is also set.
        If bAllAuthorsMustBeFromCountry = True Then
            sOutFile = modSiteNameExtractionAndSiteADMs.s_ChopFileNameExtension(sScopusFile) & "-Only" & sCountryNamesAbbreviated & ".txt"                              'Takes the filepath in sSCopusFile, chops off the ".txt" file extension and replaces it with "-OnlyX.txt" where X is the country name
        Else
            If bCheckFirstFromCountryOnly = True Then
                sOutFile = modSiteNameExtractionAndSiteADMs.s_ChopFileNameExtension(sScopusFile) & "-FirstAuth" & sCountryNamesAbbreviated & ".txt"                              'Takes the filepath in sSCopusFile, chops off the ".txt" file extension and replaces it with "-FirstAuthX.txt" where X is the country name
            Else
                sOutFile = modSiteNameExtractionAndSiteADMs.s_ChopFileNameExtension(sScopusFile) & "-AnyAuth" & sCountryNamesAbbreviated & ".txt"                              'Takes the filepath in sSCopusFile, chops off the ".txt" file extension and replaces it with "-AnyAuthX.txt" where X is the country name
            End If
        End If
        If System.IO.File.Exists(sOutFile) Then                                                         'Don't overwrite an existing file without checking with the user
            If MsgBox("Warning! " & sOutFile & " will be overwritten", MsgBoxStyle.OkCancel) = MsgBoxResult.Cancel Then Exit Sub
        End If
        Dim bAtLeastOneFromCountry As Boolean       'Flag; set to true if at least one author listed is from the target coutntry
        Dim bSomeAreNotFromCountry As Boolean       'Flag; set to true if at least one author listed is possibly not from the target coutntry
        Dim bFirstIsFromCountry As Boolean          'Flag; set to true if the FIRST author listed is from the target coutntry
        Dim swOut As System.IO.StreamWriter
        Try
            swOut = New System.IO.StreamWriter(sOutFile)          'Create or overwrite this output file
        Catch ex As Exception
            MsgBox("Fatal error! System error - can't create file " & sOutFile)
            End
        End Try
        Dim srIn As New System.IO.StreamReader(sScopusFile)
        Try
        sDataLine = srIn.ReadLine()                'Read in the next line of data from the input file to the string variable
        If sDataLine Is Nothing = False Then        'Copy column headings
            swOut.WriteLine(sDataLine)
            sDataLine = srIn.ReadLine()
        End If
        Do Until sDataLine Is Nothing               'Check for the end-of-file character
            If sDataLine <> "" Then
                sDataBits = sDataLine.Split(CChar(vbTab))         'Separate tab delimited elements of the line into sDataBits()
                If UBound(sDataBits) >= iCountryListCol Then
                    If sDataBits(iCountryListCol) <> "" Then
                        ' Pipes at the ends are trimmed, but an inner "||" still yields an empty
                        ' entry. That entry matches no non-empty target, so it counts as an author
                        ' from elsewhere and rejects the row in all-authors mode.
                        sCountryList = sDataBits(iCountryListCol).Trim(CChar("|")).Split(CChar("|"))          'Split substrings delimited by "|"
                        If UBound(sCountryList) >= 0 Then
                            bAtLeastOneFromCountry = False
                            bSomeAreNotFromCountry = False
                            bFirstIsFromCountry = False

                            For iCountryCounter = 0 To UBound(sCountryList)
                                ' Partial matching looks for each target inside the listed entry,
                                ' not the other way round. Target "Ireland" matches "Northern
                                ' Ireland", but target "Northern Ireland" does not match
                                ' "Ireland". Both tests are case-sensitive.
                                If b_ItemInList(sTargetCountries, sCountryList(iCountryCounter)) = True OrElse (bExactMatchOnly = False AndAlso b_ItemInListPartialMatch(sTargetCountries, sCountryList(iCountryCounter)) = True) Then  'Found (any) particular country; cycle through all the target countries
                                    ' Only entry 0 can set this flag. Entry 0 is always checked
                                    ' first, so a later match never marks the first author as from
                                    ' the country.
                                    If iCountryCounter = 0 Then bFirstIsFromCountry = True
                                    bAtLeastOneFromCountry = True
                                    If bAllAuthorsMustBeFromCountry = False Then Exit For                       'Only one author is needed from the target country, so skip the rest of the affiliations
                                Else
                                    bSomeAreNotFromCountry = True
                                    If bAllAuthorsMustBeFromCountry = True Then Exit For                        'Found an author from another country when all authors need to be from the target country, so skip the rest of the affiliations
                                End If
                                ' With first-only checking, the loop stops after entry 0 whatever
                                ' its result, so every flag reflects the first entry alone.
                                If iCountryCounter = 0 AndAlso bCheckFirstFromCountryOnly = True Then Exit For  'Only the first author's country is to be checked and this has already been done

                            Next iCountryCounter

                            ' Nothing turns the filter off. An empty but non-Nothing list rejects
                            ' every row, since no name can be found in it.
                            If sAllowedFirstNames Is Nothing = False Then       'Only certain first names are valid, so check the current case's first name is on the list
                                ' Names and the list are lower-cased before the exact lookup.
                                sFirstName = ""
                                If UBound(sDataBits) >= iFirstNameCol Then sFirstName = s_FirstNameOfFirstScopusAuthor(sDataBits(iFirstNameCol)).ToLower
                                ' Names shorter than three characters are rejected even if they
                                ' are on the list.
                                If sFirstName.Length < 3 OrElse b_ItemInList(sAllowedFirstNames, sFirstName) = False Then
                                    ' Clearing both flags rejects the row in every mode, because
                                    ' all-authors mode also requires bAtLeastOneFromCountry.
                                    bFirstIsFromCountry = False
                                    bAtLeastOneFromCountry = False
                                End If
                            End If

                            ' When first-only checking is set, it alone decides the row,
                            ' regardless of bAllAuthorsMustBeFromCountry.
                            If bCheckFirstFromCountryOnly = True Then
                                If bFirstIsFromCountry = True Then swOut.WriteLine(sDataLine)       'If only the first author's country is to be checked then check it, and write out the row if it is from the target country
                            Else
                                ' In all-authors mode a row needs at least one match and no
                                ' non-match; in any-author mode one match is enough.
                                If bAtLeastOneFromCountry = True AndAlso (bAllAuthorsMustBeFromCountry = False Or bSomeAreNotFromCountry = False) Then
                                    swOut.WriteLine(sDataLine)                                      'Copy the whole line, as it contains at least one author from the target country
                                End If
                            End If
                        End If
                    End If
                End If
            End If
            sDataLine = srIn.ReadLine               'Read in the next line of data from the input file to the string variable
        Loop

        Finally
        srIn.Close()                         'Close the input stream file
        swOut.Close()               'Close the output stream
        End Try
    End Sub

    ''' <summary>
    ''' Exact, case-sensitive comparison; an empty list always returns False.
    ''' </summary>
    Public Function b_ItemInList(ByRef sList() As String, ByRef sItem As String) As Boolean
        'Return true if sItem is in sList
        Dim iCounter As Integer
        For iCounter = 0 To UBound(sList)
            If sItem = sList(iCounter) Then Return True
        Next iCounter
        Return False
    End Function

    ''' <summary>
    ''' Containment runs one way only: the result is true when a list item occurs inside sItem, as
    ''' with list {"Ireland"} and item "Northern Ireland". The comparison is case-sensitive, and an
    ''' empty list returns False.
    ''' </summary>
    Public Function b_ItemInListPartialMatch(ByRef sList() As String, ByRef sItem As String) As Boolean
        'Return true if any item in sList is contained in sItem
        Dim iCounter As Integer
        For iCounter = 0 To UBound(sList)
            If sItem.IndexOf(sList(iCounter)) >= 0 Then Return True
        Next iCounter
        Return False
    End Function

    Public Sub CopyFilesWithMatchingCountryAffiliations(ByRef sScopusFolder As String, ByRef sCountryName As String, ByVal bAllFromCountry As Boolean, ByVal bExactMatchOnly As Boolean, ByVal iCountryListCol As Integer, ByRef frmSearch As Search)
        'Search through all Scopus data files and copy articles with matching country names to a file
        Dim sScopusFiles(-1) As String
        sScopusFiles = System.IO.Directory.GetFiles(sScopusFolder, "*.txt")
        If UBound(sScopusFiles) < 0 Then Exit Sub
        frmSearch.progSearchProgressBar.Maximum = UBound(sScopusFiles) + 1
        frmSearch.progSearchProgressBar.Visible = True
        Dim FileCounter As Integer                          'Counts how many Scopus files processed so far
        For FileCounter = 0 To UBound(sScopusFiles)
            frmSearch.Text = FileCounter & "/" & UBound(sScopusFiles) + 1 & ": " & sScopusFiles(FileCounter)
            frmSearch.progSearchProgressBar.Value = FileCounter
            Application.DoEvents()
            CopyFileWithMatchingCountryAffiliations(sScopusFiles(FileCounter), sCountryName, bAllFromCountry, bExactMatchOnly, iCountryListCol)
        Next FileCounter
        frmSearch.progSearchProgressBar.Visible = False
    End Sub

    Public Sub CountFractionalAffiliationsAllFilesInFolder(ByRef sScopusFolder As String, ByVal iCountryListCol As Integer, ByRef frmSearch As Search)
        'Get a list of all Scopus data files in the passed folder and call CountFractionalAffiliations to count the fractional presence of countries in each
        Dim sScopusFiles(-1) As String
        ' GetFiles takes its list once here, so result files written during this run are not read
        ' as input until a later run over the same folder, where their ".txt" names make them
        ' match.
        sScopusFiles = System.IO.Directory.GetFiles(sScopusFolder, "*.txt")
        If UBound(sScopusFiles) < 0 Then Exit Sub
        frmSearch.sfdSaveFileDialog.Title = "Enter filename for results"            'Set the title for the save file dialog box
        Dim iFileCounter As Integer
        For iFileCounter = 0 To UBound(sScopusFiles)
            frmSearch.sfdSaveFileDialog.FileName = modSiteNameExtractionAndSiteADMs.s_ChopFileNameExtension(sScopusFiles(iFileCounter)) & "_CountryCount.txt" 'Get the suggested outfile name
            frmSearch.Text = iFileCounter + 1 & "/" & UBound(sScopusFiles) + 1 & " " & sScopusFiles(iFileCounter)
            Application.DoEvents()
            ' The save dialog appears only when the suggested file already exists; otherwise
            ' results go to the suggested name without asking. Cancelling stops all remaining
            ' files, not just this one.
            If System.IO.File.Exists(frmSearch.sfdSaveFileDialog.FileName) = True Then
                If frmSearch.sfdSaveFileDialog.ShowDialog <> Windows.Forms.DialogResult.OK Then Exit Sub
            End If
            CountFractionalAffiliations(sScopusFiles(iFileCounter), iCountryListCol, frmSearch.sfdSaveFileDialog.FileName, frmSearch)
        Next iFileCounter
    End Sub

    Public Sub CountFractionalAffiliations(ByRef sScopusFile As String, ByVal iCountryListCol As Integer, ByRef sSaveFile As String, ByRef frmSearch As Search)
        'Read through one Scopus datafile and count the totals of countries, first countries and (fractional) presence of countries in the file
        'Use sSaveFile as the filename for the results

        'Load the list of countries and the counts into new arrays
        Const iTrieSize As Integer = 10000         'Maximum size of the country name list array which will be the number of countries expected + 1 (For non-existant affiliations)
        Dim iRecordCount As Integer                 'Counts the total number of valid records found in the input data set that are processed
        Dim iTrieCount As Integer                   'Incremented each time a new country name is added to the trie array
        Dim iPositionInTrie As Integer              'In combination with iTrieCount, specifies the element that contains the current country name
        Dim sCountriesList(iTrieSize) As String     'Holds the list of countries
        Dim iCountsList0(iTrieSize) As Integer      'Holds the trie indexes in sCountriesList - entry 0 as this is 0...
        Dim iCountsList1(iTrieSize) As Integer      'Holds the trie indexes in sCountriesList - entry 1 is character 1...
        Dim iCountryCounts(iTrieSize) As Integer    'Holds the total number of articles that have a given country name in their affiliations list
        Dim iFirstCountryCounts(iTrieSize) As Integer 'Holds the total number of articles that have a given country name first in their affiliations list
        Dim dFractionalCounts(iTrieSize) As Double  'Holds the variable to hold fractional affiliation counts in
        Dim bRecordDone(iTrieSize) As Boolean   'Just avoids double increment counting a country when it occurs twice in the affiliations list for any reason

        'Count each author's affiliation - note: cannot rely on Scopus' affiliation list - can't rely on their correspondence address details either
        Dim srInStream As New System.IO.StreamReader(sScopusFile)
        Dim sInBits(-1) As String           'Array to hold the bits of the input string when it's split according to tab delim
        Dim sInString As String             'Input string from text file
        srInStream.ReadLine()                       'Skip the header row
        sInString = srInStream.ReadLine

        Dim sCountryNames(-1) As String             'Store the relevant info from the author addresses field

        Dim iCounter As Integer                             'Counter
        Dim bAllSame As Boolean                             'Temp variable
        Dim sSepAuthorCountries() As String         'Stores the list of countries for specific authors, with each country occuring ONCE only
        Dim iSepTrieIndex0() As Integer             'Holds the trie indexes in sSepAuthorCountries - entry 0
        Dim iSepTrieIndex1() As Integer             'Holds the trie indexes in sSepAuthorCountries - entry 1
        Dim iSepAuthorCountriesUBound As Integer            'Stores UBound(sSepAuthorCountries)
        Dim iSepAuthorCountriesCounts() As Integer  'Stores the number of times tha author's affiliation list included each country
        Dim iAuthorCountryCount As Integer                  'Stores how many countries on the author's affiliations list
        Dim iCountyInAuthorCountryList As Integer           'Stores which author country is being read

        Do Until sInString Is Nothing
            If sInString <> "" Then
                sInBits = sInString.Split(CChar(vbTab))
                If iCountryListCol <= UBound(sInBits) Then
                    If sInBits(iCountryListCol) <> "" Then
                        ' One Replace pass is not enough. "A|||B" becomes "A||B" on the first pass
                        ' and "A|B" on the second, so keep going until no "||" is left; otherwise
                        ' the split below would yield empty entries.
                        Do Until sInBits(iCountryListCol).IndexOf("||") < 0
                            sInBits(iCountryListCol) = sInBits(iCountryListCol).Replace("||", "|")          'All occurences of "||" become "|" (continue until they are all gone)
                        Loop
                        ' A field holding only pipes ends up empty here, so the record is skipped
                        ' and not added to iRecordCount.
                        sInBits(iCountryListCol) = sInBits(iCountryListCol).Trim(CChar("|"))                'Remove any | at the start or end of the entry
                        If sInBits(iCountryListCol) <> "" Then
                            'Count the country or countries listed
                            iRecordCount += 1
                            ' Refreshes the title and pumps messages only every 1000 records, so
                            ' the form stays responsive without slowing every record.
                            If iRecordCount Mod 1000 = 0 Then
                                frmSearch.Text = iRecordCount & " articles processed and " & iTrieCount & " countries found"
                                Application.DoEvents()
                            End If


                            sCountryNames = sInBits(iCountryListCol).Split(CChar("|"))          'Split author's list of countries into a list of country variants
                            Select Case UBound(sCountryNames)                                   'Act according to how many records there are
                                Case 0                                                          'Most frequent case - 1 author, so increment the count of the only affiliation listed in the trie
                                    iPositionInTrie = i_GetTriePositionForString(sCountryNames(0), sCountriesList, iCountsList0, iCountsList1, iTrieCount, False)
                                    iCountryCounts(iPositionInTrie) += 1
                                    ' iFirstCountryCounts is written under the header
                                    ' "AllAuthorsCount". It is incremented only when every entry
                                    ' in the field names the same country, never for mixed-country
                                    ' articles.
                                    iFirstCountryCounts(iPositionInTrie) += 1
                                    dFractionalCounts(iPositionInTrie) += 1                  'The only country gets full credit
                                Case 1                                                          'Two authors initially processed separately but contributed fractionally, so increment each by half (unless they are both the same country (one-author multi-address filter cannot discriminate them, so combine the results)
                                    ' An equal pair gets the same treatment as a single entry:
                                    ' full credit and an AllAuthorsCount increment.
                                    If sCountryNames(0) = sCountryNames(1) Then                 'Process like a 1-author article
                                        iPositionInTrie = i_GetTriePositionForString(sCountryNames(0), sCountriesList, iCountsList0, iCountsList1, iTrieCount, False)
                                        iCountryCounts(iPositionInTrie) += 1
                                        iFirstCountryCounts(iPositionInTrie) += 1
                                        dFractionalCounts(iPositionInTrie) += 1
                                    Else                                                        'Authors are from different countries
                                        iPositionInTrie = i_GetTriePositionForString(sCountryNames(0), sCountriesList, iCountsList0, iCountsList1, iTrieCount, False)
                                        iCountryCounts(iPositionInTrie) += 1
                                        dFractionalCounts(iPositionInTrie) += 0.5            'Each country gets 1/(authors) credit
                                        iPositionInTrie = i_GetTriePositionForString(sCountryNames(1), sCountriesList, iCountsList0, iCountsList1, iTrieCount, False)
                                        iCountryCounts(iPositionInTrie) += 1
                                        dFractionalCounts(iPositionInTrie) += 0.5            'Each country gets 1/(authors) credit
                                    End If
                                Case Else
                                    bAllSame = True                                             'Check if all the keywords are the same - if so, process like a 1-author article
                                    ' Comparing each entry with its neighbour is enough, because
                                    ' all neighbours equal means all entries equal.
                                    For iCounter = 1 To UBound(sCountryNames)
                                        If sCountryNames(iCounter - 1) <> sCountryNames(iCounter) Then
                                            bAllSame = False
                                            Exit For
                                        End If
                                    Next iCounter
                                    If bAllSame = True Then
                                        iPositionInTrie = i_GetTriePositionForString(sCountryNames(0), sCountriesList, iCountsList0, iCountsList1, iTrieCount, False)
                                        iCountryCounts(iPositionInTrie) += 1
                                        iFirstCountryCounts(iPositionInTrie) += 1
                                        dFractionalCounts(iPositionInTrie) += 1                                 'All authors are from the same country, so it gets full credit
                                    Else
                                        ' ReDim without Preserve gives fresh zeroed arrays for
                                        ' every article, so counts from the previous article never
                                        ' carry over. Each array has one element per entry plus
                                        ' element 0.
                                        ReDim sSepAuthorCountries(UBound(sCountryNames) + 1)          'Array for storing the array of authors from different countries in this article
                                        ReDim iSepAuthorCountriesCounts(UBound(sCountryNames) + 1)    'Array for storing the array of counts of authors from different countries in this article
                                        ReDim iSepTrieIndex0(UBound(sCountryNames) + 1)
                                        ReDim iSepTrieIndex1(UBound(sCountryNames) + 1)
                                        ReDim iSepAuthorCountriesCounts(UBound(sCountryNames) + 1)
                                        ' Reset so the per-article list starts empty for each
                                        ' article.
                                        iSepAuthorCountriesUBound = 0
                                        For iCountyInAuthorCountryList = 0 To UBound(sCountryNames)                   'Copy the countries listed into the array of separate country affiliations listed
                                            iPositionInTrie = i_GetTriePositionForString(sCountryNames(iCountyInAuthorCountryList), sSepAuthorCountries, iSepTrieIndex0, iSepTrieIndex1, iSepAuthorCountriesUBound, False)
                                            iSepAuthorCountriesCounts(iPositionInTrie) += 1                     'Increment count for this country
                                        Next iCountyInAuthorCountryList

                                        'Can increment counts by author country
                                        For iAuthorCountryCount = 1 To iSepAuthorCountriesUBound                      'Increment count for this country by 1/(authors) as they are not all from the same country
                                            iPositionInTrie = i_GetTriePositionForString(sSepAuthorCountries(iAuthorCountryCount), sCountriesList, iCountsList0, iCountsList1, iTrieCount, False)
                                            iCountryCounts(iPositionInTrie) += 1
                                            ' Each distinct country gets the share of entries that
                                            ' name it, so one article's shares always add up to 1.
                                            ' For "Uk|Uk|Usa", Uk gains 2/3 (about 0.667) and Usa
                                            ' gains 1/3 (about 0.333), and each gains 1 in
                                            ' iCountryCounts.
                                            dFractionalCounts(iPositionInTrie) += iSepAuthorCountriesCounts(iAuthorCountryCount) / (UBound(sCountryNames) + 1)
                                        Next iAuthorCountryCount
                                    End If

                            End Select
                        End If
                    End If
                End If
            End If
            sInString = srInStream.ReadLine
        Loop
        srInStream.Close()                          'Close the input stream


        'Now write the results (list of country names and counts) into the output file
        Dim swOutStream As New System.IO.StreamWriter(sSaveFile)             'Create or overwrite this output file
        ' The fifth header column holds the number of counted records. The fractional column adds
        ' up to this number before rounding, because each record contributes exactly 1.
        swOutStream.WriteLine("Country" & vbTab & "AnyAuthorCount" & vbTab & "AllAuthorsCount" & vbTab & "FractionalAuthorCount" & vbTab & iRecordCount & vbTab & "Records with a non-empty country field")
        ' Entries 1 to iTrieCount hold the names found; entry 0 is not written.
        For iCounter = 1 To iTrieCount
            ' Format "0.0" rounds each fractional total to one decimal, so the written column may
            ' not add up exactly to the record count.
            swOutStream.WriteLine(sCountriesList(iCounter) & vbTab & iCountryCounts(iCounter) & vbTab & iFirstCountryCounts(iCounter) & vbTab & Format(dFractionalCounts(iCounter), "0.0"))
        Next iCounter
        swOutStream.Close()                         'Close the output stream
    End Sub

    Public Sub CopyFileWithMatchingCountryAffiliations(ByRef sScopusFile As String, ByRef sCountryName As String, ByVal bAllAuthorsMustBeFromCountry As Boolean, ByVal bExactMatchOnly As Boolean, ByVal iCountryListCol As Integer)
        'Search the passed Scopus data file and save all records with the passed country name in the addresses to another file, with the original name + "-AnyX" or "-OnlyX" instead of ".txt" as a file extension
        'Copies the row if any one or ALL authors are from the target country, depending on the setting of the bAllAuthorsMustBeFromCountry flag
        Dim sDataLine As String                     'Stores line read from input file
        Dim sDataBits(-1) As String                 'Stores tab delimited elements of the line being processed
        Dim sCountryList(-1) As String              'Stores tab delimited list of countries in sDataBits(iCountryListCol)
        Dim iCountryCounter As Integer              'Count the countries listed in sCountryList in case it contains multiple descriptions

        Dim sOutFile As String                      'Name of the file to be saved
        If bAllAuthorsMustBeFromCountry = True Then
            ' sCountryName goes into the file name unchanged. A name with characters not allowed
            ' in file names makes the writer below fail, and End then closes the application.
            sOutFile = modSiteNameExtractionAndSiteADMs.s_ChopFileNameExtension(sScopusFile) & "-Only" & sCountryName & ".txt"                                          'Takes the filepath in sSCopusFile, chops off the ".txt" file extension and replaces it with "-OnlyX.txt" where X is the country name
        Else
            sOutFile = modSiteNameExtractionAndSiteADMs.s_ChopFileNameExtension(sScopusFile) & "-Any" & sCountryName & ".txt"                                          'Takes the filepath in sSCopusFile, chops off the ".txt" file extension and replaces it with "-AnyX.txt" where X is the country name
        End If
        If System.IO.File.Exists(sOutFile) Then                                                         'Don't overwrite an existing file without checking with the user
            If MsgBox("Warning! " & sOutFile & " will be overwritten", MsgBoxStyle.OkCancel) = MsgBoxResult.Cancel Then Exit Sub
        End If
        Dim bAtLeastOneFromCountry As Boolean       'Flag; set to true if at least one author listed is from the target coutntry
        Dim bSomeAreNotFromCountry As Boolean       'Flag; set to true if at least one author listed is possibly not from the target coutntry
        Dim swOut As System.IO.StreamWriter
        Try
            swOut = New System.IO.StreamWriter(sOutFile)          'Create or overwrite this output file
        Catch ex As Exception
            MsgBox("Fatal error! System error - can't create file " & sOutFile)
            End
        End Try
        Dim srIn As New System.IO.StreamReader(sScopusFile)
        sDataLine = srIn.ReadLine()                'Read in the next line of data from the input file to the string variable
        If sDataLine Is Nothing = False Then        'Copy column headings
            swOut.WriteLine(sDataLine)
            sDataLine = srIn.ReadLine()
        End If
        Do Until sDataLine Is Nothing               'Check for the end-of-file character
            If sDataLine <> "" Then
                sDataBits = sDataLine.Split(CChar(vbTab))         'Separate tab delimited elements of the line into sDataBits()
                If UBound(sDataBits) >= iCountryListCol Then
                    If sDataBits(iCountryListCol) <> "" Then
                        ' An inner "||" yields an empty entry, which counts as an author from
                        ' another country.
                        sCountryList = sDataBits(iCountryListCol).Trim(CChar("|")).Split(CChar("|"))          'Split substrings delimited by "|"
                        If UBound(sCountryList) >= 0 Then
                            bAtLeastOneFromCountry = False
                            bSomeAreNotFromCountry = False

                            For iCountryCounter = 0 To UBound(sCountryList)
                                ' Partial matching is one-way: the listed entry must contain
                                ' sCountryName, with the same case.
                                If sCountryName = sCountryList(iCountryCounter) OrElse (bExactMatchOnly = False AndAlso (sCountryList(iCountryCounter).IndexOf(sCountryName) >= 0)) Then  'Found particular country
                                    bAtLeastOneFromCountry = True
                                    If bAllAuthorsMustBeFromCountry = False Then Exit For                       'Only one author is needed from the target country, so skip the rest of the affiliations
                                Else
                                    bSomeAreNotFromCountry = True
                                    If bAllAuthorsMustBeFromCountry = True Then Exit For                        'Found an author from another country when all authors need to be from the target country, so skip the rest of the affiliations
                                End If
                            Next iCountryCounter

                            If bAtLeastOneFromCountry = True AndAlso (bAllAuthorsMustBeFromCountry = False Or bSomeAreNotFromCountry = False) Then
                                swOut.WriteLine(sDataLine)                                      'Copy the whole line, as it contains at least one author from the target country
                            End If
                        End If
                    End If
                End If
            End If
            sDataLine = srIn.ReadLine               'Read in the next line of data from the input file to the string variable
        Loop

        srIn.Close()                         'Close the input stream file
        swOut.Close()               'Close the output stream
    End Sub

    Public Sub ConfidenceIntervalInCitationTimeSeries(ByRef sResultsFile As String, ByRef sColName As String, ByVal iLastYearToProcess As Integer, ByRef swOut As System.IO.StreamWriter)
        'Function for investigating if there is any stability in citation trends - i.e. if the number of citations to articles received in yearX is within the CI for
        'the equivalent number of citations for earlier years' articles, and how long do trends persist for
        'sResultsFile must be an indicators results table, row labels in the format Journal yeat, e.g. "Journal of Informetrics 2010", sorted alphanumerically

        'Read in the passed results table
        Dim sColNames(-1) As String     'Array to hold the column names or keywords
        Dim sRowNames(-1) As String     'Array to hold the Keys (usually column 1) of the data rows in the import file
        Dim sRowTypes(-1) As String     'Array to hold the row names or regex instructions
        Dim dData(-1, -1) As Double     'Array to hold the data in the import file as doubles
        Dim iColCount As Integer        'Counter to hold the UBound of sColNames and thus the number of cols in dData
        Dim iRowCount As Integer        'Counter to hold the UBound of sRowNames and thus the number of rows in dData
        ReadResultsTable(sResultsFile, True, sColNames, sRowNames, sRowTypes, dData, iColCount, iRowCount)

        'Sort the rows alphabetically, so work down the rows finding groups of items, e.g. rows for a journal for a range of years. Once a specific journal's rows have been identified, work down these rows seeing if later years' values are within the CI bounds of the earlier year's row.
        Dim iSortedOrder(iRowCount) As Integer      'Used to hold the row numbers in the sorted order once an index-based sort has been done
        Dim iCounter As Integer
        ' Index 0 is unused, because ReadResultsTable fills rows from 1.
        For iCounter = 1 To iRowCount
            iSortedOrder(iCounter) = iCounter
        Next iCounter
        ' The block search below needs all rows of one journal to sit next to each other in
        ' iSortedOrder.
        QuickSortStringsViaIndex(sRowNames, iSortedOrder, 1, iRowCount)

        'Extract column number of sColName
        Dim iColInBase1 As Integer             'Stores the column number of sColName, in base-1, determined in the for loop
        Dim iColCounter As Integer
        For iColCounter = 1 To iColCount
            ' The first exact, case-sensitive match wins.
            If sColNames(iColCounter) = sColName Then
                iColInBase1 = iColCounter
                Exit For
            End If
        Next iColCounter
        ' The two columns after sColName must hold the lower and upper CI bounds, so sColName
        ' cannot be one of the last two columns.
        If iColInBase1 < 1 Then
            MsgBox("Can't find column " & sColName & " in file " & sResultsFile)
            Exit Sub
        End If

        'Extract the journal names and years into sJournal() and iYear()
        Dim sJournal(iRowCount) As String           'Stores the journal name of each row
        Dim iYear(iRowCount) As Integer             'Stores the year of each row
        ' A row name with no space after its first character leaves that row's journal as Nothing
        ' and its year as 0.
        ExtractJournalNamesAndYears(sRowNames, iRowCount, sJournal, iYear)

        'Now compare values for up to 20 years apart and count if they're within the CI, and build a list of CI stable trends
        Dim iInCI(20) As Integer            'Counts of later values within the CI, by gap in years
        Dim iOutsideCI(20) As Integer       'Counts of later values outside the CI, by gap in years
        Dim iYearDifference As Integer      'Store the gap between years we are processing
        Dim iBlockEnd As Integer            'Stores highest array index in iSortedOrder() of current journal grouping
        Dim iTestYear As Integer            'Counter - index in iSortedArray as each journal period checked for each possible gap

        'Loop down array elements
        For iArrayElement = 1 To iRowCount - 1                                          'Loop down the array until the 2nd last element which is the lowest you can use (no grouping possible in last element)
            ' A journal with only one row is skipped, since there is nothing to compare it with.
            If sJournal(iSortedOrder(iArrayElement)) = sJournal(iSortedOrder(iArrayElement + 1)) Then       'Current and next element have the same journal name, so have an At-Least-2-Element grouping to process
                'Find the end of this journal -  assumes they are already sorted alphabetically
                For iBlockEnd = iArrayElement + 1 To iRowCount
                    If sJournal(iSortedOrder(iArrayElement)) <> sJournal(iSortedOrder(iBlockEnd)) Then
                        iBlockEnd = iBlockEnd - 1
                        Exit For
                    End If
                Next iBlockEnd
                ' If no different journal is found, the For loop leaves iBlockEnd at iRowCount +
                ' 1, so it is pulled back to the last row.
                If iBlockEnd > iRowCount Then iBlockEnd = iRowCount                     'End at iRowCount if there is no other journal name to stop at

                'Work down the relevant rows comparing years
                If iBlockEnd > iArrayElement Then                                       'Process as there is at least 2 rows in the group being processed specified
                    ' Every earlier row in a block is compared with every later one, because the
                    ' outer loop also visits later rows. For years 2010, 2011 and 2012 this gives
                    ' two pairs with gap 1 and one pair with gap 2.
                    For iTestYear = iArrayElement + 1 To iBlockEnd                      'Process each potential later year for its relation to earlier year
                        ' The gap is only meaningful when later rows carry later years. Rows with
                        ' duplicate years give gap 0, which is counted in iInCI(0) or
                        ' iOutsideCI(0) but never written.
                        iYearDifference = iYear(iSortedOrder(iTestYear)) - iYear(iSortedOrder(iArrayElement))
                        ' Years below 2, including the 0 given to unreadable years, are ignored.
                        ' So are gaps over 20 and later years after iLastYearToProcess.
                        If iYear(iSortedOrder(iTestYear)) >= 2 AndAlso iYearDifference <= 20 AndAlso iYear(iSortedOrder(iTestYear)) <= iLastYearToProcess Then
                            'Compare the value in dData at column iColInBase1 of the later row with the bounds in the next two columns of the earlier row
                            If dData(iSortedOrder(iTestYear), iColInBase1) >= dData(iSortedOrder(iArrayElement), iColInBase1 + 1) AndAlso dData(iSortedOrder(iTestYear), iColInBase1) <= dData(iSortedOrder(iArrayElement), iColInBase1 + 2) Then               'Value is above or equal to the lower bound and below or equal to the upper bound
                                iInCI(iYearDifference) += 1
                            Else
                                iOutsideCI(iYearDifference) += 1
                            End If
                        End If
                    Next iTestYear
                End If
            End If
        Next iArrayElement

        'Output the results: sResultsFile, then for each gap in years the count and proportion inside and outside the CI and the total
        swOut.Write(sResultsFile)
        ' Gaps 1 to 20 give 100 tab-separated values after the file name, five per gap.
        For iCounter = 1 To 20
            ' Empty gaps write 0.00 proportions instead of dividing by zero. For example, 3 inside
            ' and 1 outside write "3 0.75 1 0.25 4".
            If (iInCI(iCounter) + iOutsideCI(iCounter)) > 0 Then
                swOut.Write(vbTab & iInCI(iCounter) & vbTab & Format(iInCI(iCounter) / (iInCI(iCounter) + iOutsideCI(iCounter)), "0.00") & vbTab & iOutsideCI(iCounter) & vbTab & Format(iOutsideCI(iCounter) / (iInCI(iCounter) + iOutsideCI(iCounter)), "0.00") & vbTab & (iInCI(iCounter) + iOutsideCI(iCounter)))
            Else
                swOut.Write(vbTab & iInCI(iCounter) & vbTab & Format(0, "0.00") & vbTab & iOutsideCI(iCounter) & vbTab & Format(0, "0.00") & vbTab & (iInCI(iCounter) + iOutsideCI(iCounter)))
            End If

        Next iCounter
        ' swOut belongs to the caller and stays open; each call adds exactly one line.
        swOut.WriteLine()
    End Sub

    Private Sub ExtractJournalNamesAndYears(ByRef sRowNames() As String, ByVal iRowCount As Integer, ByRef sJournal() As String, ByRef iYear() As Integer)
        'When initially read from a result file, iRowCount identifies the number of rows in sRowNames, but when readin result file from earlier than SC14, iRowCount identifies the rowcount column but counting frm zero not 1.
        Dim iArrayElement As Integer    'Counter
        Dim iSpacePos As Integer   'Stores the position of the last space in the current element, i.e. the record seperating the journal name from the year

        For iArrayElement = 1 To iRowCount
            ' The last space separates name from year, so names may contain spaces: "Journal of
            ' Informetrics 2010" gives "Journal of Informetrics" and 2010.
            iSpacePos = sRowNames(iArrayElement).LastIndexOf(" ")
            If iSpacePos > 0 Then
                ' Val reads only leading digits and gives 0 for text, so a non-numeric suffix
                ' yields year 0.
                iYear(iArrayElement) = CInt(Val(sRowNames(iArrayElement).Substring(iSpacePos + 1)))       'IF THERE IS NO SPACE DO NOT RUN
                sJournal(iArrayElement) = sRowNames(iArrayElement).Substring(0, iSpacePos)      'IF THERE IS NO SPACE DO NOT RUN!
            End If
        Next iArrayElement
    End Sub

    Public Sub ReadResultsTable(ByRef sResultsTableFile As String, ByVal bIgnoreWorldRows As Boolean, ByRef sColNames() As String, ByRef sRowNames() As String, ByRef sRowTypes() As String, ByRef fData(,) As Double, ByRef iColCount As Integer, ByRef iRowCount As Integer)
        'Read in the data results file and note the data. Caller subroutine should dimm the relevant variables. iColCount and iRowCount should be set to the dimmed UBounds so CountRowsAndColumnsInResultsTable doesn't have to be called again.
        CountRowsAndColumnsInResultsTable(sResultsTableFile, bIgnoreWorldRows, iColCount, iRowCount)
        ' On an empty table the arrays are not resized and keep whatever the caller passed.
        If iRowCount <= 0 OrElse iColCount <= 0 Then Exit Sub

        'Size arrays
        ReDim sRowNames(iRowCount)
        ReDim sRowTypes(iRowCount)
        ReDim sColNames(iColCount)
        ReDim fData(iRowCount, iColCount)

        'Process the file
        Dim sLine As String                          'Stores each line of the text file being processed
        Dim sBits(-1) As String                     'Stores the results of splitting each line
        Dim iRow As Integer                         'Row number in the output data array
        Dim iColumn As Integer                      'Column number in the output data array
        Dim bFirstRow As Boolean = True             'False once the column names are read in
        Dim srResultsTableFile As New System.IO.StreamReader(sResultsTableFile)
        sLine = srResultsTableFile.ReadLine         'Read in the header row
        Do Until sLine Is Nothing                   'Till reach the end of file
            If bFirstRow = True Then                'Find header row and store abbreviations
                ' Lines before the header are skipped. The header is the first line with
                ' "Arithmetic mean of raw data" as a whole tab-delimited cell after the first
                ' column; the match is case-sensitive.
                If sLine.IndexOf(CStr(vbTab & "Arithmetic mean of raw data" & vbTab)) > 0 Then
                    sBits = sLine.Split(CChar(vbTab))
                    For iColumn = 2 To UBound(sBits)            'First is "rowname (rowtype)", 2nf is "arithmetic mean of raw data", 3rd onwards is the header row of column keyword titles incl. the first 2 title columns for the row headings
                        ' Names and values are both shifted down by one place, so sColNames(k)
                        ' labels fData(row, k).
                        sColNames(iColumn - 1) = sBits(iColumn)
                    Next iColumn
                    bFirstRow = False
                    ' iColCount is reset from the header's own width, replacing the counted value.
                    iColCount = UBound(sBits)
                End If
            Else                                    'Process subsequent rows
                sBits = sLine.Split(CChar(vbTab))

                ' A blank line has no tab either, so it also ends the table. sBits(1) is read only
                ' after a tab guarantees at least two parts.
                If sLine.IndexOf(vbTab) < 0 Then Exit Do                'Stop reading at the first row without a tab, such as a footer row
                ' "World" is matched case-sensitively anywhere in the row type column.
                If bIgnoreWorldRows = False OrElse sBits(1).IndexOf("World") < 0 Then
                    iRow += 1
                    ' sRowNames was sized from the count made with the same bIgnoreWorldRows;
                    ' keeping more rows than were counted would run past its end.
                    sRowNames(iRow) = sBits(0)
                    sRowTypes(iRow) = sBits(1)
                    For iColumn = 2 To UBound(sBits)                        'First is the keyword total title, rest are the values
                        ' Val gives 0 for blank or non-numeric cells, so missing values read as 0
                        ' and look the same as real zeros.
                        fData(iRow, iColumn - 1) = Val(sBits(iColumn))
                    Next iColumn
                End If

            End If
            sLine = srResultsTableFile.ReadLine
        Loop
        srResultsTableFile.Close()              'Close the input stream file
    End Sub
End Module
