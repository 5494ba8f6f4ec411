' Pulls email addresses out of search-result page text, filters them and returns each address only
' once per scan; it also compares the URL sets of several long results files, query by query.
' s_ExtractEmailFromPage and s_ExtractEmailAndCountryFromPage find an '@', widen the match left
' and right over address characters, and pass the candidate to s_CleanEmail. s_CleanEmail strips
' encoded characters, checks the last domain label, rejects image names and many role or
' placeholder mailboxes, and records accepted addresses in static arrays that persist between
' calls until it is called with bNewScan True. LongResultsCompareOverlapsAndOrder loads every file
' through LoadLongResultsURLsAndQueries into shared 1-based arrays. It then calls
' CalculateQueryOverlaps twice per query, once for all URLs and once for the top 10, and writes
' pairwise overlap counts and per-URL presence tables. The remaining helpers test characters
' around a matched term.
Option Strict Off
Option Explicit On

Imports System.IO

Partial Module ResultsFilesProcessing

#Region "Methods to find emails in confirmed results during iterative scan"

    '**************************************************************************************************************************
    ' This function extracts, from the text of the search results page text, the next email address, starting at the position 
    ' whose value is at least as great as iStartPos, and ending when an email address is found or when the end of 
    ' the text is reached.  After it returns to the calling function, iStartPos equals the position after the email adddress 
    ' that was found. The function returns this email address. (Or, if no email address is found, iStartPos equals sText.length
    ' after the function returns to the calling function, and the function returns a zero length string.)
    '********************************************************************************************************
    Public Function s_ExtractEmailFromPage(ByRef sText As String, _
                                           ByVal bIsHTML As Boolean, _
                                           ByRef iStartPos As Integer) As String

        ' i holds the '@' position, i0 the first excluded character to its left, and i1 the first
        ' excluded character to its right.
        Dim i, i0, i1 As Integer
        Dim c As String
        Dim sEmail As String

        ' Text shorter than 15 characters returns "" and leaves iStartPos unchanged.
        If sText Is Nothing OrElse sText.Length < 15 Then Return ""

        ' On the first call for HTML, scanning starts 100 characters past the "</DOCHDR>" marker,
        ' or at 100 if the marker is absent; for example, a marker at 40 gives a start of 140.
        If bIsHTML AndAlso iStartPos = 0 Then
            iStartPos = sText.IndexOf("</DOCHDR>")
            If iStartPos < 0 Then
                iStartPos = 100
            Else
                iStartPos += 100
            End If
            If iStartPos >= sText.Length Then
                Return ""
            End If
        End If
        ' A first call on plain text, or any non-positive start, begins at 5.
        If iStartPos <= 0 Then iStartPos = 5
        ' The last 10 characters are never scanned, neither as an '@' nor as part of the
        ' right-hand extension.
        Dim iEnd As Integer = sText.Length - 10

        If iStartPos > iEnd Then Return ""

        i = sText.IndexOf("@", iStartPos + 1)
        ' IndexOf returns -1 when no '@' remains, which ends the loop; an '@' exactly at iStartPos
        ' is skipped, not taken as the end of the page.
        Do While i > iStartPos And i < iEnd
            ' Walks left over letters, digits, '.', '_' and '-', stopping at any other character,
            ' at another '@', or at iStartPos.
            i0 = i - 1
            Do While i0 > iStartPos
                c = sText.Substring(i0, 1)
                If (c <> "."c AndAlso (c < "a"c OrElse c > "z"c) _
                    AndAlso (c < "A"c OrElse c > "Z"c) _
                    AndAlso (c < "0"c OrElse c > "9"c) _
                    AndAlso c <> "_"c AndAlso c <> "-"c) _
                    OrElse c = "@"c Then
                    Exit Do
                Else
                    i0 -= 1
                End If
            Loop

            i1 = i + 1
            Do While i1 < iEnd
                c = sText.Substring(i1, 1)
                If (c <> "."c AndAlso (c < "a"c OrElse c > "z"c) _
                AndAlso (c < "A"c OrElse c > "Z"c) _
                AndAlso (c < "0"c OrElse c > "9"c) _
                AndAlso c <> "_"c AndAlso c <> "-"c AndAlso c <> "@"c) _
                OrElse c = "%"c Then
                    Exit Do
                Else
                    i1 += 1
                End If
            Loop

            ' Requires at least one character before the '@', at least three after it, and fewer
            ' than 149 in all; with '@' at 105, i0 at 101 and i1 at 111, the candidate is the 9
            ' characters starting at 102.
            If i - i0 > 1 AndAlso i1 - i > 3 AndAlso i1 - i0 < 150 Then
                sEmail = s_CleanEmail(sText.Substring(i0 + 1, i1 - i0 - 1))
                If sEmail <> "" Then
                    ' On success the next call resumes just after this address.
                    iStartPos = i1
                    Return sEmail
                End If
            End If

            ' After a rejected candidate the search restarts at i + 3, so an '@' one or two places
            ' further on is not considered.
            i = sText.IndexOf("@", i + 3)
        Loop
        ' Setting the start to the text length tells a caller that loops on iStartPos that the
        ' page is exhausted.
        iStartPos = sText.Length
        Return ""

    End Function

    ''' <summary>
    ''' Returns the first accepted address on the page, followed by a tab and a country name when
    ''' end markers are given. Both sEndMarker and sCountry are read from index 1. The earliest end
    ''' marker found after position 0 limits the country search, and the first country in array
    ''' order found before that limit is taken. If no country is found, only a tab is returned and
    ''' no email is searched for. With no end markers, the email is returned alone.
    ''' </summary>
    Public Function s_ExtractEmailAndCountryFromPage(ByRef sText As String, _
                                                     ByRef sEndMarker As String(), _
                                                     ByVal iEndMarkerCount As Integer, _
                                                     ByRef sCountry As String(), _
                                                     ByRef iCountryCount As Integer, _
                                                     ByVal bIsHTML As Boolean) As String

        Dim i0, i, i1, iEnd, iStartPos, iEndPos, j, k As Integer
        Dim c, sEmail, sCountryName As String

        sCountryName = ""
        ' Unlike s_ExtractEmailFromPage, this always scans from a fixed start and does not look
        ' for the header marker.
        If bIsHTML Then iStartPos = 100 Else iStartPos = 5
        iEnd = sText.Length - 10

        If iEndMarkerCount > 0 Then
            iEndPos = iEnd
            For j = 1 To iEndMarkerCount
                k = sText.IndexOf(sEndMarker(j))
                If k > 0 AndAlso k < iEndPos Then iEndPos = k
            Next
            For j = 1 To iCountryCount
                k = sText.IndexOf(sCountry(j))
                If k > 0 AndAlso k < iEndPos Then
                    sCountryName = vbTab & sCountry(j)
                    Exit For
                End If
            Next
            If sCountryName = "" Then Return vbTab
        End If

        ' Math.Min keeps the IndexOf start within the text. Here i0 is the '@', i1 the left
        ' boundary and i the right boundary, the reverse of the names in s_ExtractEmailFromPage.
        i0 = sText.IndexOf("@", Math.Min(iStartPos + 1, sText.Length))
        Do While i0 > iStartPos And i0 < iEnd
            i1 = i0 - 1
            Do While i1 > iStartPos
                c = sText.Substring(i1, 1)
                If (c <> "."c AndAlso (c < "a"c OrElse c > "z"c) _
                    AndAlso (c < "A"c OrElse c > "Z"c) _
                    AndAlso (c < "0"c OrElse c > "9"c) _
                    AndAlso c <> "_"c AndAlso c <> "-"c) _
                    OrElse c = "@"c Then
                    Exit Do
                Else
                    i1 -= 1
                End If
            Loop

            i = i0 + 1
            Do While i < iEnd
                c = sText.Substring(i, 1)
                If (c <> "."c AndAlso (c < "a"c OrElse c > "z"c) _
                AndAlso (c < "A"c OrElse c > "Z"c) _
                AndAlso (c < "0"c OrElse c > "9"c) _
                AndAlso c <> "_"c AndAlso c <> "-"c AndAlso c <> "@"c) _
                OrElse c = "%"c Then
                    Exit Do
                Else
                    i += 1
                End If
            Loop

            ' Same length tests as in s_ExtractEmailFromPage.
            If i0 - i1 > 1 AndAlso i - i0 > 3 AndAlso i - i1 < 150 Then
                sEmail = s_CleanEmail(sText.Substring(i1 + 1, i - i1 - 1))
                ' Only the first accepted address is returned; the rest of the page is not
                ' examined.
                If sEmail <> "" Then Return sEmail & sCountryName
            End If

            i0 = sText.IndexOf("@", i0 + 3)
        Loop
        ' When no address is accepted the result is "", even if a country was found, because the
        ' country is only ever appended to an email.
        Return ""

    End Function


    ''' <summary>
    ''' Returns the cleaned address, or "" if it is malformed, filtered out, or already recorded in
    ''' this scan. The static arrays start with 1,000,001 slots and are shared by every call in the
    ''' process. bNewScan only resets the count, so earlier entries stay in the arrays but are no
    ''' longer counted.
    ''' </summary>
    Public Function s_CleanEmail(ByVal sEmail As String, Optional ByVal bNewScan As Boolean = False) As String

        Const iMaxEmails As Integer = 1000000
        ' iMaxQueries is static, so a capacity doubled in one call carries over to later calls.
        Static iMaxQueries As Integer = iMaxEmails
        Static sLCEmailAddresses(iMaxQueries) As String
        Static iEmailQueryIDs(iMaxQueries) As Integer
        Static iEmailTrieMatch(iMaxQueries) As Integer
        Static iQueryCount As Integer

        Dim i, j, k, iPrevCount As Integer
        Dim sBigrams, sLCEmail As String

        ' A new scan forgets the addresses found by earlier jobs.
        If bNewScan Then iQueryCount = 0
        ' Encoded spaces and quotes and double hyphens are removed only when they occur after
        ' position 0.
        If sEmail.IndexOf("%20") > 0 Then sEmail = sEmail.Replace("%20", "")
        If sEmail.IndexOf("%22") > 0 Then sEmail = sEmail.Replace("%22", "")
        If sEmail.IndexOf("--") > 0 Then sEmail = sEmail.Replace("--", "")
        i = sEmail.IndexOf("@")
        ' An address needs at least one character before the '@'.
        If i < 1 Then Return ""
        ' Anything from the first '%' after the '@' onward is cut off.
        j = sEmail.IndexOf("%", i)
        If j > 0 Then sEmail = sEmail.Substring(0, j)

        sEmail = sEmail.Trim("."c)
        j = sEmail.LastIndexOf("%")
        If j >= 0 Then
            If j < sEmail.Length - 4 Then
                sEmail = sEmail.Substring(j + 3)
            Else
                Return ""
            End If
        End If
        ' The position is found again because the text may have been shortened.
        i = sEmail.IndexOf("@")

        '********************************************************
        ' Limit the end of the email domain name (.aaa, .com, 
        ' .info, etc.) to 2-4 alphabetical characters.
        '********************************************************
        k = sEmail.LastIndexOf(".")
        ' The last dot must come after the '@'; this also rejects a candidate with no dot.
        If k < i Then Return ""
        sBigrams = sEmail.Substring(k + 1)
        ' The final label must have 2 to 4 letters; for example, "x.museum" fails on length and
        ' "x.c0m" fails the letter test.
        If sBigrams.Length = 1 OrElse sBigrams.Length > 4 Then Return ""
        If Not b_AllCharsAlphabetic(sBigrams) Then Return ""
        ' Trimming leading dots can move the '@' to position 0, so this check is repeated.
        i = sEmail.IndexOf("@")
        If i < 1 Then Return ""
        ' Removing "@." leaves the '@' where it was, so i is still valid for the checks below.
        If sEmail.IndexOf("@.") > 0 Then sEmail = sEmail.Replace("@.", "@")
        ' Candidates for which s_FileNameExtension gives an image extension are rejected,
        ' including "jpeg", which passes the 2 to 4 letter test.
        Select Case s_FileNameExtension(sEmail)
            Case "png", "jpg", "jpeg", "gif"
                Return ""
        End Select

        '**********************************************
        ' Exclude duplicate and triplicate email address
        ' and many non-official email addresses.
        '**********************************************
        sLCEmail = sEmail.ToLower
        If sEmail.IndexOf(".", i + 1) > 0 AndAlso _
            sLCEmail.IndexOf("..") < 0 AndAlso _
            sLCEmail.IndexOf("admin@") < 0 AndAlso _
            sLCEmail.IndexOf("admission") < 0 AndAlso _
            sLCEmail.IndexOf("academica@") < 0 AndAlso _
            sLCEmail.IndexOf("accounts@") < 0 AndAlso _
            sLCEmail.IndexOf("administrador@") < 0 AndAlso _
            sLCEmail.IndexOf("administracion@") < 0 AndAlso _
            sLCEmail.IndexOf("admisiones@") < 0 AndAlso _
            sLCEmail.IndexOf("alumnos@") < 0 AndAlso _
            sLCEmail.IndexOf("biblio@") < 0 AndAlso _
            sLCEmail.IndexOf("biblioteca@") < 0 AndAlso _
            sLCEmail.IndexOf("janedoe") < 0 AndAlso _
            sLCEmail.IndexOf("ajax-loader") < 0 AndAlso _
            sLCEmail.IndexOf("careers") < 0 AndAlso _
            sLCEmail.IndexOf("cloudproxy@") < 0 AndAlso _
            sLCEmail.IndexOf("comunicacion@") < 0 AndAlso _
            sLCEmail.IndexOf("communications@") < 0 AndAlso _
            sLCEmail.IndexOf("contact@") < 0 AndAlso _
            sLCEmail.IndexOf("customer") < 0 AndAlso _
            sLCEmail.IndexOf("contato@") < 0 AndAlso _
            sLCEmail.IndexOf("design@") < 0 AndAlso _
            sLCEmail.IndexOf("editor@") < 0 AndAlso _
            sLCEmail.IndexOf("enquir") < 0 AndAlso _
            sLCEmail.IndexOf("events@") < 0 AndAlso _
            sLCEmail.IndexOf("exemple@") < 0 AndAlso _
            sLCEmail.IndexOf("example") < 0 AndAlso _
            sLCEmail.IndexOf("feedback@") < 0 AndAlso _
            sLCEmail.IndexOf("hello@") < 0 AndAlso _
            sLCEmail.IndexOf("hola@") < 0 AndAlso _
            sLCEmail.IndexOf("help") < 0 AndAlso _
            sLCEmail.IndexOf("helpdesk") < 0 AndAlso _
            sLCEmail.IndexOf("hi@") < 0 AndAlso _
            sLCEmail.IndexOf("inquiries@") < 0 AndAlso _
            sLCEmail.IndexOf("information@") < 0 AndAlso _
            sLCEmail.IndexOf("info@") < 0 AndAlso _
            sLCEmail.IndexOf("informes@") < 0 AndAlso _
            sLCEmail.IndexOf("librarian") < 0 AndAlso _
            sLCEmail.IndexOf("library@") < 0 AndAlso _
            sLCEmail.IndexOf("kontact@") < 0 AndAlso _
            sLCEmail.IndexOf("mail@") < 0 AndAlso _
            sLCEmail.IndexOf("media@") < 0 AndAlso _
            sLCEmail.IndexOf("news@") < 0 AndAlso _
            sLCEmail.IndexOf("membership") < 0 AndAlso _
            sLCEmail.IndexOf("name@") < 0 AndAlso _
            sLCEmail.IndexOf("noreply") < 0 AndAlso _
            sLCEmail.IndexOf("office@") < 0 AndAlso _
            sLCEmail.IndexOf("posgrado@") < 0 AndAlso _
            sLCEmail.IndexOf("posgrados@") < 0 AndAlso _
            sLCEmail.IndexOf("prensa@") < 0 AndAlso _
            sLCEmail.IndexOf("press@") < 0 AndAlso _
            sLCEmail.IndexOf("postmaster@") < 0 AndAlso _
            sLCEmail.IndexOf("post@") < 0 AndAlso _
            sLCEmail.IndexOf("president@") < 0 AndAlso _
            sLCEmail.IndexOf("questions@") < 0 AndAlso _
            sLCEmail.IndexOf("query@") < 0 AndAlso _
            sLCEmail.IndexOf("reception@") < 0 AndAlso _
            sLCEmail.IndexOf("rectorado@") < 0 AndAlso _
            sLCEmail.IndexOf("redak") < 0 AndAlso _
            sLCEmail.IndexOf("reservations") < 0 AndAlso _
            sLCEmail.IndexOf("sales@") < 0 AndAlso _
            sLCEmail.IndexOf("shop@") < 0 AndAlso _
            sLCEmail.IndexOf("secretar") < 0 AndAlso _
            sLCEmail.IndexOf("sentry.") < 0 AndAlso _
            sLCEmail.IndexOf("support") < 0 AndAlso _
            sLCEmail.IndexOf("yourname") < 0 AndAlso _
            sLCEmail.IndexOf("your@") < 0 AndAlso _
            sLCEmail.IndexOf("you@") < 0 AndAlso _
            sLCEmail.IndexOf("webmaster") < 0 AndAlso _
            sLCEmail.IndexOf("webeditor") < 0 AndAlso _
            sLCEmail.IndexOf("website@") < 0 AndAlso _
            sLCEmail.IndexOf("web@") < 0 AndAlso _
            sLCEmail.IndexOf("www@") < 0 AndAlso _
            sLCEmail.IndexOf("@", i + 1) < 0 Then   'removes duplicate or triplicate emails      

            ' When the arrays are full, all three are doubled together, so they always keep the
            ' same bound.
            If iQueryCount = iMaxQueries Then
                iMaxQueries *= 2
                ReDim Preserve sLCEmailAddresses(iMaxQueries), _
                               iEmailQueryIDs(iMaxQueries), _
                               iEmailTrieMatch(iMaxQueries)
            End If

            ' The lowercase form is recorded, so addresses differing only in case count as one.
            ' The address is returned only when i_GetTriePositionForString raises iQueryCount;
            ' otherwise it is treated as already found.
            iPrevCount = iQueryCount
            i_GetTriePositionForString(sLCEmail, sLCEmailAddresses, iEmailQueryIDs, iEmailTrieMatch, iQueryCount, False)
            If iPrevCount <> iQueryCount Then Return sEmail
        End If

        '****************************************************************
        ' Return "" if this email has already been found on a previous 
        ' query, during the current scan.
        '****************************************************************
        Return ""

    End Function

    ''' <summary>
    ''' Lowercases the text and requires every character to lie between "a" and "z", so digits,
    ''' punctuation and accented letters return False; an empty string returns True.
    ''' </summary>
    Public Function b_AllCharsAlphabetic(ByVal sText As String) As Boolean

        Dim i, j As Integer
        Dim sChar As String

        j = sText.Length

        sText = sText.ToLower
        For i = 0 To j - 1
            sChar = sText.Substring(i, 1)
            If sChar < "a"c OrElse sChar > "z"c Then Return False
        Next
        Return True

    End Function

    ''' <summary>
    ''' Only lowercase letters return True; an uppercase letter returns False.
    ''' </summary>
    Public Function b_CharLcAlphabetic(ByRef sCharLC As String) As Boolean

        If sCharLC >= "a"c AndAlso sCharLC <= "z"c Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Accepts a letter of either case.
    ''' </summary>
    Public Function b_CharAlphabetic(ByRef sChar As String) As Boolean

        If (sChar < "a"c OrElse _
                sChar > "z"c) AndAlso _
                (sChar < "A"c OrElse _
                sChar > "Z"c) Then
            Return False
        Else
            Return True
        End If

    End Function

    ''' <summary>
    ''' Only lowercase letters extend the term, so an uppercase letter stops it. If iTermMidPos is
    ''' already at or past the end, the loop does not run and iTermMidPos is returned.
    ''' </summary>
    Public Function i_TermPastEndPosLc(ByRef sTextLC As String, _
                                       ByVal iTermMidPos As Integer) As Integer
        'returns the position of the first non-alphabetical character at or after the end of the  
        '   current match

        Dim i, j As Integer
        Dim sChar As String

        j = sTextLC.length
        ' The loop runs to j - 1, so every character is tested. When every tested
        ' character is a letter, the result is j. For "cats" starting at 0, the result is 4.
        For i = iTermMidPos To j - 1
            sChar = sTextLC.Substring(i, 1)
            If sChar >= "a"c AndAlso sChar <= "z"c Then
            Else
                Exit For
            End If
        Next

        Return i

    End Function

    Public Function b_TermPastEndIsNonAlphabeticalOrPlural(ByRef sTextLC As String, _
                                                           ByRef iTermMidPos As Integer) As Boolean
        'If the chars past term end are alphabetic, does check for plurals ("s", but skipping "sch[space]", "ss", and "st[space]") 
        'and increments iTermMidPos to be ahead of term end by one if indeed the term is plural.
        'Returns false if the chars past term end are alphabetic but not plural.
        'The objective of this function is to prevent the scanner from returning, for plural terms,
        '   the same result as it returns for the singular term but without the non-plural ending.
        'Returns true if the chars past term end are non-alphabetic (i.e., end of term has been reached but term is not plural).

        Dim i As Integer
        Dim sChar As String

        ' Within the last two characters the term counts as ended, and iTermMidPos is not
        ' advanced.
        If iTermMidPos >= sTextLC.length - 2 Then Return True

        i = iTermMidPos
        sChar = sTextLC.Substring(i, 1)
        ' Any letter other than a lowercase 's' means the term continues as a longer word.
        If sChar >= "a"c AndAlso sChar <= "r"c OrElse _
            sChar >= "t"c AndAlso sChar <= "z"c OrElse _
            sChar >= "A"c AndAlso sChar <= "Z"c Then Return False      'a-r, t-z or A-Z
        If sChar = "s"c Then
            If i = sTextLC.length Then  'the match ends 
                iTermMidPos += 1
                Return True
            End If
            ' After an 's', a following letter of either case means the word is not a simple
            ' plural, so "ss" and "st" followed by a letter return False. Otherwise the position
            ' moves past the 's'; for example, "cats " with the position on 's' at 3 advances to 4
            ' and returns True.
            sChar = sTextLC.Substring(i + 1, 1)
            If sChar >= "a"c AndAlso sChar <= "z"c OrElse sChar >= "A"c AndAlso sChar <= "Z"c Then Return False
            iTermMidPos += 1
        End If
        Return True

    End Function

    ''' <summary>
    ''' Output uses four files: two per-query overlap tables, for all URLs and for the top 10, plus
    ''' two per-URL presence tables named from sMainSaveFileName.
    ''' </summary>
    Public Sub LongResultsCompareOverlapsAndOrder(ByVal sLongResultsInputFolder As String, _
                                                  ByVal sMainSaveFileName As String, _
                                                  ByVal sSave10FileName As String, _
                                                  ByVal sSaveAllFileName As String)
        'Compares overlaps in URLs from the long search results files to each other, url by url within each query found.
        'Also compare top 10 ranked websites for each query to each other as basis for determining website overlap.

        Dim sLongFile As String() = Directory.GetFiles(sLongResultsInputFolder, "* long results.txt")
        Dim i, j, k As Integer
        ' UBound gives the last index, so this is one less than the number of files found, and the
        ' message adds 1 back.
        Dim iLongFileCount As Integer = UBound(sLongFile)
        Dim iLongURLCount As Integer
        Dim iQueryCount As Integer
        Dim swList10, swListAll, swURLList, swURLTop10List As StreamWriter

        If iLongFileCount < 1 Then
            MsgBox("At least 2 long results files are needed but only " & iLongFileCount + 1 & " found!")
            Return
        End If

        ' This is only an initial capacity; the loader doubles it and passes the new size back
        ' through its ByRef arguments.
        Dim iMaxLongURLs As Integer = iLongFileCount * 1000 + 1
        Dim iMaxQueries As Integer = 1000
        Dim sLongURLs As String() = New String(iMaxLongURLs) {}
        Dim sQueries As String() = New String(iMaxQueries) {}
        Dim iLongQueryID As Integer() = New Integer(iMaxLongURLs) {}

        '*********************************************
        ' Load the URLs and queries of each long 
        ' results file and record the first and last 
        ' URL of each file.
        '*********************************************
        Dim iFirstURLInLongResultsFile As Integer() = New Integer(iLongFileCount + 1) {}
        Dim iLastURLInLongResultsFile As Integer() = New Integer(iLongFileCount + 1) {}
        For i = 0 To iLongFileCount
            ' All files share one 1-based URL array, and each file owns the range from its first
            ' to its last entry; a file that adds no URLs gets a first value one past its last, so
            ' its range is empty.
            iFirstURLInLongResultsFile(i) = iLongURLCount + 1
            LoadLongResultsURLsAndQueries(sLongFile(i), sLongURLs, iLongQueryID, _
                                          iLongURLCount, iMaxLongURLs, _
                                          sQueries, iQueryCount, iMaxQueries)
            iLastURLInLongResultsFile(i) = iLongURLCount
            ' Removes the folder, then drops the last 23 characters, to form the column label used
            ' in every header.
            sLongFile(i) = sLongFile(i).Substring(sLongFile(i).LastIndexOf("\") + 1)
            sLongFile(i) = sLongFile(i).Substring(0, sLongFile(i).Length - 23)
        Next

        '*********************************************
        ' Create iOverlap x iOverlap array to hold the 
        ' overlap results by long file, consisting of 
        ' data from all the queries.
        '*********************************************
        Dim iOverlap As Integer(,) = New Integer(iLongFileCount, iLongFileCount) {}

        '*********************************************
        ' Create iOverlapTop10x iOverlapTop10 array to 
        ' hold the overlap results by long file, 
        ' consisting of data from all the queries, but 
        ' for top 10 sites only.
        '*********************************************
        Dim iOverlapTop10 As Integer(,) = New Integer(iLongFileCount, iLongFileCount) {}

        '*********************************************
        ' Open SaveFileName and save the results.
        '*********************************************
        swList10 = New StreamWriter(sSave10FileName)
        swListAll = New StreamWriter(sSaveAllFileName)
        swURLList = New StreamWriter( _
                s_ChopFileNameExtension(sMainSaveFileName) & "AllUrls.txt")
        swURLTop10List = New StreamWriter( _
                s_ChopFileNameExtension(sMainSaveFileName) & "Top10Urls.txt")
        swListAll.Write("Query")
        swList10.Write("Query")
        swURLList.Write("Query" & vbTab & "URL")
        swURLTop10List.Write("Query" & vbTab & "URL")
        For i = 0 To iLongFileCount
            swURLList.Write(vbTab & sLongFile(i))
            swURLTop10List.Write(vbTab & sLongFile(i))
            For j = i To iLongFileCount
                swListAll.Write(vbTab & sLongFile(i) & " vs. " & sLongFile(j))
                swList10.Write(vbTab & sLongFile(i) & " vs. " & sLongFile(j))
            Next j
        Next i
        swListAll.WriteLine()
        swList10.WriteLine()
        swURLList.WriteLine(vbTab & "Total")
        swURLTop10List.WriteLine(vbTab & "Total")
        ' Each call clears and refills the matrix, so each output row holds only that query's
        ' counts. A limit of -1 counts all URLs, and 10 counts only the first 10 URLs of the query
        ' in each file, in file order.
        For i = 1 To iQueryCount
            CalculateQueryOverlaps(i, sQueries(i), sLongURLs, iLongQueryID, _
                                   iLongURLCount, iLongFileCount, _
                                   iFirstURLInLongResultsFile, iLastURLInLongResultsFile, _
                                   iOverlap, swURLList, -1)
            CalculateQueryOverlaps(i, sQueries(i), sLongURLs, iLongQueryID, _
                                   iLongURLCount, iLongFileCount, _
                                   iFirstURLInLongResultsFile, iLastURLInLongResultsFile, _
                                   iOverlapTop10, swURLTop10List, 10)

            swListAll.Write(sQueries(i))
            swList10.Write(sQueries(i))
            ' The j-to-k order matches the header order, so the values line up with the column
            ' labels.
            For j = 0 To iLongFileCount
                For k = j To iLongFileCount
                    swListAll.Write(vbTab & iOverlap(j, k))
                    swList10.Write(vbTab & iOverlapTop10(j, k))
                Next
            Next j
            swListAll.WriteLine()
            swList10.WriteLine()
        Next i

        swListAll.Close()
        swList10.Close()
        swURLList.Close()
        swURLTop10List.Close()

    End Sub

    ''' <summary>
    ''' New trie arrays are built on every call, sized from the total URL count, so entries never
    ''' carry over between queries. The position returned by i_GetTriePositionForString is used as
    ''' the bHasQuery row, and entries 1 to iPos of sURLLC are read back as the distinct URLs.
    ''' </summary>
    Private Sub CalculateQueryOverlaps(ByVal iQuery As Integer, _
                                       ByRef sQuery As String, _
                                       ByRef sLongURLs As String(), _
                                       ByRef iLongQueryID As Integer(), _
                                       ByRef iLongURLCount As Integer, _
                                       ByVal iLongResultsLastFile As Integer, _
                                       ByRef iFirstURLInLongResultsFile As Integer(), _
                                       ByRef iLastURLInLongResultsFile As Integer(), _
                                       ByRef iOverlap As Integer(,), _
                                       ByRef swURLList As StreamWriter, _
                                       Optional ByVal iMaxURLsToCheckPerQuery As Integer = -1)

        Dim i, iPos, j, k, l As Integer
        Dim sURLLC As String()
        Dim iParent As Integer()
        Dim iTopChild As Integer()
        Dim iMaxLongURLsPlusOne As Integer
        Dim bHasQuery(,) As Boolean
        Dim iURLCount As Integer

        iMaxLongURLsPlusOne = iLongURLCount + 1
        ReDim sURLLC(iMaxLongURLsPlusOne)
        ReDim iParent(iMaxLongURLsPlusOne)
        ReDim iTopChild(iMaxLongURLsPlusOne)
        ' Rows index URLs and columns index files.
        ReDim bHasQuery(iMaxLongURLsPlusOne, iLongResultsLastFile)

        ' A limit below 1 means no limit.
        If iMaxURLsToCheckPerQuery < 1 Then iMaxURLsToCheckPerQuery = iLongURLCount + 1

        '*********************************************
        ' For the current query, analyze the query
        ' data from each longfile, and extract the
        ' longfile ID numbers.
        '*********************************************
        For i = 0 To iLongResultsLastFile
            iURLCount = 0
            For j = iFirstURLInLongResultsFile(i) To iLastURLInLongResultsFile(i)
                If iLongQueryID(j) = iQuery Then
                    bHasQuery(i_GetTriePositionForString(sLongURLs(j), sURLLC, _
                                                         iParent, iTopChild, iPos, False), i) = True
                    iURLCount += 1
                    ' Repeated URL lines in one file still count toward the limit.
                    If iURLCount = iMaxURLsToCheckPerQuery Then Exit For
                End If
            Next j
        Next i

        '*********************************************
        ' Clear iOverlap
        '*********************************************
        For i = 0 To iLongResultsLastFile
            For j = 0 To iLongResultsLastFile
                iOverlap(i, j) = 0
            Next
        Next

        ' Writes one row per distinct URL: the query, the URL, a 0 or 1 for each file, and the
        ' number of files containing it.
        For i = 1 To iPos
            swURLList.Write(sQuery & vbTab & sURLLC(i))
            iURLCount = 0
            '*********************************************
            ' Record which long files contain the current
            '   URL and count the overlaps between files.
            '*********************************************
            For k = 0 To iLongResultsLastFile
                If bHasQuery(i, k) Then
                    swURLList.Write(vbTab & "1")
                    iURLCount += 1
                Else
                    swURLList.Write(vbTab & "0")
                End If
                ' Pairs include the diagonal; a URL in files 0 and 2 of three increments (0,0),
                ' (0,2) and (2,2).
                For l = k To iLongResultsLastFile
                    If bHasQuery(i, k) AndAlso bHasQuery(i, l) Then iOverlap(k, l) += 1
                Next l
            Next k
            swURLList.WriteLine(vbTab & iURLCount)
        Next i

    End Sub

    ''' <summary>
    ''' Reads tab-separated lines; lines with at least three fields store field 0 as the URL and
    ''' field 2 as the query, and all other lines are skipped. Arrays are grown by doubling before
    ''' each line, so a slot is always free for one more entry.
    ''' </summary>
    Private Sub LoadLongResultsURLsAndQueries(ByRef sLongFile As String, _
                                              ByRef sLongURLs As String(), _
                                              ByRef iLongQueryID As Integer(), _
                                              ByRef iLongURLCount As Integer, _
                                              ByRef iMaxLongURLs As Integer, _
                                              ByRef sQueries As String(), _
                                              ByRef iQueryCount As Integer, _
                                              ByRef iMaxQueries As Integer)

        Dim sr As StreamReader
        Dim j As Integer
        Dim sLine As String
        Dim sLineParts As String()
        Dim iLongQuery As Integer

        sr = New StreamReader(sLongFile)
        sLine = sr.ReadLine()
        Do While sLine IsNot Nothing
            If iLongURLCount = iMaxLongURLs Then
                iMaxLongURLs *= 2
                ReDim Preserve sLongURLs(iMaxLongURLs), _
                               iLongQueryID(iMaxLongURLs)
            End If
            If iQueryCount = iMaxQueries Then
                iMaxQueries *= 2
                ReDim Preserve sQueries(iMaxQueries)
            End If
            '*********************************************
            ' Load new URL and query for a URL queries
            ' (ignore webpage queries).
            '*********************************************
            If sLine <> "" Then
                sLineParts = sLine.Split(CChar(vbTab))
                If UBound(sLineParts) >= 2 Then
                    iLongURLCount += 1
                    sLongURLs(iLongURLCount) = sLineParts(0)

                    '*********************************************
                    ' Add new query or obtain iLongQuery ID for 
                    ' this URL's query.
                    '*********************************************
                    If sLineParts(2) = sQueries(iLongQuery) Then
                        iLongQueryID(iLongURLCount) = iLongQuery
                    Else
                        iLongQuery = 0
                        For j = 1 To iQueryCount
                            If sQueries(j) = sLineParts(2) Then
                                iLongQuery = j
                                Exit For
                            End If
                        Next j
                        If iLongQuery = 0 Then
                            iQueryCount += 1
                            sQueries(iQueryCount) = sLineParts(2)
                            iLongQuery = iQueryCount
                        End If
                        iLongQueryID(iLongURLCount) = iLongQuery
                    End If
                End If
            End If
            sLine = sr.ReadLine
        Loop
        sr.Close()
        ' Lets the user interface process pending messages between files.
        Application.DoEvents()

    End Sub

#End Region

End Module
