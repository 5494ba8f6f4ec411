' Reads tab-separated bibliographic records, one per line after a header line, whose author fields
' hold pipe-separated values in author order, and builds author tables and gender counts from
' them. ListAuthorInformationFile builds a trie of distinct author IDs with whole and fractional
' counts, and uses AddRecordToListIfNotIn to gather each author's distinct names and affiliations.
' Each gender driver loads the female and male first-name lists, sorts them through index arrays
' and opens one summary writer. It then calls its per-file worker for the input file, or for every
' .txt file in that file's folder, and each worker appends one row. The initials worker also fills
' a shared trie of unmatched first names, which its driver writes out at the end; the position
' driver can first load column-0 frequencies for fractional counts.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports System
Imports System.IO

Partial Module WoSandScopus
    ''' <summary>
    ''' Fills parallel arrays indexed by trie position: for each distinct author ID, its record
    ''' count, its fractional count and the pipe-joined distinct values of each optional column. A
    ''' column index below zero switches that column off, and its array is then neither grown nor
    ''' filled; the ID column must be a valid index. The header line is skipped, and lines with too
    ''' few tab fields are ignored. This method grows the arrays itself, so the ByRef arrays,
    ''' iAuthorsMax and iAuthorIDCount must be kept together between calls.
    ''' </summary>
    Public Sub ListAuthorInformationFile(ByRef sInputScopusFile As String, ByVal iAuthorIDCol As Integer, ByVal iAuthorLastNameCol As Integer, ByVal iAuthorFirstNameCol As Integer, ByVal iAuthorAffiliationIDCol As Integer, ByVal iAuthorAffiliationNameCol As Integer, ByVal iAuthorAffiliationCountryCol As Integer, ByRef sAuthorID() As String, ByRef iAuthorIDsLessPtr() As Integer, ByRef iAuthorIDMorePtr() As Integer, ByRef iAuthorIDFreq() As Integer, ByRef fAuthorIDFracFreq() As Double, ByRef iAuthorIDCount As Integer, ByRef iAuthorsMax As Integer, ByRef sAuthorLastName() As String, ByRef sAuthorFirstName() As String, ByRef sAuthorAffiliationName() As String, ByRef sAuthorAffiliationCountry() As String, ByRef sAuthorAffiliationID() As String, ByRef frmSearch As Search)

        Dim sLine As String

        Dim sLineParts() As String
        Dim sAuthorAffiliationCountries() As String
        Dim sAuthorIDs() As String
        Dim sAuthorLastNames() As String
        Dim sAuthorFirstNames() As String
        Dim sAuthorAffiliationNames() As String
        Dim sAuthorAffiliationIDs() As String

        Dim iMaxCol As Integer

        Dim iAuthor As Integer
        Dim iAuthorPos As Integer

        Dim iCurrentRecord As Integer
        Dim sr As StreamReader

        Dim bGoodRecord As Boolean

        ' iMaxCol is the highest column any enabled field needs. Disabled columns are negative and
        ' never raise it, and a line with fewer tab fields is skipped whole.
        iMaxCol = Math.Max(iAuthorIDCol, iAuthorLastNameCol)
        iMaxCol = Math.Max(iMaxCol, iAuthorFirstNameCol)
        iMaxCol = Math.Max(iMaxCol, iAuthorAffiliationIDCol)
        iMaxCol = Math.Max(iMaxCol, iAuthorAffiliationNameCol)
        iMaxCol = Math.Max(iMaxCol, iAuthorAffiliationCountryCol)

        sr = New StreamReader(sInputScopusFile)
        ' Finally closes the reader however the loop ends.
        Try

        ' The first line is a header and is discarded; on an empty file sLine stays Nothing and
        ' the loop never runs.
        sLine = sr.ReadLine
        If Not sLine Is Nothing Then
            sLine = sr.ReadLine
        End If

        Do While Not sLine Is Nothing
            sLineParts = sLine.Split(ControlChars.Tab)
            iCurrentRecord = iCurrentRecord + 1
            ' Every 1000 records the form title reports progress, and DoEvents keeps the window
            ' responsive during long files.
            If iCurrentRecord Mod 1000 = 0 Then
                frmSearch.Text = iAuthorIDCount & " unique authors by line " & iCurrentRecord & " of file " & s_FileNameOfFile(sInputScopusFile)
                Application.DoEvents()
            End If

            If UBound(sLineParts) >= iMaxCol Then
                ' The arrays grow before any author of this record is added, doubling (or more, for
                ' a record with many IDs) once fewer than 100 free slots would remain beyond this
                ' record's extra IDs. For example, a count of 900 with a max of 1000 and one ID gives
                ' 2000. Callers must pass arrays already sized to iAuthorsMax.
                sAuthorIDs = sLineParts(iAuthorIDCol).Split("|"c)
                If iAuthorIDCount + UBound(sAuthorIDs) >= iAuthorsMax - 100 Then
                    iAuthorsMax = Math.Max(iAuthorsMax * 2, iAuthorIDCount + UBound(sAuthorIDs) + 101)
                    ' Only the always-used arrays and the enabled optional ones are resized;
                    ' arrays for disabled columns are left as passed.
                    ReDim Preserve sAuthorID(iAuthorsMax)
                    ReDim Preserve iAuthorIDsLessPtr(iAuthorsMax)
                    ReDim Preserve iAuthorIDMorePtr(iAuthorsMax)
                    ReDim Preserve iAuthorIDFreq(iAuthorsMax)
                    ReDim Preserve fAuthorIDFracFreq(iAuthorsMax)
                    If iAuthorLastNameCol >= 0 Then
                        ReDim Preserve sAuthorLastName(iAuthorsMax)
                    End If
                    If iAuthorFirstNameCol >= 0 Then
                        ReDim Preserve sAuthorFirstName(iAuthorsMax)
                    End If
                    If iAuthorAffiliationIDCol >= 0 Then
                        ReDim Preserve sAuthorAffiliationID(iAuthorsMax)
                    End If
                    If iAuthorAffiliationNameCol >= 0 Then
                        ReDim Preserve sAuthorAffiliationName(iAuthorsMax)
                    End If
                    If iAuthorAffiliationCountryCol >= 0 Then
                        ReDim Preserve sAuthorAffiliationCountry(iAuthorsMax)
                    End If
                End If

                If UBound(sAuthorIDs) >= 0 Then

                    ' A record is used only if every enabled column splits into as many pipe parts
                    ' as the ID column, so part i of each column belongs to author i. A mismatch
                    ' in any one column drops the whole record, not just that field.
                    bGoodRecord = True

                    If iAuthorLastNameCol >= 0 Then
                        sAuthorLastNames = sLineParts(iAuthorLastNameCol).Split("|"c)
                        If Not UBound(sAuthorIDs) = UBound(sAuthorLastNames) Then
                            bGoodRecord = False
                        End If
                    End If

                    If iAuthorFirstNameCol >= 0 Then
                        sAuthorFirstNames = sLineParts(iAuthorFirstNameCol).Split("|"c)
                        If Not UBound(sAuthorIDs) = UBound(sAuthorFirstNames) Then
                            bGoodRecord = False
                        End If
                    End If

                    If iAuthorAffiliationIDCol >= 0 Then
                        sAuthorAffiliationIDs = sLineParts(iAuthorAffiliationIDCol).Split("|"c)
                        If Not UBound(sAuthorIDs) = UBound(sAuthorAffiliationIDs) Then
                            bGoodRecord = False
                        End If
                    End If

                    If iAuthorAffiliationNameCol >= 0 Then
                        sAuthorAffiliationNames = sLineParts(iAuthorAffiliationNameCol).Split("|"c)
                        If Not UBound(sAuthorIDs) = UBound(sAuthorAffiliationNames) Then
                            bGoodRecord = False
                        End If
                    End If

                    If iAuthorAffiliationCountryCol >= 0 Then
                        sAuthorAffiliationCountries = sLineParts(iAuthorAffiliationCountryCol).Split("|"c)
                        If Not UBound(sAuthorIDs) = UBound(sAuthorAffiliationCountries) Then
                            bGoodRecord = False
                        End If
                    End If

                    If bGoodRecord Then

                        For iAuthor = 0 To UBound(sAuthorIDs)
                            ' Empty IDs, as in "A||B", are skipped, but they still count in the
                            ' divisor of the fractional share below.
                            If sAuthorIDs(iAuthor) <> "" Then
                                ' The trie call is handed iAuthorIDCount by reference and returns
                                ' the slot for this ID; the frequency and list arrays are all
                                ' updated at that same slot.
                                iAuthorPos = Trie.i_GetTriePositionForString(sAuthorIDs(iAuthor), sAuthorID, iAuthorIDsLessPtr, iAuthorIDMorePtr, iAuthorIDCount, False)
                                iAuthorIDFreq(iAuthorPos) = iAuthorIDFreq(iAuthorPos) + 1
                                ' The authors of one record share one unit: with IDs "A|B|C|D"
                                ' each gains 0.25. The summed fractional counts therefore equal
                                ' the number of kept records that have no empty ID.
                                fAuthorIDFracFreq(iAuthorPos) = fAuthorIDFracFreq(iAuthorPos) + 1.0# / (UBound(sAuthorIDs) + 1)
                                If iAuthorLastNameCol >= 0 Then
                                    ' Each optional field of an author collects every distinct
                                    ' value seen across that author's records, pipe-joined in
                                    ' first-seen order.
                                    AddRecordToListIfNotIn(sAuthorLastName(iAuthorPos), sAuthorLastNames(iAuthor), "|")
                                End If
                                If iAuthorFirstNameCol >= 0 Then
                                    AddRecordToListIfNotIn(sAuthorFirstName(iAuthorPos), sAuthorFirstNames(iAuthor), "|")
                                End If
                                If iAuthorAffiliationIDCol >= 0 Then
                                    AddRecordToListIfNotIn(sAuthorAffiliationID(iAuthorPos), sAuthorAffiliationIDs(iAuthor), "|")
                                End If
                                If iAuthorAffiliationNameCol >= 0 Then
                                    AddRecordToListIfNotIn(sAuthorAffiliationName(iAuthorPos), sAuthorAffiliationNames(iAuthor), "|")
                                End If
                                If iAuthorAffiliationCountryCol >= 0 Then
                                    AddRecordToListIfNotIn(sAuthorAffiliationCountry(iAuthorPos), sAuthorAffiliationCountries(iAuthor), "|")
                                End If

                            End If
                        Next iAuthor
                    End If
                End If
            End If

            sLine = sr.ReadLine
        Loop

        Finally
            sr.Close()
        End Try


    End Sub
    ''' <summary>
    ''' Appends sRecord to the sSeparator-joined sList unless it is already one of the whole
    ''' elements; an empty sRecord leaves sList unchanged. The cheap substring tests settle most
    ''' cases, and the split runs only when sRecord occurs somewhere inside a list of two or more
    ''' elements.
    ''' </summary>
    Private Sub AddRecordToListIfNotIn(ByRef sList As String, ByRef sRecord As String, ByRef sSeparator As String)
        Dim sRecords() As String
        Dim i As Integer
        If sRecord <> "" Then
            If sList = "" Then
                sList = sRecord

            ElseIf sList <> sRecord Then
                ' A single-element list that differs from sRecord cannot hold it as a whole
                ' element, so the record is appended without searching: "Smith" plus "Smit" gives
                ' "Smith|Smit".
                If sList.IndexOf(sSeparator) < 0 Then
                    sList = sList & sSeparator & sRecord
                ElseIf sList.IndexOf(sRecord) < 0 Then
                    sList = sList & sSeparator & sRecord

                Else
                    'Here we have to check the field is really in and not somewhere else
                    sRecords = sList.Split(CChar(sSeparator))

                    ' A substring hit may lie inside a longer element. For the list "Ann|Bob" and
                    ' the record "An", IndexOf finds "An" inside "Ann", but no element equals it,
                    ' so the list becomes "Ann|Bob|An". Only the first character of sSeparator is
                    ' used for the split.
                    For i = 0 To UBound(sRecords)
                        If sRecords(i) = sRecord Then
                            Exit Sub
                        End If
                    Next i
                    sList = sList & sSeparator & sRecord
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Classifies each record's first author as female, male, initials, missing or unknown, and
    ''' writes one summary row per processed file to sSaveFile. It then writes each unmatched first
    ''' name, with its total count over all processed files, to sUngenderedListFile. The
    ''' unknown-name trie arrays are created here and passed by reference to every per-file call, so
    ''' counts accumulate across files and any growth made by the worker carries over to later
    ''' files.
    ''' </summary>
    Public Sub CountAuthorsWithInitialsAndListUngenderedAuthors(ByRef sInputScopusFile As String, ByVal bRepeatForAllFiles As Boolean, ByVal iAuthorFirstNameCol As Integer, ByRef sFemaleFile As String, ByRef sMaleFile As String, ByRef sSaveFile As String, ByRef sUngenderedListFile As String, ByRef frmSearch As Search)
        Dim sFemaleFirstNames As String() = s_ReadFile(sFemaleFile, True, True)
        Dim sMaleFirstNames As String() = s_ReadFile(sMaleFile, True, True)
        sFemaleFirstNames(0) = sFemaleFirstNames(0).Trim.ToLower : sMaleFirstNames(0) = sMaleFirstNames(0).Trim.ToLower 'the lists have no header line

        ' Each index array starts as the identity 0..n; slot 0 keeps its default 0 and one spare
        ' slot is left at the end. Sorting rearranges the index rather than the names, and the
        ' later lookups search through this sorted index.
        Dim iMaleIndex(UBound(sMaleFirstNames) + 1) As Integer
        Dim i As Integer
        For i = 1 To UBound(sMaleFirstNames)
            iMaleIndex(i) = i
        Next i

        Dim iFemaleIndex(UBound(sFemaleFirstNames) + 1) As Integer
        For i = 1 To UBound(sFemaleFirstNames)
            iFemaleIndex(i) = i
        Next i
        Sort.QuickSortStringsViaIndex(sFemaleFirstNames, iFemaleIndex, 0, UBound(sFemaleFirstNames))

        Sort.QuickSortStringsViaIndex(sMaleFirstNames, iMaleIndex, 0, UBound(sMaleFirstNames))

        Dim iUnknownNamesMax As Integer

        ' Starting capacity of the unknown-name trie; the worker doubles it whenever it fills.
        iUnknownNamesMax = 100000
        Dim sUnknownNames(iUnknownNamesMax) As String
        Dim iUnknownNamesLessPtr(iUnknownNamesMax) As Integer
        Dim iUnknownNamesMorePtr(iUnknownNamesMax) As Integer
        Dim iUnknownNamesFreq(iUnknownNamesMax) As Integer
        Dim iUnknownNamesCount As Integer

        Dim sOutputFiles As String()

        Dim swOut As StreamWriter

        ' This list is built in both modes, but it is read only when bRepeatForAllFiles is set.
        sOutputFiles = Directory.GetFiles(s_FolderOfFile(sInputScopusFile), "*.txt")

        swOut = New StreamWriter(sSaveFile)

        ' The columns follow the row the worker writes: raw counts for the five classes, then each
        ' count as a share of records.
        swOut.WriteLine("File" & vbTab & "records" & vbTab & "FemaleFirstAuthor" & vbTab & "MaleFirstAuthor" & vbTab & "InitialsFirstAuthor" & vbTab & "MissingFirstAuthor" & vbTab & "UnknownFirstAuthor" & vbTab & "FemaleProportionFirstAuthor" & vbTab & "MaleProportionFirstAuthor" & vbTab & "InitialsProportionFirstAuthor" & vbTab & "MissingProportionFirstAuthor" & vbTab & "UnknownProportionFirstAuthor")

        If bRepeatForAllFiles Then
            For i = 0 To UBound(sOutputFiles)
                CountAuthorsWithInitialsAndListUngenderedAuthorsFile(sOutputFiles(i), iAuthorFirstNameCol, sFemaleFirstNames, iFemaleIndex, sMaleFirstNames, iMaleIndex, sUnknownNames, iUnknownNamesLessPtr, iUnknownNamesMorePtr, iUnknownNamesFreq, iUnknownNamesCount, iUnknownNamesMax, swOut)
                ' The title is set after each file is finished, so it names the last file done.
                frmSearch.Text = sOutputFiles(i)
                Application.DoEvents()
            Next i
        Else
            CountAuthorsWithInitialsAndListUngenderedAuthorsFile(sInputScopusFile, iAuthorFirstNameCol, sFemaleFirstNames, iFemaleIndex, sMaleFirstNames, iMaleIndex, sUnknownNames, iUnknownNamesLessPtr, iUnknownNamesMorePtr, iUnknownNamesFreq, iUnknownNamesCount, iUnknownNamesMax, swOut)
        End If
        swOut.Close()

        Application.DoEvents()

        ' The index covers slots 0 to iUnknownNamesCount. The sort starts at 1, so slot 0 stays
        ' first and every other slot is ordered by its frequency.
        Dim iUnknownNamesIndex(iUnknownNamesCount) As Integer

        For i = 0 To iUnknownNamesCount
            iUnknownNamesIndex(i) = i
        Next i

        Sort.QuickSortNumbersViaIndex(iUnknownNamesFreq, iUnknownNamesIndex, 1, iUnknownNamesCount)

        swOut = New StreamWriter(sUngenderedListFile)
        swOut.WriteLine("FirstName" & vbTab & "Count")
        For i = 0 To iUnknownNamesCount
            ' One line is written per trie slot, slot 0 included, in the order of the sorted
            ' index.
            swOut.WriteLine(sUnknownNames(iUnknownNamesIndex(i)) & vbTab & iUnknownNamesFreq(iUnknownNamesIndex(i)))
        Next i

        swOut.Close()

    End Sub
    ''' <summary>
    ''' Counts the first-author classes of one file and appends one row to swOut, which the caller
    ''' owns and closes. Only the first pipe-separated name of each record is examined, and each
    ''' unmatched name is added to the shared trie with a count of one per occurrence. The caller
    ''' must already have sorted both name lists through their index arrays.
    ''' </summary>
    Public Sub CountAuthorsWithInitialsAndListUngenderedAuthorsFile(ByRef sInputScopusFile As String, ByVal iAuthorFirstNameCol As Integer, ByRef sFemaleFirstNames() As String, ByRef iFemaleIndex() As Integer, ByRef sMaleFirstNames() As String, ByRef iMaleIndex() As Integer, ByRef sUnknownNames() As String, ByRef iUnknownNamesLessPtr() As Integer, ByRef iUnknownNamesMorePtr() As Integer, ByRef iUnknownNamesFreq() As Integer, ByRef iUnknownNamesCount As Integer, ByRef iUnknownNamesMax As Integer, ByRef swOut As StreamWriter)


        Dim iMaxLevels As Integer
        iMaxLevels = 12
        Dim iCurrentRecord As Integer

        Dim iInitialsFreqFirstAuthor(iMaxLevels + 1) As Integer
        Dim iMissingFreqFirstAuthor(iMaxLevels + 1) As Integer
        Dim iUnknownFreqFirstAuthor(iMaxLevels + 1) As Integer

        Dim iFemaleAuthorsFirstAuthor As Integer
        Dim iMaleAuthorsFirstAuthor As Integer
        Dim iInitialsAuthorsFirstAuthor As Integer
        Dim iMissingAuthorsFirstAuthor As Integer
        Dim iUnknownAuthorsFirstAuthor As Integer

        Dim sLine As String
        Dim sr As StreamReader
        Dim sLineParts() As String
        Dim sAllAuthorFirstNames As String()
        Dim sAuthorFirstName As String
        Dim iSpacePosition As Integer
        Dim iDotPosition As Integer
        Dim dFemaleFirstAuthor As Double
        Dim iSumFemaleInitialsMissing As Integer
        Dim iSumMaleInitialsMissing As Integer

        sr = New StreamReader(sInputScopusFile)

        sLine = sr.ReadLine
        If Not sLine Is Nothing Then
            sLine = sr.ReadLine
        End If

        Do While Not sLine Is Nothing

            sLineParts = sLine.Split(ControlChars.Tab)
            ' Rows without the name column are neither counted as records nor classified.
            If UBound(sLineParts) >= iAuthorFirstNameCol Then

                iCurrentRecord = iCurrentRecord + 1
                sAllAuthorFirstNames = sLineParts(iAuthorFirstNameCol).Split("|"c)

                ' Trimming and then cutting at the first space keeps only the first word, so "Mary
                ' Ann" becomes "Mary". The test is > 0 because after Trim a space cannot sit at
                ' position 0.
                sAuthorFirstName = sAllAuthorFirstNames(0).Trim
                iSpacePosition = sAuthorFirstName.IndexOf(" ")
                If iSpacePosition > 0 Then
                    sAuthorFirstName = sAuthorFirstName.Substring(0, iSpacePosition)
                End If
                iDotPosition = sAuthorFirstName.IndexOf(".")

                If sAuthorFirstName = "" Then
                    iMissingAuthorsFirstAuthor = iMissingAuthorsFirstAuthor + 1
                ElseIf iDotPosition > 0 OrElse sAuthorFirstName.Length < 4 AndAlso sAuthorFirstName = sAuthorFirstName.ToUpper Then
                    iInitialsAuthorsFirstAuthor = iInitialsAuthorsFirstAuthor + 1

                Else
                    ' Lookups use lower case and try the female list first, so a name found on
                    ' both lists counts as female.
                    If Sort.i_FastFindStringInIndexSortedList(sAuthorFirstName.ToLower, sFemaleFirstNames, iFemaleIndex, 0, UBound(sFemaleFirstNames)) >= 0 Then
                        iFemaleAuthorsFirstAuthor = iFemaleAuthorsFirstAuthor + 1
                    ElseIf Sort.i_FastFindStringInIndexSortedList(sAuthorFirstName.ToLower, sMaleFirstNames, iMaleIndex, 0, UBound(sMaleFirstNames)) >= 0 Then
                        iMaleAuthorsFirstAuthor = iMaleAuthorsFirstAuthor + 1
                    Else
                        iUnknownAuthorsFirstAuthor = iUnknownAuthorsFirstAuthor + 1
                        ' The capacity check runs before the insert and only on equality with the
                        ' maximum, so it keeps room only while each insert adds at most one slot.
                        If iUnknownNamesCount = iUnknownNamesMax Then
                            iUnknownNamesMax = iUnknownNamesMax * 2
                            ReDim Preserve sUnknownNames(iUnknownNamesMax)
                            ReDim Preserve iUnknownNamesLessPtr(iUnknownNamesMax)
                            ReDim Preserve iUnknownNamesMorePtr(iUnknownNamesMax)
                            ReDim Preserve iUnknownNamesFreq(iUnknownNamesMax)
                        End If
                        Trie.i_GetTriePositionForStringAndRecordCount(sAuthorFirstName.ToLower, 1, sUnknownNames, iUnknownNamesFreq, iUnknownNamesLessPtr, iUnknownNamesMorePtr, iUnknownNamesCount)

                    End If
                End If
            End If

            sLine = sr.ReadLine
        Loop
        sr.Close()

        ' write outputs.

        dFemaleFirstAuthor = -999

        iSumFemaleInitialsMissing = -iInitialsFreqFirstAuthor(1)
        iSumMaleInitialsMissing = -iMissingFreqFirstAuthor(1)


        ' The record count is written before it is clamped to 1. An empty file therefore shows 0
        ' records and 0.000 for every share instead of dividing by zero.
        swOut.Write(sInputScopusFile & vbTab & iCurrentRecord)
        If iCurrentRecord = 0 Then
            iCurrentRecord = 1
        End If

        swOut.Write(vbTab & iFemaleAuthorsFirstAuthor & vbTab & iMaleAuthorsFirstAuthor & vbTab & iInitialsAuthorsFirstAuthor & vbTab & iMissingAuthorsFirstAuthor & vbTab & iUnknownAuthorsFirstAuthor)
        ' Shares are of all counted records: 250 female first authors among 1000 records gives
        ' 0.250. Each record falls in exactly one class, so the five shares sum to 1 apart from
        ' rounding.
        swOut.WriteLine(vbTab & Format(iFemaleAuthorsFirstAuthor / iCurrentRecord, "0.000") & vbTab & Format(iMaleAuthorsFirstAuthor / iCurrentRecord, "0.000") & vbTab & Format(iInitialsAuthorsFirstAuthor / iCurrentRecord, "0.000") & vbTab & Format(iMissingAuthorsFirstAuthor / iCurrentRecord, "0.000") & vbTab & Format(iUnknownAuthorsFirstAuthor / iCurrentRecord, "0.000"))

    End Sub
    ''' <summary>
    ''' Counts female, male and unknown authors at each of the first 12 author positions, optionally
    ''' only for authors whose country matches sCountry, and writes one row per processed file to
    ''' sSaveFile. In repeat mode a trie of column-0 values and their frequencies is loaded first
    ''' and passed to each worker for fractional counts. Otherwise those arrays stay unallocated
    ''' with a count of 0, so the worker makes no lookups and the fractional columns stay 0.0.
    ''' </summary>
    Public Sub CountAuthorGendersByAuthorshipPosition(ByRef sInputScopusFile As String, ByVal bRepeatForAllFiles As Boolean, ByVal iAuthorFirstNameCol As Integer, ByRef sFemaleFile As String, ByRef sMaleFile As String, ByVal iCountryCol As Integer, ByRef sCountry As String, ByRef sSaveFile As String, ByRef frmSearch As Search)

        ' Choose repeat for all files if the sInputScopusFile is an output from sorting the source file
        ' on, say, the Scopus ID. This will generate counts only once for each Scopus ID.
        ' When the individual results are combined with the total computed, then these fractional author counts
        ' will be correct.

        Dim iScopusIdMax As Integer
        Dim sScopusId() As String
        Dim iScopus0() As Integer
        Dim iScopus1() As Integer
        Dim iScopusIdFreq() As Integer
        Dim iScopusIdCount As Integer

        If bRepeatForAllFiles Then
            ' Fixed starting capacity for the column-0 trie; the loader receives iScopusIdMax by
            ' reference.
            iScopusIdMax = 1000000
            ReDim sScopusId(iScopusIdMax)
            ReDim iScopus0(iScopusIdMax)
            ReDim iScopus1(iScopusIdMax)
            ReDim iScopusIdFreq(iScopusIdMax)
            frmSearch.Text = "Initialising fractional counts..."
            Application.DoEvents()

            ' The worker later divides by the frequency stored here for each row's column-0 value.
            Trie.ReadTrieOfColumnValuesAndFrequenciesFolder(s_FolderOfFile(sInputScopusFile), "*.txt", 0, sScopusId, iScopus0, iScopus1, iScopusIdFreq, iScopusIdCount, iScopusIdMax)

        End If

        Dim sFemaleFirstNames As String() = s_ReadFile(sFemaleFile, True, True)
        Dim sMaleFirstNames As String() = s_ReadFile(sMaleFile, True, True)
        sFemaleFirstNames(0) = sFemaleFirstNames(0).Trim.ToLower : sMaleFirstNames(0) = sMaleFirstNames(0).Trim.ToLower 'the lists have no header line

        ' This builds the same identity index and index sort as in the initials driver.
        Dim iMaleIndex(UBound(sMaleFirstNames) + 1) As Integer
        Dim i As Integer
        For i = 1 To UBound(sMaleFirstNames)
            iMaleIndex(i) = i
        Next i

        Dim iFemaleIndex(UBound(sFemaleFirstNames) + 1) As Integer
        For i = 1 To UBound(sFemaleFirstNames)
            iFemaleIndex(i) = i
        Next i
        Sort.QuickSortStringsViaIndex(sFemaleFirstNames, iFemaleIndex, 0, UBound(sFemaleFirstNames))

        Sort.QuickSortStringsViaIndex(sMaleFirstNames, iMaleIndex, 0, UBound(sMaleFirstNames))

        Dim sOutputFiles As String()
        Dim iMaxLevels As Integer
        iMaxLevels = 12

        sOutputFiles = Directory.GetFiles(s_FolderOfFile(sInputScopusFile), "*.txt")

        Dim swOut As StreamWriter

        Dim iLoop As Integer
        swOut = New StreamWriter(sSaveFile)

        swOut.Write("File" & vbTab & "records")

        ' Header positions are numbered from 1, giving 1Females, 1Males, 1Unknown through
        ' 12Unknown, to match the worker's 1-based position arrays.
        For iLoop = 1 To iMaxLevels
            swOut.Write(vbTab & iLoop & "Females" & vbTab & iLoop & "Males" & vbTab & iLoop & "Unknown")
        Next iLoop

        swOut.WriteLine(vbTab & "FirstAuthorFemaleProportion" & vbTab & "SubsequentAuthorFemaleProportion" & vbTab & "FirstAuthorFemaleCountFractional" & vbTab & "FirstAuthorMaleCountFractional" & vbTab & "FirstAuthorUnknownCountFractional" & vbTab & "SubsequentAuthorFemaleCountFractional" & vbTab & "SubsequentAuthorMaleCountFractional" & vbTab & "SubsequentAuthorUnknownCountFractional")

        If bRepeatForAllFiles Then
            For iLoop = 0 To UBound(sOutputFiles)
                CountAuthorGendersByAuthorshipPositionFile(sOutputFiles(iLoop), iAuthorFirstNameCol, sFemaleFirstNames, iFemaleIndex, sMaleFirstNames, iMaleIndex, iCountryCol, sCountry, sScopusId, iScopus0, iScopus1, iScopusIdFreq, iScopusIdCount, swOut)
                frmSearch.Text = sOutputFiles(iLoop)
                Application.DoEvents()

            Next iLoop
        Else
            CountAuthorGendersByAuthorshipPositionFile(sInputScopusFile, iAuthorFirstNameCol, sFemaleFirstNames, iFemaleIndex, sMaleFirstNames, iMaleIndex, iCountryCol, sCountry, sScopusId, iScopus0, iScopus1, iScopusIdFreq, iScopusIdCount, swOut)
        End If
        swOut.Close()


    End Sub
    ''' <summary>
    ''' Tallies one file by author position and appends one row to swOut. The arrays are indexed by
    ''' position plus one, so slot 1 is the first author, and slots 0 and 13 stay 0. Names are
    ''' matched without the initials or missing checks, so empty names and initials count as unknown
    ''' unless the name lists hold them.
    ''' </summary>
    Public Sub CountAuthorGendersByAuthorshipPositionFile(ByRef sInputScopusFile As String, ByVal iAuthorFirstNameCol As Integer, ByRef sFemaleFirstNames() As String, ByRef iFemaleIndex() As Integer, ByRef sMaleFirstNames() As String, ByRef iMaleIndex() As Integer, ByVal iCountryCol As Integer, ByRef sCountry As String, ByRef sScopusId() As String, ByRef iScopusIdLessPtr() As Integer, ByRef iScopusIdMorePtr() As Integer, ByRef iScopusIdFreq() As Integer, ByRef iScopusIdCount As Integer, ByRef swOut As StreamWriter)

        Dim iMaxLevels As Integer
        iMaxLevels = 12

        Dim iCurrentRecord As Integer

        Dim iFemaleAuthors(iMaxLevels + 1) As Integer
        Dim iMaleAuthors(iMaxLevels + 1) As Integer
        Dim iUnknownAuthors(iMaxLevels + 1) As Integer

        Dim sLine As String
        Dim sr As StreamReader
        Dim sLineParts() As String
        Dim sAllAuthorFirstNames() As String
        Dim sAllCountries() As String
        Dim sAuthorFirstName As String
        Dim iSpacePosition As Integer
        Dim iLevel As Integer
        Dim iMaxLevel As Integer
        Dim iScopusIdPos As Integer
        Dim d0AuthorGenderFirstAuthor As Double
        Dim d0AuthorGenderSubsequentAuthor As Double
        Dim d0Female As Double
        Dim d0Male As Double
        Dim d0Unknown As Double
        Dim d1Female As Double
        Dim d1Male As Double
        Dim d1Unknown As Double

        sr = New StreamReader(sInputScopusFile)

        sLine = sr.ReadLine
        If Not sLine Is Nothing Then
            sLine = sr.ReadLine
        End If

        Do While Not sLine Is Nothing

            sLineParts = sLine.Split(ControlChars.Tab)
            ' Both the name column and the country column must exist. The record count also
            ' includes rows where no author matches the country.
            If UBound(sLineParts) >= iAuthorFirstNameCol AndAlso UBound(sLineParts) >= iCountryCol Then

                iCurrentRecord = iCurrentRecord + 1
                sAllAuthorFirstNames = sLineParts(iAuthorFirstNameCol).Split("|"c)
                sAllCountries = sLineParts(iCountryCol).Split("|"c)

                ' Only positions present in both lists and below 12 are visited. For example, 15
                ' names with 15 countries give positions 0 to 11, and 5 names with 3 countries
                ' give 0 to 2.
                iMaxLevel = Math.Min(Math.Min(UBound(sAllAuthorFirstNames), UBound(sAllCountries)), iMaxLevels - 1)

                For iLevel = 0 To iMaxLevel
                    ' An empty sCountry selects every author; otherwise the country at this
                    ' position must equal sCountry exactly.
                    If sAllCountries(iLevel) = sCountry OrElse sCountry = "" Then

                        ' Without a loaded trie, iScopusIdPos stays 0, and the > 0 tests below
                        ' then add no fractional share.
                        If iScopusIdCount > 0 Then
                            iScopusIdPos = Trie.i_GetTriePositionForString(sLineParts(0), sScopusId, iScopusIdLessPtr, iScopusIdMorePtr, iScopusIdCount, True)
                        End If

                        ' The name is lower-cased, trimmed and cut at the first space, so "Anna
                        ' Maria" is looked up as "anna".
                        sAuthorFirstName = sAllAuthorFirstNames(iLevel).ToLower.Trim
                        iSpacePosition = sAuthorFirstName.IndexOf(" ")
                        If iSpacePosition > 0 Then
                            sAuthorFirstName = sAuthorFirstName.Substring(0, iSpacePosition)
                        End If

                        If Sort.i_FastFindStringInIndexSortedList(sAuthorFirstName, sFemaleFirstNames, iFemaleIndex, 0, UBound(sFemaleFirstNames)) >= 0 Then
                            iFemaleAuthors(iLevel + 1) = iFemaleAuthors(iLevel + 1) + 1
                            If iScopusIdPos > 0 Then
                                If iLevel = 0 Then
                                    ' Each author adds 1 divided by the row's column-0 frequency:
                                    ' with a frequency of 4, a female first author adds 0.25 to
                                    ' d0Female. Position 0 feeds the first-author sums, and every
                                    ' later position feeds the subsequent-author sums.
                                    d0Female = d0Female + 1.0# / iScopusIdFreq(iScopusIdPos)
                                Else
                                    d1Female = d1Female + 1.0# / iScopusIdFreq(iScopusIdPos)
                                End If
                            End If

                        ElseIf Sort.i_FastFindStringInIndexSortedList(sAuthorFirstName, sMaleFirstNames, iMaleIndex, 0, UBound(sMaleFirstNames)) >= 0 Then

                            iMaleAuthors(iLevel + 1) = iMaleAuthors(iLevel + 1) + 1
                            If iScopusIdPos > 0 Then
                                If iLevel = 0 Then
                                    d0Male = d0Male + 1.0# / iScopusIdFreq(iScopusIdPos)
                                Else
                                    d1Male = d1Male + 1.0# / iScopusIdFreq(iScopusIdPos)
                                End If
                            End If
                        Else
                            iUnknownAuthors(iLevel + 1) = iUnknownAuthors(iLevel + 1) + 1
                            If iScopusIdPos > 0 Then
                                If iLevel = 0 Then
                                    d0Unknown = d0Unknown + 1.0# / iScopusIdFreq(iScopusIdPos)
                                Else
                                    d1Unknown = d1Unknown + 1.0# / iScopusIdFreq(iScopusIdPos)
                                End If
                            End If
                        End If
                    End If
                Next iLevel
            End If

            sLine = sr.ReadLine
        Loop
        sr.Close()

        ' write outputs.

        swOut.Write(sInputScopusFile & vbTab & iCurrentRecord)
        ' -999 marks a file with no gendered first author and is printed as -999.000.
        d0AuthorGenderFirstAuthor = -999
        If iFemaleAuthors(1) + iMaleAuthors(1) > 0 Then
            d0AuthorGenderFirstAuthor = iFemaleAuthors(1) / (iFemaleAuthors(1) + iMaleAuthors(1))
        End If

        d0AuthorGenderSubsequentAuthor = -999
        ' The totals start at minus the position-1 counts, and all positions are then added, which
        ' leaves positions 2 to 12. For example, F=3, M=1 at position 1, F=2, M=4 at position 2
        ' and F=1, M=1 at position 3 give 3 females and 5 males, so a subsequent share of 0.375
        ' against a first-author share of 0.750.
        Dim iFemales As Integer = -iFemaleAuthors(1)
        Dim iMales As Integer = -iMaleAuthors(1)

        For iLevel = 1 To iMaxLevels
            swOut.Write(vbTab & iFemaleAuthors(iLevel) & vbTab & iMaleAuthors(iLevel) & vbTab & iUnknownAuthors(iLevel))
            iFemales = iFemales + iFemaleAuthors(iLevel)
            iMales = iMales + iMaleAuthors(iLevel)

        Next iLevel
        If iFemales + iMales > 0 Then
            d0AuthorGenderSubsequentAuthor = iFemales / (iFemales + iMales)
        End If

        ' Proportions are printed with three decimals and fractional sums with one.
        swOut.WriteLine(vbTab & Format(d0AuthorGenderFirstAuthor, "0.000") & vbTab & Format(d0AuthorGenderSubsequentAuthor, "0.000") & vbTab & Format(d0Female, "0.0") & vbTab & Format(d0Male, "0.0") & vbTab & Format(d0Unknown, "0.0") & vbTab & Format(d1Female, "0.0") & vbTab & Format(d1Male, "0.0") & vbTab & Format(d1Unknown, "0.0"))

    End Sub
    ''' <summary>
    ''' Builds a tab-separated abbreviation-to-title table from a listing in which a "JournalTitle:"
    ''' line comes before the "MedAbbr:" line of the same entry. The last title seen is kept, so
    ''' each abbreviation pairs with the most recent title. VB treats the unset title as "", so
    ''' abbreviations that come before any title are not written, and neither are abbreviations
    ''' equal to their title.
    ''' </summary>
    Public Sub PmcMakeJournalAbbreviationLookupTable(ByRef sPmcJournalAbbrevInfoFile As String, ByRef sJournalAbbrevLookupTable As String)

        Dim s As StreamReader
        s = New StreamReader(sPmcJournalAbbrevInfoFile)

        Dim sw As StreamWriter
        sw = New StreamWriter(sJournalAbbrevLookupTable)
        sw.WriteLine("Abbreviation" & vbTab & "Full name")

        Dim sLine As String
        sLine = s.ReadLine

        Dim SFullName As String

        Do While Not sLine Is Nothing
            ' Lines of 6 characters or fewer, and lines starting with a hyphen, are ignored.
            If sLine.Length > 6 AndAlso sLine.IndexOf("-") <> 0 Then
                If sLine.IndexOf("JournalTitle:") = 0 Then
                    ' 13 is the length of "JournalTitle:", so the rest of the line, trimmed, is
                    ' the title.
                    SFullName = sLine.Substring(13).Trim
                ElseIf sLine.IndexOf("MedAbbr:") = 0 OrElse sLine.IndexOf("MedAbbr:") >= 0 Then
                    ' 8 is the length of "MedAbbr:", and the trimmed remainder is the
                    ' abbreviation. For "JournalTitle: Journal of Examples" followed by "MedAbbr:
                    ' J Ex", the row written is "J Ex", a tab, then "Journal of Examples".
                    sLine = sLine.Substring(8).Trim
                    If SFullName <> "" AndAlso SFullName <> sLine Then
                        sw.WriteLine(sLine & vbTab & SFullName)
                    End If
                End If
            End If
            sLine = s.ReadLine
        Loop
        s.Close()
        sw.Close()
    End Sub
End Module
