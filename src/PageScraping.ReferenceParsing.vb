' Splits plain-text reference lists into numbered entries and breaks each entry into authors,
' year, title, journal, volume/pages, DOI and URL. It also walks folders of saved HTML pages and
' turns their metadata into tab-separated rows. A reference row is built in two calls: a Print…
' splitter writes the file name and the entry label with Write, then WriteReferenceAndParts parses
' the entry and ends the line with WriteLine, so the two calls must stay paired. Parsing tries
' three layouts in turn and stops at the first whose year parses from 1901 to 2039. Each public
' folder entry point creates a UTF-8 writer, writes a header row, recurses and closes the writer.
Option Strict Off
Option Explicit On
Imports System.Text
Imports System.IO

Partial Module PageScraping
    ''' <summary>
    ''' Each entry runs from the end of its "[n]" label to the start of "[n+1]", and the last entry
    ''' runs to the end of the text. For "[1] A. [2] B." the entries are "A." and "B.", written with
    ''' the labels "[1]" and "[2]". Nothing at all is written when "[1]" is absent.
    ''' </summary>
    Public Sub PrintNumberedBracketedReferences(ByRef sFileName As String, ByRef sReferenceSectionPlainText As String, ByRef swOut As System.IO.StreamWriter)
        Dim sReference, sReferencePrefix, sNextReferencePrefix As String
        Dim iRefPosn, iNextRefPosn, i, j As Integer
        Dim sPlainText As String

        ' Labels are searched in the string returned by s_StripLfCrTab, so every position below
        ' refers to that string, not to the argument.
        sPlainText = s_StripLfCrTab(sReferenceSectionPlainText)
        ' Text before the first "[1]", such as a section heading, is ignored.
        iRefPosn = sPlainText.IndexOf("[1]")
        If iRefPosn < 0 Then
            Exit Sub
        End If

        sReferencePrefix = "[1]"

        ' Numbers must appear in sequence: when "[j]" is missing, the scan ends and all remaining
        ' text goes into the current entry.
        For j = 2 To 10000
            sNextReferencePrefix = "[" & j & "]"
            ' Starting three characters past the current label keeps "[1]" from matching itself.
            ' The next label begins with "[", so adjacent labels such as "[1][2]" are still found.
            iNextRefPosn = sPlainText.IndexOf(sNextReferencePrefix, iRefPosn + 3)

            If iNextRefPosn < 0 Then
                'End of last reference
                sReference = sPlainText.Substring(iRefPosn + sReferencePrefix.Length)
                swOut.Write(sFileName & vbTab & sReferencePrefix & vbTab)
                ' Trimming here keeps the spaces around the labels out of the entry and out of its
                ' parsed parts.
                WriteReferenceAndParts(sReference.Trim, swOut)
                Exit For
            Else
                'Extract the first reference
                sReference = sPlainText.Substring(iRefPosn + sReferencePrefix.Length, iNextRefPosn - iRefPosn - sReferencePrefix.Length)
                swOut.Write(sFileName & vbTab & sReferencePrefix & vbTab)
                WriteReferenceAndParts(sReference.Trim, swOut)
                ' Position and label advance together so that the next Substring's start and
                ' length stay consistent.
                iRefPosn = iNextRefPosn
                sReferencePrefix = sNextReferencePrefix
            End If
        Next j
    End Sub

    ''' <summary>
    ''' Same split as above, but for lists numbered "1.", "2. ", "3. ". The first label is matched
    ''' without a trailing space, while later labels need one. Labels are written out as these
    ''' strings, so every row after the first carries a trailing space in its label column.
    ''' </summary>
    Public Sub PrintNumberedReferences(ByRef sFileName As String, ByRef sReferenceSectionPlainText As String, ByRef swOut As System.IO.StreamWriter)
        Dim sReference, sReferencePrefix, sNextReferencePrefix As String
        Dim iRefPosn, iNextRefPosn, i, j, iAltNextRefPosn As Integer
        Dim sPlainText As String

        sPlainText = s_StripLfCrTab(sReferenceSectionPlainText)
        ' The first occurrence of "1." starts the first entry, and any text before it is ignored.
        iRefPosn = sPlainText.IndexOf("1.")
        If iRefPosn < 0 Then
            Exit Sub
        End If

        sReferencePrefix = "1."

        For j = 2 To 10000
            sNextReferencePrefix = j & ". "
            ' The +3 offset steps over "1." and one more character; later labels such as "2. " are
            ' exactly three characters long.
            iNextRefPosn = sPlainText.IndexOf(sNextReferencePrefix, iRefPosn + 3)

            If iNextRefPosn < 0 Then
                'End of last reference
                iAltNextRefPosn = sPlainText.IndexOf(sNextReferencePrefix, iNextRefPosn + 2)


                If iAltNextRefPosn > iNextRefPosn AndAlso iAltNextRefPosn < iNextRefPosn + 5 Then
                    iNextRefPosn = iAltNextRefPosn
                End If

                sReference = sPlainText.Substring(iRefPosn + sReferencePrefix.Length).Trim
                ' The last entry is trimmed before this check, so a repeated label sits at index
                ' 0. Under label "3. ", the entry "3. Smith" becomes "Smith".
                i = sReference.IndexOf(sReferencePrefix)
                'Trim any double reference numbers
                If i >= 0 And i < 2 Then
                    sReference = sReference.Substring(sReferencePrefix.Length).Trim
                End If

                swOut.Write(sFileName & vbTab & sReferencePrefix & vbTab)
                WriteReferenceAndParts(sReference, swOut)
                Exit For
            Else
                'Extract the first reference
                sReference = sPlainText.Substring(iRefPosn + sReferencePrefix.Length, iNextRefPosn - iRefPosn - sReferencePrefix.Length)

                ' This slice is not trimmed, so i below 2 allows one leading character before a
                ' repeated label. The entry " 2. Smith, J." under label "2. " gives i = 1 and
                ' becomes "Smith, J.".
                i = sReference.IndexOf(sReferencePrefix)
                'Trim any double reference numbers
                If i >= 0 And i < 2 Then
                    sReference = sReference.Substring(sReferencePrefix.Length).Trim
                End If

                swOut.Write(sFileName & vbTab & sReferencePrefix & vbTab)
                WriteReferenceAndParts(sReference.Trim, swOut)
                iRefPosn = iNextRefPosn
                sReferencePrefix = sNextReferencePrefix
            End If
        Next j

    End Sub
    ''' <summary>
    ''' Variant for lists numbered "1 ", "2 ", "3 " without dots. The stored first label "1." has
    ''' the same two-character length as "1 ", so the first entry starts after the digit and the
    ''' character that follows it. That first row is labelled "1.".
    ''' </summary>
    Public Sub PrintNumberedReferencesNoDots(ByRef sFileName As String, ByRef sReferenceSectionPlainText As String, ByRef swOut As System.IO.StreamWriter)
        Dim sReference, sReferencePrefix, sNextReferencePrefix As String
        Dim iRefPosn, iNextRefPosn, i, j, iAltNextRefPosn As Integer
        Dim sPlainText As String

        sPlainText = s_StripLfCrTab(sReferenceSectionPlainText)
        ' The first "1" anywhere in the text starts the first entry.
        iRefPosn = sPlainText.IndexOf("1")
        If iRefPosn < 0 Then
            Exit Sub
        End If

        sReferencePrefix = "1."

        For j = 2 To 10000
            ' Later labels are a number followed by one space, such as "2 " or "10 ".
            sNextReferencePrefix = j & " "
            iNextRefPosn = sPlainText.IndexOf(sNextReferencePrefix, iRefPosn + 3)

            If iNextRefPosn < 0 Then
                'End of last reference
                iAltNextRefPosn = sPlainText.IndexOf(sNextReferencePrefix, iNextRefPosn + 2)
                If iAltNextRefPosn > iNextRefPosn AndAlso iAltNextRefPosn < iNextRefPosn + 5 Then
                    iNextRefPosn = iAltNextRefPosn
                End If

                sReference = sPlainText.Substring(iRefPosn + sReferencePrefix.Length).Trim
                i = sReference.IndexOf(sReferencePrefix)
                'Trim any double reference numbers
                If i >= 0 And i < 2 Then
                    sReference = sReference.Substring(sReferencePrefix.Length).Trim
                End If

                swOut.Write(sFileName & vbTab & sReferencePrefix & vbTab)
                WriteReferenceAndParts(sReference, swOut)
                Exit For
            Else
                'Extract the first reference
                sReference = sPlainText.Substring(iRefPosn + sReferencePrefix.Length, iNextRefPosn - iRefPosn - sReferencePrefix.Length)

                i = sReference.IndexOf(sReferencePrefix)
                'Trim any double reference numbers
                If i >= 0 And i < 2 Then
                    sReference = sReference.Substring(sReferencePrefix.Length).Trim
                End If

                swOut.Write(sFileName & vbTab & sReferencePrefix & vbTab)
                WriteReferenceAndParts(sReference.Trim, swOut)
                iRefPosn = iNextRefPosn
                sReferencePrefix = sNextReferencePrefix
            End If
        Next j
    End Sub

    ''' <summary>
    ''' Completes the row begun by the calling splitter: seven parsed columns, then the unaltered
    ''' entry text. Parts that no layout sets stay unassigned. An unassigned String compares equal
    ''' to "" in Visual Basic and concatenates as empty, so such an entry gets five empty columns
    ''' before its DOI and URL.
    ''' </summary>
    Public Sub WriteReferenceAndParts(ByRef sReference As String, ByRef swOut As System.IO.StreamWriter)
        Dim sAuthors, sYear, sTitle, sJournal, sVolPartPages, sDOI, sURL As String
        ExtractReferenceInfoFromUnstructuredReferences(sReference, sAuthors, sYear, sTitle, sJournal, sVolPartPages, sDOI, sURL)

        'Clean
        If sTitle <> "" Then TrimTitle(sTitle)
        ' Title and author clean-up happen only here, so
        ' ExtractReferenceInfoFromUnstructuredReferences returns raw slices that still carry their
        ' surrounding punctuation.
        If sAuthors <> "" Then TrimAuthors(sAuthors)

        ' Column order is authors, year, title, journal, volume/pages, DOI, URL, then the full
        ' entry. With the file name and label already written, each row has ten columns.
        swOut.WriteLine(sAuthors & vbTab & sYear & vbTab & sTitle & vbTab & sJournal & vbTab & sVolPartPages & vbTab & sDOI & vbTab & sURL & vbTab & sReference)
    End Sub
    ''' <summary>
    ''' Removes periods and then colons from the two ends only, then turns &amp;apos; entities and
    ''' double quotes into single quotes. The period pass runs first, so "Web metrics:." loses its
    ''' "." and then its ":". Inner colons, as in "Web metrics: a review", stay.
    ''' </summary>
    Public Sub TrimTitle(ByRef sTitle As String)
        If sTitle.IndexOf(".") >= 0 Then
            ' Trim(".") removes every period at both ends, and Trim(" ") then removes the spaces
            ' this exposes. So ". Title." becomes " Title" and then "Title".
            sTitle = sTitle.Trim(".").Trim(" ")
        End If

        If sTitle.IndexOf(":") >= 0 Then
            sTitle = sTitle.Trim(":").Trim(" ")
        End If

        If sTitle.IndexOf("&apos;") >= 0 Then
            sTitle = sTitle.Replace("&apos;", "'")
        End If

        If sTitle.IndexOf(Chr(34)) >= 0 Then
            sTitle = sTitle.Replace(Chr(34), "'")
        End If

        ' Runs after the quote replacements so that titles in double quotes or &apos; are
        ' unwrapped too: a title in double quotes followed by "." comes out as the bare words.
        ' Length > 1 keeps a lone quote from causing a negative-length Substring.
        If sTitle.Length > 1 AndAlso sTitle.IndexOf("'") = 0 AndAlso sTitle.LastIndexOf("'") = sTitle.Length - 1 Then
            sTitle = sTitle.Substring(1, sTitle.Length - 2)
        End If
    End Sub
    ''' <summary>
    ''' Cuts the list just before "et al", dropping the character in front of it, then trims spaces
    ''' and commas. "Smith, J., Jones, K., et al." becomes "Smith, J., Jones, K.". The position must
    ''' be above 0, so a list that starts with "et al" is left as is and Substring never gets a
    ''' negative length.
    ''' </summary>
    Public Sub TrimAuthors(ByRef sAuthors As String)
        Dim iPosn As Integer
        iPosn = sAuthors.IndexOf("et al")
        If iPosn > 0 Then
            sAuthors = sAuthors.Substring(0, iPosn - 1).Trim.Trim(",")
        End If
    End Sub
    ''' <summary>
    ''' Fills the ByRef parts from one free-text reference by trying three layouts in order. It
    ''' leaves after the first layout whose candidate year parses between 1901 and 2039. DOI and URL
    ''' are found first because every layout stops its title or pages at whichever of the two starts
    ''' earlier. Parts a layout does not set keep their incoming values. If a Substring throws,
    ''' anything that layout already assigned stays, and the next layout is still tried.
    ''' </summary>
    Public Sub ExtractReferenceInfoFromUnstructuredReferences(ByRef sReference As String, ByRef sAuthors As String, ByRef sYear As String, ByRef sTitle As String, ByRef sJournal As String, ByRef sVolPartPages As String, ByRef sDOI As String, ByRef sURL As String)
        Dim iYear, iYearLastDigitPosn, iCommaPosn, iPreCommaPeriodPosn, iPostCommaPeriodPosn, iPostPostCommaPeriodPosn, iPostTitlePeriodPosn As Integer
        Dim iLastCommaPosn As Integer
        Dim iSemicolonPosn As Integer
        Dim sYearDigits As String
        Dim iAppPosn, iTitleEndPosn, iTitleStart, iDoiPosn, iURLPosn, iVenueEnd As Integer
        Dim iVenueStart As Integer

        ' Both helpers report the position through their second argument, with -1 meaning not
        ' found.
        sDOI = s_ReferenceDOI(sReference, iDoiPosn)
        sURL = s_ReferenceURL(sReference, iURLPosn)
        ' iAppPosn becomes the start of the earlier of URL and DOI, or -1 when neither is found; a
        ' URL at index 0 is not used. Later checks treat iAppPosn > 0 as the end of the citation
        ' body.
        If iURLPosn > 0 And (iDoiPosn < 0 Or iURLPosn < iDoiPosn) Then
            iAppPosn = iURLPosn
        Else
            iAppPosn = iDoiPosn
        End If

        'Can we find the year in brackets?
        'This is the most common structure in APA files and with class 2 in APA files.
        iCommaPosn = sReference.IndexOf("(")
        ' In this layout iCommaPosn is the first "(" and iYearLastDigitPosn the first ")",
        ' whatever their names. Only the first bracket pair is tried: in "Smith, J. (2019). Web
        ' metrics. Scientometrics, 12(3), 45-67." that pair is "(2019)".
        iYearLastDigitPosn = sReference.IndexOf(")")
        ' The ")" must come more than three characters after "(", so "(ed)" and "(3)" are rejected
        ' before parsing. A "(" at index 0 is rejected too.
        If iCommaPosn > 0 AndAlso iYearLastDigitPosn > iCommaPosn + 3 Then
            'Extract the year
            Try
                sYearDigits = sReference.Substring(iCommaPosn + 1, iYearLastDigitPosn - iCommaPosn - 1)
                ' Val reads only the leading number, so "2019a" gives 2019, while "n.d." gives 0
                ' and fails the range test.
                iYear = Val(sYearDigits)
                If iYear > 1900 AndAlso iYear < 2040 Then
                    ' sYear keeps the full bracket text, letter suffix included. The authors are
                    ' everything before "(" except the character just before it, usually a space,
                    ' so the example gives "Smith, J.".
                    sYear = sYearDigits

                    'Extract the authors
                    sAuthors = sReference.Substring(0, iCommaPosn - 1).Trim

                    'Extract the title
                    iPostCommaPeriodPosn = sReference.IndexOf(".", iYearLastDigitPosn + 2)
                    ' The title ends at the first period found at least two characters past ")",
                    ' which skips the "." right after "(2019)". A period at or beyond the DOI/URL
                    ' start does not count and sends the entry to the no-journal branch. In the
                    ' example the title slice is ". Web metrics.", which TrimTitle later makes
                    ' "Web metrics".
                    If iPostCommaPeriodPosn > 0 AndAlso (iAppPosn < 0 OrElse iPostCommaPeriodPosn < iAppPosn) Then
                        'Title and journal
                        sTitle = sReference.Substring(iYearLastDigitPosn + 1, iPostCommaPeriodPosn - iYearLastDigitPosn).Trim

                        'I.e. extract vol(part):pp-pp
                        iPostPostCommaPeriodPosn = sReference.IndexOf(",", iPostCommaPeriodPosn + 1)
                        ' The journal runs from after the title period up to and including the
                        ' next comma. Everything after that comma, with end periods trimmed,
                        ' becomes volume and pages, "12(3), 45-67" in the example. If no comma
                        ' follows the title, journal and pages stay unset.
                        If iPostPostCommaPeriodPosn > 0 Then
                            'Extract the journal name
                            sJournal = sReference.Substring(iPostCommaPeriodPosn + 1, iPostPostCommaPeriodPosn - iPostCommaPeriodPosn).Trim
                            sVolPartPages = sReference.Substring(iPostPostCommaPeriodPosn + 1).Trim.Trim(".")
                        End If

                    Else
                        'No journal
                        If iAppPosn > 0 Then
                            ' Without a usable period, the title runs from two characters past ")"
                            ' to two characters before the DOI or URL position, or to the end when
                            ' there is neither.
                            sTitle = sReference.Substring(iYearLastDigitPosn + 2, iAppPosn - iYearLastDigitPosn - 3).Trim
                        Else
                            sTitle = sReference.Substring(iYearLastDigitPosn + 2).Trim
                        End If
                    End If
                    ' Returns once the year is accepted, even if no title was found, so the later
                    ' layouts never replace a bracketed year.
                    Exit Sub
                End If
            Catch ex As Exception
                'Not an identifiable year.
            End Try
        End If

        'Can we find the year after the authors?
        'This is the most common structure in Scopus files and APA files.  Can also be present in class 3 APA files.
        iLastCommaPosn = sReference.LastIndexOf(",")
        ' Second layout, e.g. "Smith J. Web metrics. Scientometrics, 2019, 12: 45-67". Authors
        ' come before the first period and the title runs up to the second. The journal runs up to
        ' the second-last comma, the year sits between the last two commas and the pages follow the last
        ' comma.
        iPostPostCommaPeriodPosn = -1
        ' The second-last comma is searched only before the last one. With fewer than two commas
        ' iPostPostCommaPeriodPosn stays -1 and this layout is skipped. The reset above matters
        ' because the first layout may have left a value in it.
        If iLastCommaPosn > 0 Then
            iPostPostCommaPeriodPosn = sReference.LastIndexOf(",", iLastCommaPosn - 1)
        End If

        iPreCommaPeriodPosn = sReference.IndexOf(".")
        iPostCommaPeriodPosn = -1
        ' A second period is looked for only when the first one is neither at index 0 nor among
        ' the last two characters.
        If iPreCommaPeriodPosn > 0 AndAlso iPreCommaPeriodPosn < sReference.Length - 2 Then
            iPostCommaPeriodPosn = sReference.IndexOf(".", iPreCommaPeriodPosn + 1)
        End If
        If iPostPostCommaPeriodPosn > 0 AndAlso iPostCommaPeriodPosn > 0 Then
            ' The title must end before the second-last comma; otherwise that comma lies inside
            ' the authors or title, and this layout is not used.
            If iPostCommaPeriodPosn < iPostPostCommaPeriodPosn Then
                Try
                    sYearDigits = sReference.Substring(iPostPostCommaPeriodPosn + 1, iLastCommaPosn - iPostPostCommaPeriodPosn - 1).Trim
                    ' Only the first four characters are parsed, so "2019 May" between the commas
                    ' gives the year "2019".
                    If sYearDigits.Length > 4 Then
                        sYearDigits = sYearDigits.Substring(0, 4)
                    End If
                    iYear = Val(sYearDigits)
                    If iYear > 1900 AndAlso iYear < 2040 Then
                        ' Authors end at the first period, so an initial cuts them short: "Smith,
                        ' J. A." yields "Smith, J".
                        sYear = sYearDigits

                        'Extract the authors
                        sAuthors = sReference.Substring(0, iPreCommaPeriodPosn).Trim

                        'Extract the title
                        sTitle = sReference.Substring(iPreCommaPeriodPosn + 1, iPostCommaPeriodPosn - iPreCommaPeriodPosn).Trim

                        'Extract the journal name
                        sJournal = sReference.Substring(iPostCommaPeriodPosn + 1, iPostPostCommaPeriodPosn - iPostCommaPeriodPosn - 1).Trim

                        ' Periods at both ends of the pages are trimmed, so " 45-67." becomes
                        ' "45-67".
                        sVolPartPages = sReference.Substring(iLastCommaPosn + 1).Trim.Trim(".")
                        Exit Sub
                    End If

                Catch ex As Exception
                    'Not an identifiable year.
                End Try
            End If
        End If
        'Can we find the year in presence of a semicolon?
        'This is the most common structure in Scopus files and APA files.  Can also be present in class 3 APA files.


        iPreCommaPeriodPosn = sReference.IndexOf(".")
        ' Recomputed so this layout does not depend on how far the second layout got; the values
        ' match the earlier ones.
        iPostCommaPeriodPosn = -1
        If iPreCommaPeriodPosn > 0 AndAlso iPreCommaPeriodPosn < sReference.Length - 2 Then
            iPostCommaPeriodPosn = sReference.IndexOf(".", iPreCommaPeriodPosn + 1)
        End If

        ' Third layout, e.g. "Smith J. Web metrics. Scientometrics. 2019;12(3):45-67.". Authors
        ' come before the first period and the title runs to the second. iTitleEndPosn, despite
        ' its name, marks the journal's end: the third period or the first comma after the title,
        ' whichever comes first. Neither counts if it lies past the DOI/URL start.
        If iPostCommaPeriodPosn > 0 Then
            iTitleEndPosn = sReference.IndexOf(".", iPostCommaPeriodPosn + 1)
            If iAppPosn > 0 And iTitleEndPosn > iAppPosn Then
                iTitleEndPosn = -1
            End If

            iVenueEnd = sReference.IndexOf(",", iPostCommaPeriodPosn + 1)
            If iAppPosn > 0 And iVenueEnd > iAppPosn Then
                iVenueEnd = -1
            End If
            If iTitleEndPosn > 0 And iVenueEnd > 0 Then
                If iVenueEnd < iTitleEndPosn Then
                    iTitleEndPosn = iVenueEnd
                End If
            End If
        End If


        If iTitleEndPosn > 0 Then
            ' iSemicolonPosn is the ";" after the journal end, or, when there is none or it lies
            ' past the DOI/URL, the first comma after the title. It separates the year from volume
            ' and pages. The test reads "none OrElse (past the DOI/URL)" because And binds tighter
            ' than OrElse.
            iSemicolonPosn = sReference.IndexOf(";", iTitleEndPosn)
            If iSemicolonPosn < 0 OrElse iAppPosn > 0 And iSemicolonPosn > iAppPosn Then
                iSemicolonPosn = sReference.IndexOf(",", iPostCommaPeriodPosn + 1)
            End If


            If iSemicolonPosn > 0 Then
                ' The pages end at the next period after the separator, else at the DOI/URL start,
                ' else at the last character.
                iPostTitlePeriodPosn = sReference.IndexOf(".", iSemicolonPosn)
                If iPostTitlePeriodPosn < 0 Then
                    If iAppPosn > 0 Then
                        iPostTitlePeriodPosn = iAppPosn
                    Else
                        iPostTitlePeriodPosn = sReference.Length - 1
                    End If
                End If
            End If
        End If


        ' iSemicolonPosn and iTitleEndPosn start at 0 and are set only on the paths above, so when
        ' no journal end is found this block is skipped.
        If iSemicolonPosn > 0 Then
            Try
                ' The year slice runs from after the journal end through the separator. In the
                ' example " 2019;" trims to "2019;", and only its first four characters are
                ' parsed.
                sYearDigits = sReference.Substring(iTitleEndPosn + 1, iSemicolonPosn - iTitleEndPosn).Trim
                If sYearDigits.Length > 4 Then
                    sYearDigits = sYearDigits.Substring(0, 4)
                End If
                iYear = Val(sYearDigits)
                If iYear > 1900 AndAlso iYear < 2040 Then
                    ' Unlike the first two layouts, this one removes "et al" from the authors
                    ' directly and drops the title's closing period. The journal is the text
                    ' between the second period and the journal end, "Scientometrics" in the
                    ' example.
                    sYear = sYearDigits

                    'Extract the authors
                    sAuthors = sReference.Substring(0, iPreCommaPeriodPosn).Replace("et al", "").Trim

                    'Extract the title
                    sTitle = sReference.Substring(iPreCommaPeriodPosn + 1, iPostCommaPeriodPosn - iPreCommaPeriodPosn - 1).Trim

                    'Extract the journal name
                    sJournal = sReference.Substring(iPostCommaPeriodPosn + 1, iTitleEndPosn - iPostCommaPeriodPosn - 1).Trim
                    ' Pages must not run into the DOI or URL, so their end is pulled back to that
                    ' start.
                    If iAppPosn > 0 AndAlso iPostTitlePeriodPosn > 0 Then
                        If iPostTitlePeriodPosn > iAppPosn Then
                            iPostTitlePeriodPosn = iAppPosn
                        End If
                    End If

                    If iPostTitlePeriodPosn > 0 Then
                        ' The slice includes its end character, and the outer periods are then
                        ' trimmed, so "12(3):45-67." becomes "12(3):45-67".
                        sVolPartPages = sReference.Substring(iSemicolonPosn + 1, iPostTitlePeriodPosn - iSemicolonPosn).Trim.Trim(".")
                    Else
                        sVolPartPages = sReference.Substring(iSemicolonPosn + 1).Trim.Trim(".")
                    End If

                    Exit Sub
                End If

            Catch ex As Exception
                'Not an identifiable year.
            End Try
        End If

    End Sub
    Public Function s_ReferenceDOI(ByRef sReference As String, ByRef iDoiStart As Integer) As String
        Dim sDOIScope As String
        Dim iAppPosn As Integer

        iDoiStart = sReference.IndexOf("doi.org/")
        If iDoiStart > 0 Then
            iDoiStart = iDoiStart + 8
        Else
            iDoiStart = sReference.IndexOf("doi:")
            If iDoiStart > 0 Then
                iDoiStart = iDoiStart + 4
            End If
        End If

        If iDoiStart > 0 Then
            'A lot of authors seem to miss space between the DOI and the next section or append punctuation after 
            sDOIScope = sReference.Substring(iDoiStart).Trim
            ' Cutting at the first space keeps following words out of the DOI; with no space, the
            ' rest of the entry is taken.
            iAppPosn = sDOIScope.IndexOf(" ")
            If iAppPosn > 0 Then
                sDOIScope = sDOIScope.Substring(0, iAppPosn)
            End If
            iDoiStart = sReference.LastIndexOf(" ", iDoiStart)
            Return sDOIScope.Trim(".")
        End If

        iDoiStart = -1
        Return ""

    End Function

    Public Function s_ReferenceURL(ByRef sReference As String, ByRef iURLStart As Integer) As String
        Dim sURLScope As String
        Dim iAppPosn, iHTTPPosn As Integer

        iURLStart = sReference.IndexOf("://")


        If iURLStart > 0 Then
            'A lot of authors seem to miss space between the URL and the next section or append punctuation after 
            iAppPosn = sReference.IndexOf(" ", iURLStart)
            If iAppPosn < 0 Then
                iAppPosn = sReference.Length
            End If
            iHTTPPosn = sReference.LastIndexOf("http", iURLStart)
            If iHTTPPosn >= 0 Then
                iURLStart = iHTTPPosn
            Else
                ' With no "http" before it, the URL starts after the preceding space, or at index
                ' 0 when there is none, since -1 plus 1 gives 0.
                iURLStart = sReference.LastIndexOf(" ", iURLStart) + 1
            End If
            sURLScope = sReference.Substring(iURLStart, iAppPosn - iURLStart).Trim
            Return sURLScope.Trim(".")
        Else
            iURLStart = sReference.IndexOf("http:")
            If iURLStart > 0 Then
                iAppPosn = sReference.IndexOf(" ", iURLStart)
                If iAppPosn < 0 Then
                    iAppPosn = sReference.Length
                End If
                sURLScope = sReference.Substring(iURLStart, iAppPosn - iURLStart).Trim
                Return sURLScope.Replace("http:", "http://").Trim(".")
            End If
        End If


        iURLStart = -1
        Return ""

    End Function

    ''' <summary>
    ''' Writes the file name and the whole section, as returned by s_StripLfCrTab and trimmed, as
    ''' one row without splitting it into references.
    ''' </summary>
    Public Sub PrintPrintWholeReferenceSection(ByRef sFileName As String, ByRef sReferenceSectionPlainText As String, ByRef swOut As System.IO.StreamWriter)
        swOut.WriteLine(sFileName & vbTab & s_StripLfCrTab(sReferenceSectionPlainText).Trim)
    End Sub
    ''' <summary>
    ''' Creates or overwrites the output file as UTF-8 and writes a nine-column header; the per-page
    ''' row must keep the same column order. The writer is closed once the folder walk returns.
    ''' </summary>
    Public Sub WHOExtractPublicationMetadata(ByRef sRootFolder As String, ByRef sWhoSaveFileName As String)
        Dim swOut As StreamWriter
        swOut = New StreamWriter(sWhoSaveFileName, False, Encoding.UTF8)
        swOut.WriteLine("PDFURL" & Chr(9) & "Title" & Chr(9) & "Authors" & Chr(9) & "PublicationDate" & Chr(9) & "Publisher" & Chr(9) & "Language" & Chr(9) & "Keywords" & Chr(9) & "Subjects" & Chr(9) & "PageURL")
        WhoExtractInfo(sRootFolder, swOut)
        swOut.Close()
    End Sub
    ''' <summary>
    ''' Depth-first walk: each "*.htm" file in this folder is processed before any subfolder, and
    ''' each subfolder is walked fully before the next. All of them write to the same writer.
    ''' </summary>
    Private Sub WhoExtractInfo(ByRef sFolder As String, ByRef swWhoOut As System.IO.StreamWriter)
        Dim sHTMLFile, sSubfolder As String
        Dim sHTMLFiles() As String
        Dim sSubfolders() As String

        sHTMLFiles = Directory.GetFiles(sFolder, "*.htm")
        For Each sHTMLFile In sHTMLFiles
            ExtractWhoInfoFromSocSciBotSavedPage(sHTMLFile, swWhoOut)
        Next

        sSubfolders = Directory.GetDirectories(sFolder)
        For Each sSubfolder In sSubfolders
            WhoExtractInfo(sSubfolder, swWhoOut)
        Next
    End Sub
    Private Sub ExtractWhoInfoFromSocSciBotSavedPage(ByRef sHTMLFile As String, ByRef swWhoOut As System.IO.StreamWriter)
        ' A Static local keeps its value across calls, so this count covers every page read since
        ' the program started and is never reset here.
        Static siStaticCount As Integer
        Dim srInput As StreamReader
        Dim sHTMLInput As String

        siStaticCount = siStaticCount + 1

        ' The whole page is read into memory, and the reader is closed before parsing starts.
        srInput = New StreamReader(sHTMLFile)
        sHTMLInput = srInput.ReadToEnd
        srInput.Close()
        ExtractWhoInfoAspectsFromSocSciBotSavedPage(sHTMLInput, swWhoOut)
    End Sub
    ''' <summary>
    ''' sHTMLFile holds page text here, not a path. The page address is the text from the first
    ''' "http" to the next carriage return. A page with no "http", or no carriage return after it,
    ''' produces no row.
    ''' </summary>
    Private Sub ExtractWhoInfoAspectsFromSocSciBotSavedPage(ByRef sHTMLFile As String, ByRef swWhoOut As System.IO.StreamWriter)
        Dim iPosn, iAfterPosn As Integer
        Dim sURL, sDOI, sTitle, sAuthors, sPublicationDate, sPublisher, sLanguage, sKeywords, sSubjects As String

        iPosn = sHTMLFile.IndexOf("http")
        If iPosn < 0 Then
            'what has been saved is not a proper html file
            Exit Sub
        End If


        'First extract the URL
        iAfterPosn = iPosn
        iPosn = sHTMLFile.IndexOf(vbCr, iAfterPosn)
        If iPosn < 0 Then
            Exit Sub
        End If
        sURL = sHTMLFile.Substring(iAfterPosn, iPosn - iAfterPosn)

        iAfterPosn = iPosn

        ' The citation_pdf_url value fills the first header column, PDFURL, while sURL, the page
        ' address, goes in the last.
        sDOI = s_StripLfCrTab(s_TextInMiddle(sHTMLFile, "<meta name=""citation_pdf_url"" content=""", """"))
        sTitle = s_StripLfCrTab(s_TextInMiddle(sHTMLFile, "<meta name=""citation_title"" content=""", """")).Trim
        sKeywords = s_StripLfCrTab(s_TextInMiddle(sHTMLFile, "<meta name=""citation_keywords"" content=""", """")).Trim
        sLanguage = s_StripLfCrTab(s_TextInMiddle(sHTMLFile, "<meta name=""citation_language"" content=""", """")).Trim
        sPublicationDate = s_StripLfCrTab(s_TextInMiddle(sHTMLFile, "<meta name=""citation_date"" content=""", """")).Trim
        sPublisher = s_StripLfCrTab(s_TextInMiddle(sHTMLFile, "<meta name=""citation_publisher"" content=""", """")).Trim
        ' Author and subject tags use s_TextInMiddleMultiple with "; " as the last argument, since
        ' a page can carry one such tag per author or subject. These two values are not passed
        ' through s_StripLfCrTab or trimmed.
        sAuthors = s_TextInMiddleMultiple(sHTMLFile, "<meta name=""citation_author"" content=""", """", "; ")
        sSubjects = s_TextInMiddleMultiple(sHTMLFile, "<meta name=""DC.subject"" content=""", """", "; ")

        swWhoOut.WriteLine(sDOI & vbTab & sTitle & vbTab & sAuthors & vbTab & sPublicationDate & vbTab & sPublisher & vbTab & sLanguage & vbTab & sKeywords & vbTab & sSubjects & vbTab & sURL)

    End Sub
    ''' <summary>
    ''' Writes one page address per line, with no header, for each saved .htm page in the folder
    ''' tree.
    ''' </summary>
    Public Sub ListSavedSocSciBotPageURLs(ByRef sRootFolder As String, ByRef sSaveFileName As String)
        Dim swOut As StreamWriter
        swOut = New StreamWriter(sSaveFileName, False, Encoding.UTF8)

        SocSciBotExtractPageURLs(sRootFolder, swOut)
        swOut.Close()

    End Sub
    ''' <summary>
    ''' Same depth-first order as the metadata walker: this folder's files first, then each
    ''' subfolder in turn.
    ''' </summary>
    Private Sub SocSciBotExtractPageURLs(ByRef sFolder As String, ByRef swOut As System.IO.StreamWriter)
        Dim sHTMLFile, sSubfolder As String
        Dim sHTMLFiles() As String
        Dim sSubfolders() As String

        sHTMLFiles = Directory.GetFiles(sFolder, "*.htm")
        For Each sHTMLFile In sHTMLFiles
            ExtractURLFromSocSciBotSavedPage(sHTMLFile, swOut)
        Next

        sSubfolders = Directory.GetDirectories(sFolder)
        For Each sSubfolder In sSubfolders
            SocSciBotExtractPageURLs(sSubfolder, swOut)
        Next
    End Sub
    Private Sub ExtractURLFromSocSciBotSavedPage(ByRef sHTMLFile As String, ByRef swOut As System.IO.StreamWriter)
        Static siStaticCount As Integer
        Dim srInput As StreamReader
        Dim sHTMLInput As String
        Dim iPosn, iAfterPosn As Integer

        siStaticCount = siStaticCount + 1

        srInput = New StreamReader(sHTMLFile)
        sHTMLInput = srInput.ReadToEnd
        srInput.Close()


        iPosn = sHTMLInput.IndexOf("http")
        If iPosn < 0 Then
            'what has been saved is not a proper html file
            Exit Sub
        End If


        'First extract the URL
        iAfterPosn = iPosn
        ' Same address rule as the metadata extractor; the line is written exactly as found,
        ' without trimming.
        iPosn = sHTMLInput.IndexOf(vbCr, iAfterPosn)
        If iPosn < 0 Then
            Exit Sub
        End If
        swOut.WriteLine(sHTMLInput.Substring(iAfterPosn, iPosn - iAfterPosn))

    End Sub
    ''' <summary>
    ''' This overload takes a file name. The call below passes a StreamWriter, which selects the
    ''' private overload that walks the folders. The sixteen header columns must stay in step with
    ''' the row written for each page.
    ''' </summary>
    Public Sub DataDryadExtractInfo(ByRef sRootFolder As String, ByRef sDataDryadSaveFileName As String)
        Dim swOut As StreamWriter
        swOut = New StreamWriter(sDataDryadSaveFileName, False, Encoding.UTF8)
        swOut.WriteLine("URL" & Chr(9) & "Title" & Chr(9) & "PublicationCitation" & Chr(9) & "PublicationCitationDoi" & Chr(9) & "DataCitation" & Chr(9) & "DataCitationDoi" & Chr(9) & "Doi" & Chr(9) & "PageViews" & Chr(9) & "Keywords" & Chr(9) & "Date" & Chr(9) & "ScientificNames" & Chr(9) & "TemporalCoverage" & Chr(9) & "Abstract" & Chr(9) & "FileCount" & Chr(9) & "MaxDownloads" & Chr(9) & "TotalDownloads")
        DataDryadExtractInfo(sRootFolder, swOut)
        swOut.Close()

    End Sub
    ''' <summary>
    ''' Same depth-first order as the other walkers, recursing through this overload.
    ''' </summary>
    Private Sub DataDryadExtractInfo(ByRef sFolder As String, ByRef swDataDryadOut As System.IO.StreamWriter)
        Dim sHTMLFile, sSubfolder As String
        Dim sHTMLFiles() As String
        Dim sSubfolders() As String

        sHTMLFiles = Directory.GetFiles(sFolder, "*.htm")
        For Each sHTMLFile In sHTMLFiles
            ExtractDataDryadInfoFromSocSciBotSavedPage(sHTMLFile, swDataDryadOut)
        Next

        sSubfolders = Directory.GetDirectories(sFolder)
        For Each sSubfolder In sSubfolders
            DataDryadExtractInfo(sSubfolder, swDataDryadOut)
        Next
    End Sub
    Private Sub ExtractDataDryadInfoFromSocSciBotSavedPage(ByRef sHTMLFile As String, ByRef swDataDryadOut As System.IO.StreamWriter)
        Static siStaticCount As Integer
        Dim srInput As StreamReader
        Dim sHTMLInput As String

        siStaticCount = siStaticCount + 1

        srInput = New StreamReader(sHTMLFile)
        sHTMLInput = srInput.ReadToEnd
        srInput.Close()
        ExtractDataDryadInfoAspectsFromSocSciBotSavedPage(sHTMLInput, swDataDryadOut)
    End Sub
    ''' <summary>
    ''' Writes one row per saved package page: address, title, two citations with their links, table
    ''' fields, and download figures gathered over the page's file tables.
    ''' </summary>
    Private Sub ExtractDataDryadInfoAspectsFromSocSciBotSavedPage(ByRef sHTMLFile As String, ByRef swDataDryadOut As System.IO.StreamWriter)
        Dim iPosn, iAfterPosn, iPublishAfterPosn, iLastPosn, iEndPosn, iFileCount, iMaxDownloads, iTotalDownloads, iDownloads As Integer
        Dim bLast As Boolean = False
        Dim sURL, sTitle, sPublicationCitation, sPublicationCitationDoi, sDataCitation, sDataCitationDoi, sDoi, sPageViews As String
        Dim sKeywords, sDate, sScientificNames, sTemporalCoverage, sAbstract, sDownloads As String
        Dim sCitationBlock As String

        iPosn = sHTMLFile.IndexOf("http")
        If iPosn < 0 Then
            'what has been saved is not a proper html file
            Exit Sub
        End If


        'First extract the URL, which for Data Dryad is the persistent URL/DOI
        iAfterPosn = iPosn
        iPosn = sHTMLFile.IndexOf(vbCr, iAfterPosn)
        If iPosn < 0 Then
            Exit Sub
        End If
        sURL = sHTMLFile.Substring(iAfterPosn, iPosn - iAfterPosn)

        'Then extract the title
        iAfterPosn = iPosn

        ' The title comes from the text s_TextInMiddle returns for the "<title>" and "</title>"
        ' markers.
        sTitle = s_StripLfCrTab(s_TextInMiddle(sHTMLFile, "<title>", "</title>"))

        ' The citation block starts seven characters into the phrase and ends at the next
        ' "</div>". The citation is read from the citation-sample div up to the first "<a", and
        ' the link is the first href value in the block.
        iPosn = sHTMLFile.IndexOf("cite the original publication:", iAfterPosn)
        If iPosn > 0 Then
            iPublishAfterPosn = iPosn + 7
            iEndPosn = sHTMLFile.IndexOf("</div>", iPublishAfterPosn)
            If iEndPosn > 0 Then
                sCitationBlock = sHTMLFile.Substring(iPublishAfterPosn, iEndPosn - iPublishAfterPosn)
                sPublicationCitation = s_StripLfCrTab(s_TextInMiddle(sCitationBlock, "<div class=""citation-sample"">", "<a"))
                ' When s_TextInMiddle returns an empty string, the citation becomes the block text
                ' from character 17 onward, but only if the div marker sits after the block's
                ' first character. No link is recorded in that case.
                If sPublicationCitation = "" Then
                    iPosn = sCitationBlock.IndexOf("<div class=""citation-sample"">")
                    If iPosn > 0 Then
                        sPublicationCitation = s_StripLfCrTab(sCitationBlock.Substring(17))
                    End If
                Else
                    sPublicationCitationDoi = s_StripLfCrTab(s_TextInMiddle(sCitationBlock, "href=""", """>"))
                End If
            End If
        End If
        ' The search starts one past iPosn. That is the publication phrase's position when the
        ' phrase was found and its citation had text, and -1, meaning the whole page, when the
        ' phrase is missing.
        iPosn = sHTMLFile.IndexOf("cite the Dryad data package:", iPosn + 1)
        If iPosn > 0 Then
            iPublishAfterPosn = iPosn + 7
            iEndPosn = sHTMLFile.IndexOf("</div>", iPublishAfterPosn)
            If iEndPosn > 0 Then
                sCitationBlock = sHTMLFile.Substring(iPublishAfterPosn, iEndPosn - iPublishAfterPosn)
                sDataCitation = s_StripLfCrTab(s_TextInMiddle(sCitationBlock, "<div class=""citation-sample"">", "<a"))
                If sDataCitation = "" Then
                    iPosn = sCitationBlock.IndexOf("<div class=""citation-sample"">")
                    If iPosn > 0 Then
                        sDataCitation = s_StripLfCrTab(sCitationBlock.Substring(17))
                    End If
                Else
                    sDataCitationDoi = s_StripLfCrTab(s_TextInMiddle(sCitationBlock, "href=""", """>"))
                End If
            End If
        End If

        ' Table values are read between a row's "<th>" label and an end marker, with "<td>"
        ' removed. For the DOI the end marker is the next "<tr>" rather than "</td>".
        sDoi = s_StripLfCrTab(s_TextInMiddle(sHTMLFile, "<th>DOI</th>", "<tr>").Replace("<td>", "")).Trim
        sPageViews = s_StripLfCrTab(s_TextInMiddle(sHTMLFile, "<th>Pageviews</th>", "</td>").Replace("<td>", "")).Trim
        ' Keywords can contain markup, so they also pass through the shared s_StripTagsFromHTML
        ' routine.
        sKeywords = s_StripLfCrTab(WoSandScopus.s_StripTagsFromHTML(s_TextInMiddle(sHTMLFile, "<th>Keywords</th>", "</td>").Replace("<td>", ""))).Trim
        sDate = s_StripLfCrTab(s_TextInMiddle(sHTMLFile, "<th>Date Published</th>", "</td>").Replace("<td>", "")).Trim
        sScientificNames = s_StripLfCrTab(s_StripLfCrTab(s_TextInMiddle(sHTMLFile, "<th>Scientific Names</th>", "</td>").Replace("<td>", ""))).Trim
        sTemporalCoverage = s_StripLfCrTab(s_TextInMiddle(sHTMLFile, "<th>Temporal Coverage</th>", "</td>").Replace("<td>", "")).Trim
        sAbstract = s_StripLfCrTab(s_TextInMiddle(sHTMLFile, "<b>Abstract</b>", "</td>").Replace("<br />", "")).Trim

        iFileCount = 0
        iMaxDownloads = 0
        iTotalDownloads = 0
        ' Each file in the package has a table that starts with this marker. The loop counts the
        ' tables and reads each one's "Downloaded … times" value, searching from that table's
        ' start. With no table, all three figures stay 0.
        iLastPosn = sHTMLFile.IndexOf("<table class=""package-file-description"">")
        Do While iLastPosn > 0
            ' The marker is longer than 20 characters, so searching from 20 past its start cannot
            ' find the same table again.
            iPosn = sHTMLFile.IndexOf("<table class=""package-file-description"">", iLastPosn + 20)
            If iPosn < 0 Then
                bLast = True
                iPosn = sHTMLFile.IndexOf("When using this data, please cite", iLastPosn + 20)
                If iPosn < 0 Then
                    iPosn = sHTMLFile.Length - 1
                End If
            End If

            'Crude parsing
            sDownloads = s_StripLfCrTab(s_TextInMiddle(sHTMLFile, "<th>Downloaded</th>", " times</td>", iLastPosn).Replace("<td>", "")).Trim

            Try

                ' Val reads the leading number, so the text "<td>42" becomes "42" and gives 42.
                ' Tables with 5, 12 and 0 downloads give FileCount 3, MaxDownloads 12 and
                ' TotalDownloads 17.
                iDownloads = Val(sDownloads)
            Catch ex As Exception
                'NOP
            End Try

            If iDownloads > iMaxDownloads Then
                iMaxDownloads = iDownloads
            End If
            iFileCount = iFileCount + 1
            iTotalDownloads = iTotalDownloads + iDownloads

            ' The last table is counted before the loop exits, so the figures cover every table
            ' found.
            If bLast Then
                Exit Do
            End If

            iLastPosn = iPosn
        Loop

        ' Columns follow the sixteen-column header order, with the three counters written as
        ' numbers.
        swDataDryadOut.WriteLine(sURL & vbTab & sTitle & vbTab & sPublicationCitation & vbTab & sPublicationCitationDoi & vbTab & sDataCitation & vbTab & sDataCitationDoi & vbTab & sDoi & vbTab & sPageViews & vbTab & sKeywords & vbTab & sDate & vbTab & sScientificNames & vbTab & sTemporalCoverage & vbTab & sAbstract & vbTab & iFileCount & vbTab & iMaxDownloads & vbTab & iTotalDownloads)
    End Sub

    ''' <summary>
    ''' Creates or overwrites both UTF-8 output files and writes their sixteen- and eleven-column
    ''' headers. It then hands both writers to the four-argument overload, which fills them, and
    ''' closes both after it returns.
    ''' </summary>
    Public Sub ExtractAcademiaUserProfileInfo(ByRef sRootFolder As String, ByRef sAuthorSaveFileName As String, ByRef sPublicationSaveFileName As String, ByRef frmSearch As Search)

        Dim swAuthorOut, swPublicationOut As StreamWriter

        swAuthorOut = New StreamWriter(sAuthorSaveFileName, False, Encoding.UTF8)
        swPublicationOut = New StreamWriter(sPublicationSaveFileName, False, Encoding.UTF8)
        swAuthorOut.WriteLine("URL" & Chr(9) & "Name" & Chr(9) & "University" & Chr(9) & "Department" & Chr(9) & "Status" & Chr(9) & "Email" & Chr(9) & "About" & Chr(9) & "ResearchInterests" & Chr(9) & "Advisors" & Chr(9) & "Books" & Chr(9) & "Papers" & Chr(9) & "Talks" & Chr(9) & "Questions & Answers" & Chr(9) & "Posts" & Chr(9) & "ProfileAndDocumentViewsURL" & Chr(9) & "Followers URL [Cannot automatically download]")
        swPublicationOut.WriteLine("AuthorURL" & Chr(9) & "Type" & Chr(9) & "ID" & Chr(9) & "Title" & Chr(9) & "Author" & Chr(9) & "Publisher" & Chr(9) & "PublicationDate" & Chr(9) & "PublicationName" & Chr(9) & "Download" & Chr(9) & "MoreInfo" & Chr(9) & "ResearchInterests")
        ExtractAcademiaUserProfileInfo(sRootFolder, swAuthorOut, swPublicationOut, frmSearch)
        swAuthorOut.Close()
        swPublicationOut.Close()

    End Sub
    ''' <summary>
    ''' Deletes the file with exactly this name from the root folder and from every folder beneath
    ''' it, depth first, building the path with "\" as separator. For a folder with no subfolders
    ''' UBound gives -1, so the loop body does not run. File.Delete removes files permanently.
    ''' </summary>
    Public Sub DeleteFilesWithNameInFolderAndSubfolders(ByRef sRootFolder As String, ByRef sFilenameToDelete As String, ByRef frmSearch As Search)
        Dim asSubfolders() As String
        Dim iFolder As Integer
        Dim sFilename As String = sRootFolder + "\" + sFilenameToDelete

        If File.Exists(sFilename) Then
            File.Delete(sFilename)
        End If

        asSubfolders = System.IO.Directory.GetDirectories(sRootFolder, "*.*")
        For iFolder = 0 To UBound(asSubfolders)
            DeleteFilesWithNameInFolderAndSubfolders(asSubfolders(iFolder), sFilenameToDelete, frmSearch)
        Next iFolder
    End Sub
    ''' <summary>
    ''' Opens the UTF-8 output, writes the five-column header, passes the writer to the
    ''' three-argument overload and closes it afterwards.
    ''' </summary>
    Public Sub ExtractAcademiaInstitutionalProfileInfo(ByRef sRootFolder As String, ByRef sInstitutionsSaveFileName As String, ByRef frmSearch As Search)

        Dim swInstitutionOut As StreamWriter

        swInstitutionOut = New StreamWriter(sInstitutionsSaveFileName, False, Encoding.UTF8)
        swInstitutionOut.WriteLine("URL" & Chr(9) & "Institution" & Chr(9) & "People" & Chr(9) & "Documents" & Chr(9) & "Departments")
        ExtractAcademiaInstitutionalProfileInfo(sRootFolder, swInstitutionOut, frmSearch)
        swInstitutionOut.Close()
    End Sub
    ''' <summary>
    ''' Creates the result file plus a companion file whose name adds ".json.txt", and passes both
    ''' to every ExtractDataCiteDatasetsFromAPI call. IDs separated by "|" get one call each.
    ''' </summary>
    Public Sub DataCiteListResources(ByRef sDataCenterID As String, ByRef sMemberID As String, ByRef sDataCiteSaveFileName As String, ByRef frmSearch As Search)

        Dim swDataCiteOut, swDataCiteDebugOut As StreamWriter
        Dim sSplitsOrNothing() As String
        Dim iSplitOrNothing As Integer


        swDataCiteOut = New StreamWriter(sDataCiteSaveFileName, False, Encoding.UTF8)
        swDataCiteDebugOut = New StreamWriter(sDataCiteSaveFileName + ".json.txt", False, Encoding.UTF8)
        WriteDataCiteDataDetsInfoHeader(swDataCiteOut)
        ' The parameter is ByRef, so the trimmed ID also replaces the caller's variable.
        sDataCenterID = sDataCenterID.Trim
        ' A data-center list takes precedence: when both IDs contain "|", only the data centers
        ' are fetched. A "|" at index 0 does not make a list. "a | b ||c" gives calls for "a", "b"
        ' and "c", skips the empty part and passes the member ID as "".
        If sDataCenterID.IndexOf("|") > 0 Then
            sSplitsOrNothing = sDataCenterID.Split("|")
            For iSplitOrNothing = 0 To UBound(sSplitsOrNothing)
                sSplitsOrNothing(iSplitOrNothing) = sSplitsOrNothing(iSplitOrNothing).Trim
                If sSplitsOrNothing(iSplitOrNothing) <> "" Then
                    ExtractDataCiteDatasetsFromAPI(sSplitsOrNothing(iSplitOrNothing), "", swDataCiteOut, swDataCiteDebugOut, frmSearch)
                End If
            Next iSplitOrNothing
        ElseIf sMemberID.IndexOf("|") > 0 Then
            sSplitsOrNothing = sMemberID.Split("|")
            For iSplitOrNothing = 0 To UBound(sSplitsOrNothing)
                sSplitsOrNothing(iSplitOrNothing) = sSplitsOrNothing(iSplitOrNothing).Trim
                If sSplitsOrNothing(iSplitOrNothing) <> "" Then
                    ExtractDataCiteDatasetsFromAPI("", sSplitsOrNothing(iSplitOrNothing), swDataCiteOut, swDataCiteDebugOut, frmSearch)
                End If
            Next iSplitOrNothing
        Else
            ' A single call with both IDs as given; the member ID is not trimmed.
            ExtractDataCiteDatasetsFromAPI(sDataCenterID, sMemberID, swDataCiteOut, swDataCiteDebugOut, frmSearch)
        End If

        ' Both files are closed only after every call, so they hold the results for all the IDs.
        swDataCiteOut.Close()
        swDataCiteDebugOut.Close()
    End Sub

End Module
