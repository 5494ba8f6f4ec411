' Cleans words and text for matching and searching, and reads headers, cells and lines from
' tab-separated text files. Entities are decoded at three strengths: a hand-written table that
' maps quote-like entities to apostrophes, a table that maps accented hex entities to plain
' letters, and a full decode through WebUtility.HtmlDecode. The public double-to-single-quote
' routine runs the first table and then swaps quotes. Most text routines take their argument ByRef
' and rewrite it in place, so the caller sees the changed string. The file routines open a reader
' or writer, go through it line by line and close it at the end; no state is kept between calls.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports System.IO
Imports System.Net

Partial Module TextProcessing

    ''' <summary>
    ''' Most quote-like entities, including the double-quote ones, become an apostrophe here. The
    ''' two numeric curly-quote entities further down become a real double quote instead. Each InStr
    ''' check only skips a Replace that would find nothing.
    ''' </summary>
    Private Sub ReplaceEscapedCharactersInWordOrTextFairlyComplete(ByRef sWord As String)
        ' created 3 Nov 2010
        ' Replaces some of the common instances of escaped characters, including amp
        ' note I don't want to put in here any characters that ought to be preserved if word is really a (single word) query text
        If InStr(sWord, "&amp;") > 0 Then
            ' &amp; is decoded first, so a doubly escaped "&amp;quot;" becomes "&quot;" and is
            ' then turned into an apostrophe by the next step. Moving this later would leave such
            ' text half decoded.
            sWord = Replace(sWord, "&amp;", "&")
        End If
        ' For example, "say &quot;hi&quot;" becomes "say 'hi'".
        If InStr(sWord, "&quot;") > 0 Then
            sWord = Replace(sWord, "&quot;", "'")
        End If
        If InStr(sWord, "&acute;") > 0 Then
            sWord = Replace(sWord, "&acute;", "'")
        End If
        If InStr(sWord, "&rsquo;") > 0 Then
            sWord = Replace(sWord, "&rsquo;", "'")
        End If
        If InStr(sWord, "&rdquo;") > 0 Then
            sWord = Replace(sWord, "&rdquo;", "'")
        End If
        If InStr(sWord, "&ldquo;") > 0 Then
            sWord = Replace(sWord, "&ldquo;", "'")
        End If
        If InStr(sWord, "&lsquo;") > 0 Then
            sWord = Replace(sWord, "&lsquo;", "'")
        End If
        If InStr(sWord, "&rsquo;") > 0 Then
            sWord = Replace(sWord, "&rsquo;", "'")
        End If
        If InStr(sWord, "&apos;") > 0 Then
            sWord = Replace(sWord, "&apos;", "'")
        End If

        If InStr(sWord, "&#x27;") > 0 Then
            sWord = Replace(sWord, "&#x27;", "'")
        End If
        If InStr(sWord, "&#39;") > 0 Then
            sWord = Replace(sWord, "&#39;", "'")
        End If
        If InStr(sWord, "&#45;") > 0 Then
            sWord = Replace(sWord, "&#45;", "-")
        End If
        If InStr(sWord, "&#039;") > 0 Then
            sWord = Replace(sWord, "&#039;", "'")
        End If
        If InStr(sWord, "&#146;") > 0 Then
            sWord = Replace(sWord, "&#146;", "'")
        End If
        ' One entity becomes three characters here, so the word grows by three minus the entity's
        ' length.
        If InStr(sWord, "&plusmn;") > 0 Then
            sWord = Replace(sWord, "&plusmn;", "+/-")
        End If
        If InStr(sWord, "&#8211;") > 0 Then
            sWord = Replace(sWord, "&#8211;", "-")
        End If
        If InStr(sWord, "&#8212;") > 0 Then
            sWord = Replace(sWord, "&#8212;", "-")
        End If
        If InStr(sWord, "&#8217;") > 0 Then
            sWord = Replace(sWord, "&#8217;", "'")
        End If
        ' These two produce a double quote, unlike the apostrophe mapping above; the
        ' DoubleToSingleQuotes routine below converts such quotes afterwards.
        If InStr(sWord, "&#8220;") > 0 Then
            sWord = Replace(sWord, "&#8220;", """")
        End If
        If InStr(sWord, "&#8221;") > 0 Then
            sWord = Replace(sWord, "&#8221;", """")
        End If
        If InStr(sWord, "&#8230;") > 0 Then
            ' This entity is deleted rather than replaced, so "a&#8230;b" becomes "ab".
            sWord = Replace(sWord, "&#8230;", "")
        End If
    End Sub

    ''' <summary>
    ''' Runs the full table, then turns every remaining double quote into an apostrophe, whether it
    ''' came from an entity or was already in the text. For example, "&amp;#8220;hi&amp;#8221;"
    ''' first becomes a quoted hi and then "'hi'".
    ''' </summary>
    Public Sub ReplaceEscapedCharactersInWordOrTextFairlyCompleteDoubleToSingleQuotes(ByRef sText As String)
        ReplaceEscapedCharactersInWordOrTextFairlyComplete(sText)
        If sText.IndexOf("""") >= 0 Then
            sText = sText.Replace(Chr(34), "'")
        End If
    End Sub

    ''' <summary>
    ''' Strips trailing punctuation repeatedly, so "end?!." becomes "end". A word made only of these
    ''' marks ends as "". VB.Right on "" gives "", which falls to Case Else and ends the loop.
    ''' Inverted marks are not in this set, unlike the left-hand version.
    ''' </summary>
    Private Sub RemovePunctuationFromRHS(ByRef sWord As String)
        ' created 26 Feb 07, updated August 2008
        Select Case sWord
            Case ""
                Exit Sub
            Case Else
                Do
                    Select Case VB.Right(sWord, 1)
                        Case ".", ",", ";", ":", "-", "'", Chr(34), "?", "!"
                            If sWord.Length = 1 Then
                                sWord = ""
                            Else
                                sWord = VB.Left(sWord, Len(sWord) - 1)
                            End If
                        Case Else
                            Exit Do
                    End Select
                Loop
        End Select
    End Sub

    ''' <summary>
    ''' Mirror of the right-hand stripper, with the inverted question and exclamation marks added,
    ''' so "¿¡Qué" becomes "Qué".
    ''' </summary>
    Private Sub RemovePunctuationFromLHS(ByRef sWord As String)
        ' created 19 Feb 2009
        Select Case sWord
            Case ""
                Exit Sub
            Case Else
                Do
                    Select Case VB.Left(sWord, 1)
                        Case ".", ",", ";", ":", "-", "'", Chr(34), "?", "!", "¿", "¡"
                            If sWord.Length = 1 Then
                                sWord = ""
                            Else
                                sWord = sWord.Substring(1)
                            End If
                        Case Else
                            Exit Do
                    End Select
                Loop
        End Select
    End Sub

    ''' <summary>
    ''' Only the first character of sSeparator is used to split, because of CChar, but the whole of
    ''' sSeparator is used to test and to join.
    ''' </summary>
    Public Function s_RemoveDuplicatesInList(ByRef sList As String, ByRef sSeparator As String) As String
        ' created 15 Sep 2016
        Dim arList() As String, arIndex() As Integer, iElem As Integer
        Dim sReturnList As String

        If sList Is Nothing Then Return Nothing
        If sList.IndexOf(sSeparator) < 0 Then Return sList

        arList = sList.Split(CChar(sSeparator))
        ' Two elements are handled without sorting, so their original order is kept. With three or
        ' more, the result follows the sorted order of the index.
        If UBound(arList) = 1 Then
            If arList(1) = arList(0) Then Return arList(0) Else Return sList
        End If
        ' arIndex starts as 0..n and is reordered by the sort, so arList is read through it. The
        ' loop below drops an element only when it equals the one sorted just before it, so
        ' duplicates are caught only where the sort makes them neighbours.
        ReDim arIndex(UBound(arList))
        ' need to sort list alphabetically but also need an index for other occurrences
        For iElem = 0 To UBound(arList)
            arIndex(iElem) = iElem
        Next iElem
        QuickSortStringsViaIndex(arList, arIndex, 0, UBound(arList))
        sReturnList = arList(arIndex(0))
        For iElem = 1 To UBound(arList)
            If arList(arIndex(iElem)) = arList(arIndex(iElem - 1)) Then
                ' skip it
            Else
                sReturnList = sReturnList & sSeparator & arList(arIndex(iElem))
            End If
        Next iElem
        Return sReturnList
    End Function

    ''' <summary>
    ''' Colon, hyphen and apostrophe do not count as punctuation here, while the pipe does. So
    ''' "it's" gives False and "a|b" gives True.
    ''' </summary>
    Private Function b_WordContainsPunctuation(ByRef sWord As String) As Boolean
        ' created 29 March 2003, updated 11 Jan 2015
        If InStr(sWord, ",") > 0 Then Return True
        If InStr(sWord, ".") > 0 Then Return True
        If InStr(sWord, Chr(34)) > 0 Then Return True
        If InStr(sWord, ";") > 0 Then Return True
        If InStr(sWord, "?") > 0 Then Return True
        If InStr(sWord, "¿") > 0 Then Return True
        If InStr(sWord, "¡") > 0 Then Return True
        If InStr(sWord, "|") > 0 Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Strips up to three leading quote, apostrophe or hyphen characters. It then cuts at the first
    ''' ")" and at the first "--", keeps only what follows the last "(", and cuts at the first
    ''' colon. For example, a double quote followed by "(see:x)" loses the quote, becomes "(see:x"
    ''' at the ")", becomes "see:x" after the "(", and ends as "see".
    ''' </summary>
    Private Sub TrimWordEdges(ByRef sWord As String)
        ' created 1 Nov 2004; updated 21 Feb 07
        Dim lPosition As Integer

        If sWord = "" Then Exit Sub
        Select Case VB.Left(sWord, 1)
            Case Chr(34), "'", "-"
                sWord = VB.Mid(sWord, 2)
                If sWord = "" Then Exit Sub
                Select Case VB.Left(sWord, 1)
                    Case Chr(34), "'", "-"
                        sWord = VB.Mid(sWord, 2)
                        If sWord = "" Then Exit Sub
                        Select Case VB.Left(sWord, 1)
                            Case Chr(34), "'", "-"
                                sWord = VB.Mid(sWord, 2)
                                If sWord = "" Then Exit Sub
                        End Select
                End Select
        End Select
        ' Done before the "(" step, so "(abc)" becomes "(abc" and then "abc".
        If InStr(sWord, ")") > 0 Then sWord = VB.Left(sWord, InStr(sWord, ")") - 1)
        If InStr(sWord, "--") > 0 Then sWord = VB.Left(sWord, InStr(sWord, "--") - 1)
        If InStr(sWord, "(") > 0 Then
            If InStr(sWord, "linktocomments") > 0 Then
                sWord = ""
                Exit Sub
            End If
            sWord = VB.Mid(sWord, InStrRev(sWord, Chr(40)) + 1)
        End If
        If sWord = "" Then Exit Sub
        lPosition = VB.InStr(sWord, ":")
        If lPosition > 0 Then
            ' note that "http:" can form a valid link to a whole website; tricky!
            If lPosition = 1 Then
                sWord = ""
                Exit Sub
            Else
                sWord = VB.Mid(sWord, 1, lPosition - 1)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Turns 1-based column numbers into 0-based ones, so "3,1" gives {2,0}. Val reads the leading
    ''' number and gives 0 for text that has none, so a blank or non-numeric entry becomes -1.
    ''' </summary>
    Public Function i_ColumnNumbersFromText(ByRef sColList As String, ByRef sSeparator As String) As Integer()
        ' creates a 0-based array containing column numbers from a list separated byt sSeparator 
        ' created 7 Sep 2011
        Dim arList() As String, i As Integer
        Dim iColNumbers() As Integer

        If sColList Is Nothing Then Return Nothing
        If sColList = "" Then Return Nothing
        arList = sColList.Split(CChar(sSeparator))
        ReDim iColNumbers(UBound(arList))
        For i = 0 To UBound(arList)
            iColNumbers(i) = CInt(Val(arList(i)) - 1)
        Next i
        Return iColNumbers
    End Function

    ''' <summary>
    ''' Counts the tab-separated fields of the first line, so "a&lt;tab&gt;b&lt;tab&gt;c" gives 3. A
    ''' line with no tab gives 1.
    ''' </summary>
    Public Function i_ColumnsInFile(ByRef sFilename As String) As Integer
        ' created 30 Jan 2013
        Dim sHeaders As String, arHeaders() As String

        sHeaders = s_FirstLineOfFile(sFilename)
        arHeaders = sHeaders.Split(CChar(vbTab))
        If arHeaders Is Nothing Then Return Nothing
        Return UBound(arHeaders) + 1
    End Function

    ''' <summary>
    ''' Works in place and does nothing for Nothing. The three quick exits skip all the lookups for
    ''' words that cannot hold an entity.
    ''' </summary>
    Public Sub ConvertEscapedAccentedCharsToUnaccented(ByRef sWord As String)
        ' created 1 Jan 2015
        If sWord IsNot Nothing Then
            ' Six characters is the length of the shortest entity below, for example "&#xC9;". A
            ' shorter word cannot hold one.
            If sWord.Length < 6 Then Exit Sub
            If sWord.IndexOf(";") < 0 Then Exit Sub
            If sWord.IndexOf("&#") < 0 Then Exit Sub
            ' Hex digits must be uppercase to match, so "&#xc9;" is left as it is. Only the C9,
            ' 10C and 160 entries map to capital letters.
            If sWord.IndexOf("&#xC9;") >= 0 Then sWord = sWord.Replace("&#xC9;", "E")
            If sWord.IndexOf("&#xDF;") >= 0 Then sWord = sWord.Replace("&#xDF;", "ss")
            If sWord.IndexOf("&#xE0;") >= 0 Then sWord = sWord.Replace("&#xE0;", "a")
            If sWord.IndexOf("&#xE1;") >= 0 Then sWord = sWord.Replace("&#xE1;", "a")
            If sWord.IndexOf("&#xE2;") >= 0 Then sWord = sWord.Replace("&#xE2;", "a")
            If sWord.IndexOf("&#xE3;") >= 0 Then sWord = sWord.Replace("&#xE3;", "a")
            If sWord.IndexOf("&#xE4;") >= 0 Then sWord = sWord.Replace("&#xE4;", "a")
            If sWord.IndexOf("&#xE5;") >= 0 Then sWord = sWord.Replace("&#xE5;", "a")
            If sWord.IndexOf("&#xE7;") >= 0 Then sWord = sWord.Replace("&#xE7;", "c")
            If sWord.IndexOf("&#xE8;") >= 0 Then sWord = sWord.Replace("&#xE8;", "e")
            If sWord.IndexOf("&#xE9;") >= 0 Then sWord = sWord.Replace("&#xE9;", "e")
            If sWord.IndexOf("&#xED;") >= 0 Then sWord = sWord.Replace("&#xED;", "i")
            If sWord.IndexOf("&#xF1;") >= 0 Then sWord = sWord.Replace("&#xF1;", "n")
            If sWord.IndexOf("&#xF3;") >= 0 Then sWord = sWord.Replace("&#xF3;", "o")
            If sWord.IndexOf("&#xF4;") >= 0 Then sWord = sWord.Replace("&#xF4;", "o")
            If sWord.IndexOf("&#xF6;") >= 0 Then sWord = sWord.Replace("&#xF6;", "o")
            If sWord.IndexOf("&#xF9;") >= 0 Then sWord = sWord.Replace("&#xF9;", "u")
            If sWord.IndexOf("&#xFA;") >= 0 Then sWord = sWord.Replace("&#xFA;", "u")
            If sWord.IndexOf("&#xFC;") >= 0 Then sWord = sWord.Replace("&#xFC;", "u")
            If sWord.IndexOf("&#x105;") >= 0 Then sWord = sWord.Replace("&#x105;", "a")
            If sWord.IndexOf("&#x107;") >= 0 Then sWord = sWord.Replace("&#x107;", "c")
            If sWord.IndexOf("&#x10C;") >= 0 Then sWord = sWord.Replace("&#x10C;", "C")
            If sWord.IndexOf("&#x10D;") >= 0 Then sWord = sWord.Replace("&#x10D;", "c")
            If sWord.IndexOf("&#x119;") >= 0 Then sWord = sWord.Replace("&#x119;", "e")
            If sWord.IndexOf("&#x131;") >= 0 Then sWord = sWord.Replace("&#x131;", "i")
            If sWord.IndexOf("&#x142;") >= 0 Then sWord = sWord.Replace("&#x142;", "l")
            If sWord.IndexOf("&#x144;") >= 0 Then sWord = sWord.Replace("&#x144;", "n")
            If sWord.IndexOf("&#x15F;") >= 0 Then sWord = sWord.Replace("&#x15F;", "s")
            If sWord.IndexOf("&#x160;") >= 0 Then sWord = sWord.Replace("&#x160;", "S")
            If sWord.IndexOf("&#x161;") >= 0 Then sWord = sWord.Replace("&#x161;", "s")
            If sWord.IndexOf("&#x2010;") >= 0 Then sWord = sWord.Replace("&#x2010;", "-")
        End If
    End Sub

    ''' <summary>
    ''' Turns each "&amp;amp;" into a space and then collapses double spaces. sString must not be
    ''' Nothing, since IndexOf is called on it. Each pass of Replace turns a run of n spaces into
    ''' about n/2, so the three passes bring runs of up to eight spaces down to one. For example, "A
    ''' &amp;amp; B" gives three spaces, then two, then "A B". The collapse also runs when the text
    ''' holds "&amp;" but no "&amp;amp;".
    ''' </summary>
    Public Sub ReplaceAFewEscapedCharacters(ByRef sString As String)
        ' replaces a few of the more awkward ones, generally for title searching
        ' created 17 May 2015
        If sString.IndexOf("&") >= 0 Then
            If sString.IndexOf("&amp;") >= 0 Then sString = sString.Replace("&amp;", " ")
            If sString.IndexOf("  ") >= 0 Then
                sString = sString.Replace("  ", " ")
                If sString.IndexOf("  ") >= 0 Then
                    sString = sString.Replace("  ", " ")
                    If sString.IndexOf("  ") >= 0 Then
                        sString = sString.Replace("  ", " ")
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Works on a local copy, so the caller's string stays as it was even though it is passed
    ''' ByRef. A string with no "&amp;" is returned unchanged without decoding.
    ''' </summary>
    Public Function s_ReplaceAllEscapedCharacters(ByRef sString As String) As String
        Dim sDecoded As String

        If sString.IndexOf("&") < 0 Then Return sString
        sDecoded = sString
        ReplaceAllEscapedCharacters(sDecoded)
        Return sDecoded
    End Function

    ''' <summary>
    ''' HtmlDecode turns named and numeric entities into their actual characters, so "&amp;quot;"
    ''' becomes a double quote here, not the apostrophe of the hand-written table.
    ''' </summary>
    Public Sub ReplaceAllEscapedCharacters(ByRef sString As String)
        ' created 23 Nov 2016
        If sString.IndexOf("&") >= 0 Then sString = WebUtility.HtmlDecode(sString)
    End Sub

    ''' <summary>
    ''' Builds a numbered list of first-line headers, each cut to iMaxChars. Columns 1 to 9 go on
    ''' separate lines, and from 10 on they are joined with "; " on the last line. With 12 columns
    ''' this gives "1 a" to "9 i" on nine lines, with "; 10 j; 11 k; 12 l" following the ninth. iCol
    ''' stops at iMaxCols, but iColCount holds the full field count. An empty first line, or an
    ''' empty file, leaves the result Nothing and iColCount 0.
    ''' </summary>
    Public Function s_ColumnHeaders(ByRef sFilename As String, Optional ByRef iColCount As Integer = Nothing, Optional ByVal iMaxChars As Integer = 13, Optional ByVal iMaxCols As Integer = 150) As String
        ' created 30 Jan 2013; updated 5 March 2013
        Dim srOpen As StreamReader, sLine As String, arLine() As String, iCol As Integer

        iColCount = 0
        srOpen = New StreamReader(sFilename)
        sLine = srOpen.ReadLine()
        If sLine = "" Then
        Else
            arLine = sLine.Split(CChar(vbTab))
            iColCount = arLine.Length
            s_ColumnHeaders = "1 " & s_ChopTextIfNecessary(arLine(0), iMaxChars)
            For iCol = 2 To UBound(arLine) + 1
                If iCol < 10 Then
                    s_ColumnHeaders = s_ColumnHeaders & vbCrLf & iCol & " " & s_ChopTextIfNecessary(arLine(iCol - 1), iMaxChars)
                Else
                    s_ColumnHeaders = s_ColumnHeaders & "; " & iCol & " " & s_ChopTextIfNecessary(arLine(iCol - 1), iMaxChars)
                End If
                If iCol >= iMaxCols Then Exit For
            Next iCol
        End If
        srOpen.Close()
        ' Lets the Windows Forms message loop run between file reads so the interface stays
        ' responsive.
        Application.DoEvents()
    End Function

    Public Function s_ColumnHeadersOfAnyFile(ByRef sFolder As String, Optional ByRef iColCount As Integer = Nothing, Optional ByVal iMaxChars As Integer = 13, Optional ByVal iMaxCols As Integer = 150) As String
        ' gets the column headng of the first txt file found in sFolder. Created 1 Sep 2014
        Dim arFilenames() As String

        ' Uses whichever .txt file GetFiles lists first. An empty folder gives an array with
        ' UBound -1, so "" is returned.
        arFilenames = Directory.GetFiles(sFolder, "*.txt")
        If UBound(arFilenames) < 0 Then Return ""
        Return s_ColumnHeaders(arFilenames(0), iColCount, iMaxChars, iMaxCols)
    End Function

    ''' <summary>
    ''' iRow counts from 1, while iCol is a 0-based index into the tab-split fields. So iRow 2, iCol
    ''' 0 gives the first field of the second line. A row past the end, or a column past the last
    ''' field, gives "".
    ''' </summary>
    Public Function s_CellValue(ByRef sFilename As String, ByVal iRow As Integer, ByVal iCol As Integer) As String
        ' created 30 Jan 2013
        Dim srOpen As StreamReader, sLine As String, arLine() As String
        Dim iRows As Integer

        srOpen = New StreamReader(sFilename)
        sLine = srOpen.ReadLine()
        iRows = 1
        s_CellValue = ""
        Do Until sLine Is Nothing
            If iRows = iRow Then
                arLine = sLine.Split(CChar(vbTab))
                If UBound(arLine) < iCol Then Exit Do
                s_CellValue = arLine(iCol)
                Exit Do
            Else
                sLine = srOpen.ReadLine()
                iRows = iRows + 1
            End If
        Loop
        srOpen.Close()
    End Function

    ''' <summary>
    ''' Keeps the first iMaxLen characters, so ("Temperature", 4) gives "Temp".
    ''' </summary>
    Public Function s_ChopTextIfNecessary(ByRef sText As String, ByVal iMaxLen As Integer) As String
        ' created 25 Jan 2013
        If sText.Length <= iMaxLen Then Return sText Else Return sText.Substring(0, iMaxLen)
    End Function

    ''' <summary>
    ''' Element 0 is skipped, so the list covers elements 1 to iLastElement. An iLastElement below 1
    ''' gives "".
    ''' </summary>
    Public Function s_ListArrayElementsSmall(ByRef sArray() As String, ByRef iLastElement As Integer) As String
        ' lists between Array(1) and Array(iLastElement) with crlf in between
        ' created 26 Aug 2006
        Dim i As Integer

        If iLastElement < 1 Then Return ""
        s_ListArrayElementsSmall = sArray(1)
        For i = 2 To iLastElement
            s_ListArrayElementsSmall = s_ListArrayElementsSmall & vbCrLf & sArray(i)
        Next i
    End Function

    ''' <summary>
    ''' Adds iOffset to each number, so "1,5" with -1 gives {0,4}. As with the column routine above,
    ''' entries with no leading number count as 0 before the offset.
    ''' </summary>
    Public Function i_ArrayOfIntegerFromListOfInteger(ByRef sListOfNumbers As String, sSeparator As String, iOffset As Integer) As Integer()
        ' v 4.0 created 28 Feb 2019
        Dim arList() As String, arNumbers() As Integer
        Dim i As Integer

        arList = sListOfNumbers.Split(CChar(sSeparator))
        If UBound(arList) < 0 Then Return Nothing
        ReDim arNumbers(UBound(arList))
        For i = 0 To UBound(arList)
            arNumbers(i) = CInt(Val(arList(i)) + iOffset)
        Next i
        Return arNumbers

    End Function

    ''' <summary>
    ''' Writes one full copy of the input's non-empty lines for each number from iFirstNumber to
    ''' iLastNumber, with sSearchText replaced in each line. For lines "q1 X" and "q2 X", search
    ''' "X", pattern "T£" and numbers 3 to 4, the output is "q1 T3", "q2 T3", "q1 T4", "q2 T4".
    ''' </summary>
    Public Sub DuplicateQueriesInRange(ByRef sInputFile As String, ByRef sSearchText As String, ByRef sReplaceTextPattern As String, iFirstNumber As Integer, iLastNumber As Integer, ByRef sOutputFile As String)
        ' replaces sSearchText with format of sReplaceTextPattern from iFirstNumber to iLastNumber, putting the results in sOutputFile
        ' where £ replaces first occurrence of subsequent number in sReplaceTextPattern
        Dim arLines() As String, iQueries As Integer, srOpen As StreamReader, iRow As Integer
        Dim iSubNum As Integer, iRepeat As Integer, sReplaceText As String, srWriteTo As StreamWriter

        If iFirstNumber > iLastNumber Then Exit Sub
        iQueries = i_CountLinesInFile(sInputFile, False)
        Application.DoEvents()
        If iQueries < 1 Then Exit Sub
        ReDim arLines(iQueries + 1)
        srOpen = New StreamReader(sInputFile)
        iRow = 1
        arLines(iRow) = srOpen.ReadLine()
        ' A blank line does not advance iRow, so the next read overwrites it; only non-empty lines
        ' are kept, from index 1 up.
        Do Until arLines(iRow) Is Nothing
            If arLines(iRow) = "" Then
            Else
                iRow = iRow + 1
            End If
            arLines(iRow) = srOpen.ReadLine()
        Loop
        srOpen.Close()
        ' The loop ends with iRow on the slot that holds Nothing, so one less is the number of
        ' lines kept.
        iRow = iRow - 1
        srWriteTo = New StreamWriter(sOutputFile)
        For iSubNum = iFirstNumber To iLastNumber
            ' replace subnum in sReplaceTextPattern with iSubNum to make sReplaceText
            sReplaceText = sReplaceTextPattern.Replace("£", CStr(iSubNum))
            For iRepeat = 1 To iRow
                srWriteTo.WriteLine(arLines(iRepeat).Replace(sSearchText, sReplaceText))
            Next iRepeat
        Next iSubNum
        srWriteTo.Close()
    End Sub

End Module
