' Text utilities: rewriting APA-style reference strings into three other citation layouts,
' compacting 1-based parallel arrays, joining suffix hyphens, stripping diacritics, truncating
' text at a marker, and several tab-separated file jobs. The file jobs follow one pattern. A
' header line is read first and usually copied, each later line is split on tabs, lines with too
' few fields are skipped, and values are found or added with i_GetTriePositionForString, whose
' returned position indexes parallel arrays. Where a lookup is built from one file and used on
' another, the building step has to run first. The sampling jobs give each line a random key, sort
' an index by those keys, and keep the first N lines per value.
Option Strict Off
Option Explicit On

Imports System
Imports VB = Microsoft.VisualBasic
Imports System.Text.RegularExpressions
Imports System.Text
Imports System.Globalization
Imports System.IO
Imports PelneRel.Sort
Imports PelneRel.Trie
Imports PelneRel.modBasicFileOperations

Partial Module TextProcessing
#Region "Reference formatting"
    ''' <summary>
    ''' Rewrites an APA reference in place, using positions found with IndexOf and LastIndexOf.
    ''' Example: Smith, J. &amp; Jones, K. (2010). A study of things. Journal of Stuff, 12(3),
    ''' 45-67. becomes Smith, J. and Jones, K. (2010). "A study of things", Journal of Stuff, v. 12,
    ''' n. 3, pp. 45-67. This is before anything ApaToEpdliAuthorList changes. Each early Exit Sub
    ''' keeps the edits made up to that point.
    ''' </summary>
    Public Sub ApaToEpdliRef(ByRef sReference As String)
        'Precondition: sReference has no leading and trailing spaces and no paragraph indent
        Dim iDatePos As Integer
        'find end of authors
        sReference = sReference.Trim()
        ' The first ")" followed by a period and a space ends the date; without it the reference
        ' is returned unchanged.
        iDatePos = sReference.IndexOf("). ") 'not '
        If iDatePos < 0 Then Return
        ' iDatePos is moved onto the period, so any later hit at or before it counts as part of
        ' the authors or date.
        iDatePos = iDatePos + 1
        ' Opens the title quote right after the date. The inserted character lies after iDatePos,
        ' so that position stays valid.
        sReference = sReference.Replace("). ", "). """)
        ApaToEpdliAuthorList(sReference)
        ' Chapter-in-book references: the period before " In " closes the title quote and the word
        ' becomes " In: ".
        If sReference.IndexOf(". In ") > 0 Then
            sReference = sReference.Replace(". In ", """. In: ")
        End If
        If sReference.IndexOf(". In ") > 0 Then
            sReference = sReference.Replace(". In: ", """. In: ")
        End If
        ' Puts each URL on its own line; the later search for "http" then finds the URL just after
        ' the inserted break.
        If sReference.IndexOf("http") > 0 Then
            sReference = sReference.Replace("http", vbCrLf + "http")
        End If
        ' A reference that already has "pp. " is treated as converted and is left after the quote
        ' and URL steps.
        If sReference.IndexOf("pp. ") > 0 Then
            Exit Sub 'already done
        End If
        ' 1a. find end of title
        Dim iEndOfTitlePos As Integer
        Dim iItalicsStartPos As Integer
        ' Starts at the final period, which normally ends the page range. When a URL is present,
        ' the last period at or before the URL start is used instead, so periods inside the URL
        ' are ignored.
        iEndOfTitlePos = sReference.LastIndexOf(".") '. after name of journal or book
        iItalicsStartPos = sReference.IndexOf("http")
        If iItalicsStartPos > 0 Then
            iEndOfTitlePos = sReference.LastIndexOf(".", iItalicsStartPos) '. after name of book
        End If
        'check last sentence-ending full stop
        Dim iLastFullStopPos As Integer
        ' Searching backward from two characters before that period skips a period right next to
        ' it. The hit is taken as the period ending the title. In the example the search starts
        ' inside "45-67" and finds the period after "things".
        iLastFullStopPos = sReference.LastIndexOf(".", iEndOfTitlePos - 2) 'look for full stop before date or number in brackets
        ' A hit at or before iDatePos is the date's own period, so the title has no closing period
        ' of its own. A question mark is then taken as the title end, and with neither the
        ' reference is left as it is.
        If iLastFullStopPos < 0 OrElse iLastFullStopPos <= iDatePos Then
            iLastFullStopPos = sReference.LastIndexOf("?") '? after name of book
            If iLastFullStopPos < 0 OrElse iLastFullStopPos <= iDatePos Then
                Exit Sub ' alarm: either book not terminated or unexpected reference format
            Else
                ' "Is it true? Journal, 1(2), 3-4." gives "Is it true?", Journal, 1(2), 3-4. with
                ' the question mark kept inside the quotes.
                sReference = sReference.Substring(0, iLastFullStopPos) + "?""," + sReference.Substring(iLastFullStopPos + 1)
            End If
        Else
            ' The title period becomes a closing quote plus comma. iLastFullStopPos now marks that
            ' quote, and volume commas must lie after it.
            sReference = sReference.Substring(0, iLastFullStopPos) + """," + sReference.Substring(iLastFullStopPos + 1)
        End If
        'replace & with and in authors
        Dim iScorePos As Integer
        ' The swap is made only when the first " & " lies in the author part, before iDatePos.
        ' String.Replace then changes every " & " in the string, including any in the title.
        iScorePos = sReference.IndexOf(" & ")
        If iScorePos > 0 AndAlso iScorePos < iDatePos Then
            sReference = sReference.Replace(" & ", " and ")
        End If

        ' 1b. find end of volume (if any)
        Dim iEndOfVolPos As Integer
        Dim iStartOfVolPos As Integer

        ' Volume data is recognised by the last two commas both lying after the title end. The
        ' last comma precedes the pages, and the one before it precedes the volume. If either is
        ' missing, the method stops without volume formatting.
        iEndOfVolPos = sReference.LastIndexOf(",") '. after name of book
        If iEndOfVolPos < iLastFullStopPos Then Exit Sub 'no volume info
        iStartOfVolPos = sReference.LastIndexOf(",", iEndOfVolPos - 1)
        If iStartOfVolPos < iLastFullStopPos Then Exit Sub 'no volume info
        ' The comma before the pages is replaced by ", pp.", so the original space stays before
        ' the numbers: ", 45-67." becomes ", pp. 45-67."
        sReference = sReference.Substring(0, iEndOfVolPos) + ", pp." + sReference.Substring(iEndOfVolPos + 1)
        ' 1c. delete bracketed issue after volume
        Dim iCloseBracketPos As Integer
        Dim iOpenBracketPos As Integer
        ' A ")" after the title end can only belong to an issue, as in "12(3)", and it is deleted.
        ' With no issue, the last ")" is the date's, which lies before the title and is kept.
        iCloseBracketPos = sReference.LastIndexOf(")")
        If iCloseBracketPos > iLastFullStopPos Then
            sReference = sReference.Substring(0, iCloseBracketPos) + sReference.Substring(iCloseBracketPos + 1)
        End If
        iOpenBracketPos = sReference.LastIndexOf("(")
        ' The "(" must lie between the volume comma and the deleted ")". This rules out the date's
        ' "(" when there is no issue. "12(3" then becomes "12, n. 3". iCloseBracketPos still holds
        ' its value from before the deletion, and the "(" lies before it.
        If iOpenBracketPos > iStartOfVolPos AndAlso iOpenBracketPos < iCloseBracketPos AndAlso iCloseBracketPos > iLastFullStopPos Then
            sReference = sReference.Substring(0, iCloseBracketPos) + sReference.Substring(iCloseBracketPos)
            sReference = sReference.Substring(0, iOpenBracketPos) + ", n. " + sReference.Substring(iOpenBracketPos + 1)
        End If
        ' The volume prefix is inserted last because it sits before every other position used
        ' above, and inserting it earlier would shift them. "Stuff, 12" becomes "Stuff, v. 12".
        sReference = sReference.Substring(0, iStartOfVolPos) + ", v." + sReference.Substring(iStartOfVolPos + 1)
        ' Any space left before a comma is split so that the comma starts a new line.
        If sReference.IndexOf(" ,") > 0 Then sReference = sReference.Replace(" ,", vbCrLf + ",")
    End Sub
    ''' <summary>
    ''' Runs the same position steps as ApaToEpdliRef but has no author-list, " In " or URL
    ''' handling, and uses other markers. Example: Smith, J. &amp; Jones, K. (2010). A study of
    ''' things. Journal of Stuff, 12(3), 45-67. becomes Smith, J. and Jones, K. (2010), "A study of
    ''' things", Journal of Stuff, Vol. 12 No. 3, pp. 45-67.
    ''' </summary>
    Public Sub ApaToEmeraldRef(ByRef sReference As String)
        'Precondition: sReference has no leading and trailing spaces and no paragraph indent
        Dim iDatePos As Integer
        'find end of authors
        sReference = sReference.Trim()
        iDatePos = sReference.IndexOf("). ") 'not '
        If iDatePos < 0 Then Return
        iDatePos = iDatePos + 1
        ' The date's period becomes a comma and the title quote opens. The string grows by one
        ' character after iDatePos, which now points at the new comma.
        sReference = sReference.Replace("). ", "), """)
        If sReference.IndexOf("pp. ") > 0 Then
            Exit Sub 'already done
        End If
        ' 1a. find end of title
        Dim iEndOfTitlePos As Integer
        Dim iItalicsStartPos As Integer
        iEndOfTitlePos = sReference.LastIndexOf(".") '. after name of journal or book
        iItalicsStartPos = sReference.IndexOf("http")
        If iItalicsStartPos > 0 Then
            iEndOfTitlePos = sReference.LastIndexOf(".", iItalicsStartPos) '. after name of book
        End If
        'check last sentence-ending full stop
        Dim iLastFullStopPos As Integer
        ' As in ApaToEpdliRef, the search starts two characters before the final period so that
        ' the period ending the title is found, not the one ending the pages.
        iLastFullStopPos = sReference.LastIndexOf(".", iEndOfTitlePos - 2) 'look for full stop before date or number in brackets
        If iLastFullStopPos < 0 OrElse iLastFullStopPos <= iDatePos Then
            iLastFullStopPos = sReference.LastIndexOf("?") '? after name of book
            If iLastFullStopPos < 0 OrElse iLastFullStopPos <= iDatePos Then
                Exit Sub ' alarm: either book not terminated or unexpected reference format
            Else
                sReference = sReference.Substring(0, iLastFullStopPos) + "?""," + sReference.Substring(iLastFullStopPos + 1)
            End If
        Else
            sReference = sReference.Substring(0, iLastFullStopPos) + """," + sReference.Substring(iLastFullStopPos + 1)
        End If
        'replace & with and in authors
        Dim iScorePos As Integer
        iScorePos = sReference.IndexOf(" & ")
        If iScorePos > 0 AndAlso iScorePos < iDatePos Then
            sReference = sReference.Replace(" & ", " and ")
        End If

        ' 1b. find end of volume (if any)
        Dim iEndOfVolPos As Integer
        Dim iStartOfVolPos As Integer

        iEndOfVolPos = sReference.LastIndexOf(",") '. after name of book
        If iEndOfVolPos < iLastFullStopPos Then Exit Sub 'no volume info
        iStartOfVolPos = sReference.LastIndexOf(",", iEndOfVolPos - 1)
        If iStartOfVolPos < iLastFullStopPos Then Exit Sub 'no volume info
        ' ", 45-67." becomes ", pp. 45-67."; the original space after the comma is kept.
        sReference = sReference.Substring(0, iEndOfVolPos) + ", pp." + sReference.Substring(iEndOfVolPos + 1)
        ' 1c. delete bracketed issue after volume
        Dim iCloseBracketPos As Integer
        Dim iOpenBracketPos As Integer
        iCloseBracketPos = sReference.LastIndexOf(")")
        If iCloseBracketPos > iLastFullStopPos Then
            sReference = sReference.Substring(0, iCloseBracketPos) + sReference.Substring(iCloseBracketPos + 1)
        End If
        iOpenBracketPos = sReference.LastIndexOf("(")
        If iOpenBracketPos > iStartOfVolPos AndAlso iOpenBracketPos < iCloseBracketPos AndAlso iCloseBracketPos > iLastFullStopPos Then
            sReference = sReference.Substring(0, iCloseBracketPos) + sReference.Substring(iCloseBracketPos)
            ' The issue joins the volume as " No. 3" with no comma before it, giving "12 No. 3".
            sReference = sReference.Substring(0, iOpenBracketPos) + " No. " + sReference.Substring(iOpenBracketPos + 1)
        End If
        ' Inserted last because it lies before every other position used, so inserting it earlier
        ' would shift them. "Stuff, 12" becomes "Stuff, Vol. 12".
        sReference = sReference.Substring(0, iStartOfVolPos) + ", Vol." + sReference.Substring(iStartOfVolPos + 1)
    End Sub
    ''' <summary>
    ''' Third layout: single quotes around the title, no period after the date, the issue written
    ''' after a slash and a colon before the pages. Example: Smith, J. &amp; Jones, K. (2010). A
    ''' study of things. Journal of Stuff, 12(3), 45-67. becomes Smith, J. and Jones, K. (2010) 'A
    ''' study of things', Journal of Stuff, 12/3: 45-67.
    ''' </summary>
    Public Sub ApaToOxhumsRef(ByRef sReference As String)
        'Precondition: sReference has no leading and trailing spaces and no paragraph indent
        Dim iDatePos As Integer
        'find end of authors
        sReference = sReference.Trim()
        iDatePos = sReference.IndexOf("). ") 'not '
        If iDatePos < 0 Then Return
        iDatePos = iDatePos + 1
        ' ") '" is the same length as the text it replaces, so no position after the date shifts.
        ' The period after the date is dropped.
        sReference = sReference.Replace("). ", ") '")
        ' 1a. find end of title
        Dim iEndOfTitlePos As Integer
        Dim iItalicsStartPos As Integer
        iEndOfTitlePos = sReference.LastIndexOf(".") '. after name of journal or book
        iItalicsStartPos = sReference.IndexOf("http")
        If iItalicsStartPos > 0 Then
            iEndOfTitlePos = sReference.LastIndexOf(".", iItalicsStartPos) '. after name of book
        End If
        'check last sentence-ending full stop
        Dim iLastFullStopPos As Integer
        iLastFullStopPos = sReference.LastIndexOf(".", iEndOfTitlePos - 2) 'look for full stop before date or number in brackets
        If iLastFullStopPos < 0 OrElse iLastFullStopPos <= iDatePos Then
            iLastFullStopPos = sReference.LastIndexOf("?") '? after name of book
            If iLastFullStopPos < 0 OrElse iLastFullStopPos <= iDatePos Then
                Exit Sub ' alarm: either book not terminated or unexpected reference format
            Else
                ' A title ending in a question mark keeps it inside the quotes, followed by a
                ' closing quote and a comma.
                sReference = sReference.Substring(0, iLastFullStopPos) + "?'," + sReference.Substring(iLastFullStopPos + 1)
            End If
        Else
            sReference = sReference.Substring(0, iLastFullStopPos) + "'," + sReference.Substring(iLastFullStopPos + 1)
        End If
        'replace & with and in authors
        Dim iScorePos As Integer
        iScorePos = sReference.IndexOf(" & ")
        If iScorePos > 0 AndAlso iScorePos < iDatePos Then
            sReference = sReference.Replace(" & ", " and ")
        End If

        ' 1b. find end of volume (if any)
        Dim iEndOfVolPos As Integer
        Dim iStartOfVolPos As Integer

        iEndOfVolPos = sReference.LastIndexOf(",") '. after name of book
        If iEndOfVolPos < iLastFullStopPos Then Exit Sub 'no volume info
        iStartOfVolPos = sReference.LastIndexOf(",", iEndOfVolPos - 1)
        If iStartOfVolPos < iLastFullStopPos Then Exit Sub 'no volume info
        ' The comma before the pages becomes a colon: "12(3), 45-67." becomes "12(3): 45-67."
        sReference = sReference.Substring(0, iEndOfVolPos) + ":" + sReference.Substring(iEndOfVolPos + 1)
        ' 1c. delete bracketed issue after volume
        Dim iCloseBracketPos As Integer
        Dim iOpenBracketPos As Integer
        iCloseBracketPos = sReference.LastIndexOf(")")
        If iCloseBracketPos > iLastFullStopPos Then
            sReference = sReference.Substring(0, iCloseBracketPos) + sReference.Substring(iCloseBracketPos + 1)
        End If
        iOpenBracketPos = sReference.LastIndexOf("(")
        ' The "(" must lie after the volume comma, which rules out the date's bracket. "12(3:"
        ' becomes "12/3:" and the volume comma is kept, since no volume prefix is added.
        If iOpenBracketPos > iStartOfVolPos AndAlso iOpenBracketPos < iCloseBracketPos AndAlso iCloseBracketPos > iLastFullStopPos Then
            sReference = sReference.Substring(0, iCloseBracketPos) + sReference.Substring(iCloseBracketPos)
            sReference = sReference.Substring(0, iOpenBracketPos) + "/" + sReference.Substring(iOpenBracketPos + 1)
        End If
    End Sub
#End Region
#Region "Counting arrays"
    ''' <summary>
    ''' Compacts 1-based parallel arrays in place. It drops each entry whose first-array value is
    ''' zero, keeps order, and moves the matching entries of iArray2 and iArray3 with it. Index 0 is
    ''' never read. Slots after the new count keep their old values. Example: positions 1 to 4
    ''' holding 0, 5, 0, 7 with count 4 end as 5, 7, 0, 7 with count 2.
    ''' </summary>
    Public Sub RemoveZeroEntriesFromArray(ByRef iArrayToRemoveZerosFrom() As Integer, _
                                          ByRef iArray2() As Integer, ByRef iArray3() As Integer, _
                                          ByRef iArrayCount As Integer)
        Dim i As Integer
        Dim iNonZeroEntryCount As Integer
        For i = 1 To iArrayCount
            If iArrayToRemoveZerosFrom(i) <> 0 Then
                iNonZeroEntryCount = iNonZeroEntryCount + 1
                ' While no zero has been seen, source and destination are the same slot, so
                ' copying is skipped.
                If i <> iNonZeroEntryCount Then
                    iArrayToRemoveZerosFrom(iNonZeroEntryCount) = iArrayToRemoveZerosFrom(i)
                    iArray2(iNonZeroEntryCount) = iArray2(i)
                    iArray3(iNonZeroEntryCount) = iArray3(i)
                End If
            End If
        Next i
        iArrayCount = iNonZeroEntryCount
    End Sub
    ''' <summary>
    ''' Double overload with the same rules. The zero test is exact, so a tiny nonzero value such as
    ''' 1E-300 is kept.
    ''' </summary>
    Public Sub RemoveZeroEntriesFromArray(ByRef fArrayToRemoveZerosFrom() As Double, _
                                      ByRef iArray2() As Integer, ByRef iArray3() As Integer, _
                                      ByRef iArrayCount As Integer)
        Dim i As Integer
        Dim iNonZeroEntryCount As Integer
        For i = 1 To iArrayCount
            If fArrayToRemoveZerosFrom(i) <> 0 Then
                iNonZeroEntryCount = iNonZeroEntryCount + 1
                If i <> iNonZeroEntryCount Then
                    fArrayToRemoveZerosFrom(iNonZeroEntryCount) = fArrayToRemoveZerosFrom(i)
                    iArray2(iNonZeroEntryCount) = iArray2(i)
                    iArray3(iNonZeroEntryCount) = iArray3(i)
                End If
            End If
        Next i
        iArrayCount = iNonZeroEntryCount
    End Sub
#End Region
    ''' <summary>
    ''' Joins a term split by exactly one hyphen when the part after the hyphen exactly matches,
    ''' case-sensitively, a suffix in the list. "care-less" becomes "careless", while "well-known"
    ''' and "re-un-ion" stay as they are. The Static array is built once and shared by all calls.
    ''' </summary>
    Public Sub RemoveHyphenIfSingleTermSplitByHyphen(ByRef sTerm As String)
        Static sLetterAfterHyphen() As String = {"able", "ible", "al", "ial", "ed", "en", "er", "est", _
            "ful", "ic", "ing", "ish", "ive", "less", "ly", "ment", "ness", "ous", _
            "us", "s", "es", "tion"}
        Dim sTermSplit() As String
        If Not sTerm.Contains("-") Then Exit Sub
        sTermSplit = sTerm.Split(CChar("-"))
        ' Two or more hyphens give more than two parts and leave the term unchanged. A leading
        ' hyphen, as in "-less", gives an empty first part and becomes "less".
        If sTermSplit.Length <> 2 Then Exit Sub
        If sLetterAfterHyphen.Contains(sTermSplit(1)) Then
            sTerm = sTerm.Replace("-", "")
        End If
    End Sub
#Region "Truncating texts"
    ''' <summary>
    ''' Returns sText cut at the last sEndMarker found searching backward from index iLengthMax,
    ''' with the marker excluded, so the result has at most iLengthMax characters. Example: "alpha
    ''' beta gamma" with limit 10 and marker " " finds the space at index 10 and returns "alpha
    ''' beta". Nothing, or text within the limit, is returned as it is. With no marker in range the
    ''' result is "".
    ''' </summary>
    Public Function s_TruncateBeforeCharacter(ByRef sText As String, ByVal iLengthMax As Integer, ByRef sEndMarker As String) As String
        'truncates sText if needed in position before iLengthMax to end on character sEndMarker, thereby removing that character
        Dim iEndPosn As Integer
        If sText Is Nothing OrElse sText.Length <= iLengthMax Then Return sText
        iEndPosn = sText.LastIndexOf(sEndMarker, iLengthMax)
        If iEndPosn < 0 Then
            Return ""
        Else
            Return sText.Substring(0, iEndPosn)
        End If
    End Function
    ''' <summary>
    ''' In-place form of s_TruncateBeforeCharacter with the same rules; the result is assigned back
    ''' to sText.
    ''' </summary>
    Public Sub TruncateBeforeCharacter(ByRef sText As String, ByVal iLengthMax As Integer, ByRef sEndMarker As String)
        'truncates sText if needed in position before iLengthMax to end on character sEndMarker, thereby removing that character
        Dim iEndPosn As Integer
        If sText Is Nothing OrElse sText.Length <= iLengthMax Then Exit Sub
        iEndPosn = sText.LastIndexOf(sEndMarker, iLengthMax)
        If iEndPosn < 0 Then
            sText = ""
        Else
            sText = sText.Substring(0, iEndPosn)
        End If
    End Sub
#End Region
    ''' <summary>
    ''' Fills blank channel-ID and title columns of a tab-separated comment file. ReadVideoInfFile
    ''' first builds a video-ID lookup with parallel channel and title arrays.
    ''' ReplaceFirstTwoColumnsWhenBlank then uses that lookup on the comment file, writing complete
    ''' and incomplete lines to separate files. iUpdatedCount is added to, not reset, so the caller
    ''' sets its start value.
    ''' </summary>
    Public Sub FillBlanksInCommentFileFromVidInfoFile(ByRef sVideoInfFile As String, ByVal iVideoIdCol As Integer, ByVal iChannelIdCol As Integer, _
                                                      ByVal iVideoTitleCol As Integer, _
                                                      ByRef sChannelInfFile As String, _
                                                      ByVal iCommentVideoIdCol As Integer, ByVal iCommentChannelIdCol As Integer, _
                                                      ByVal iCommentVideoTitleCol As Integer, _
                                                      ByRef sCompleteOutput As String, ByRef sIncompleteOuput As String, _
                                                      ByRef iUpdatedCount As Integer, ByVal iNotUpdatedCount As Integer)
        ' Each data line needs a slot above index 0; counting the lines and adding one leaves room
        ' to spare. DoEvents lets the interface process pending messages after the count.
        Dim iVideoIdCount As Integer = i_CountLinesInFile(sVideoInfFile, False) + 1
        Application.DoEvents()
        Dim sVideoId(iVideoIdCount) As String
        Dim sVideoChannelId(iVideoIdCount) As String
        Dim sVideoTitle(iVideoIdCount) As String
        Dim iVideoIdLessPtr(iVideoIdCount) As Integer
        Dim iVideoIdMorePtr(iVideoIdCount) As Integer
        ' Starts at zero and is passed as the entry count. After ReadVideoInfFile it holds the
        ' number of IDs in the lookup, which bounds the search in the next step.
        Dim iVideoIdPosn As Integer
        ReadVideoInfFile(sVideoInfFile, iVideoIdCol, iChannelIdCol, iVideoTitleCol, _
                         sVideoId, sVideoChannelId, sVideoTitle, _
                          iVideoIdLessPtr, iVideoIdMorePtr, iVideoIdPosn)

        ReplaceFirstTwoColumnsWhenBlank(sChannelInfFile, iCommentChannelIdCol, iCommentVideoTitleCol, iCommentVideoIdCol, _
                        sVideoId, sVideoChannelId, sVideoTitle, _
                        iVideoIdLessPtr, iVideoIdMorePtr, iVideoIdPosn, _
                        sCompleteOutput, sIncompleteOuput, iUpdatedCount, iNotUpdatedCount)

    End Sub
    ''' <summary>
    ''' Copies the header to both outputs. Each comment line with a channel ID or title already set
    ''' goes to the complete file unchanged. For any other line the video ID is looked up: a hit
    ''' fills both columns and goes to the complete file, and a miss goes unchanged to the
    ''' incomplete file. Both writers are closed at the end.
    ''' </summary>
    Private Sub ReplaceFirstTwoColumnsWhenBlank(ByRef sChannelInfFile As String, ByVal iCommentChannelIdCol As Integer, ByVal iCommentVideoTitleCol As Integer, ByVal iCommentVideoIdCol As Integer, _
                                                ByRef sVideoId() As String, ByRef sVideoChannelId() As String, ByRef sVideoTitle() As String, _
                                                ByRef iVideoIdLessPtr() As Integer, ByRef iVideoIdMorePtr() As Integer, ByRef iVideoIdCount As Integer, _
                                                ByRef sCompleteOutput As String, ByRef sIncompleteOuput As String, ByRef iUpdatedCount As Integer, ByVal iNotUpdatedCount As Integer)
        Dim fReadChannelInf As New StreamReader(sChannelInfFile)
        Dim fWriteCompleteChannelInf As New StreamWriter(sCompleteOutput)
        Dim fWriteIncompleteChannelInf As New StreamWriter(sIncompleteOuput)
        Dim sInputLine As String
        Dim sChannelIdLine() As String
        Dim iVideoIdPosn As Integer

        sInputLine = fReadChannelInf.ReadLine 'header
        If sInputLine IsNot Nothing Then
            fWriteCompleteChannelInf.WriteLine(sInputLine)
            fWriteIncompleteChannelInf.WriteLine(sInputLine)
            sInputLine = fReadChannelInf.ReadLine
        End If
        Do Until sInputLine Is Nothing
            sChannelIdLine = sInputLine.Split(vbTab)
            ' Lines with fewer fields than the video-ID column needs are written to neither
            ' output.
            If UBound(sChannelIdLine) < iCommentVideoIdCol Then
                'short line, so just skip
            ElseIf sChannelIdLine(iCommentChannelIdCol) <> "" OrElse sChannelIdLine(iCommentVideoTitleCol) <> "" Then
                'non-blank value already assigned
                fWriteCompleteChannelInf.WriteLine(sInputLine)
            Else
                ' The lookup gives 0 when the video ID is not found.
                iVideoIdPosn = i_GetTriePositionForString(sChannelIdLine(iCommentVideoIdCol), sVideoId, iVideoIdLessPtr, iVideoIdMorePtr, iVideoIdCount, True)
                ' A position of 0 means the video ID is not in the lookup.
                If iVideoIdPosn <= 0 Then
                    fWriteIncompleteChannelInf.WriteLine(sInputLine)
                    iNotUpdatedCount = iNotUpdatedCount + 1
                Else
                    sChannelIdLine(iCommentChannelIdCol) = sVideoChannelId(iVideoIdPosn)
                    sChannelIdLine(iCommentVideoTitleCol) = sVideoTitle(iVideoIdPosn)
                    ' The line is rebuilt from the edited fields, so it is written through
                    ' WriteArrayToTabSeparatedFile rather than as the original text.
                    WriteArrayToTabSeparatedFile(sChannelIdLine, fWriteCompleteChannelInf)
                    iUpdatedCount = iUpdatedCount + 1
                End If
            End If
            sInputLine = fReadChannelInf.ReadLine
        Loop
        fReadChannelInf.Close()
        fWriteCompleteChannelInf.Close()
        fWriteIncompleteChannelInf.Close()

    End Sub
    ''' <summary>
    ''' Builds the video-ID lookup. It skips the header and any line without a title column, adds
    ''' each ID with the last argument False, and stores the channel ID and title at the returned
    ''' position. A later line that maps to the same position overwrites the earlier values.
    ''' iYouTubeIdCount is the entry count, which the caller then uses as the lookup size.
    ''' </summary>
    Private Sub ReadVideoInfFile(ByRef sVideoInfFile As String, ByVal iVideoIdCol As Integer, ByVal iChannelIdCol As Integer, ByVal iVideoTitleCol As Integer, _
                                 ByRef sYouTubeId() As String, ByRef sVideoChannelId() As String, _
                                 ByRef sVideoTitle() As String, ByRef iYouTubeIdLessPtr() As Integer, ByRef iYouTubeIdMorePtr() As Integer, _
                                  ByRef iYouTubeIdCount As Integer)
        Dim fReadVideoInf As New StreamReader(sVideoInfFile)
        Dim sInputLine As String
        Dim sCurrentVideoLine() As String
        Dim i As Integer

        sInputLine = fReadVideoInf.ReadLine 'header
        If sInputLine IsNot Nothing Then
            sInputLine = fReadVideoInf.ReadLine
        End If
        Do Until sInputLine Is Nothing
            sCurrentVideoLine = sInputLine.Split(vbTab)
            If UBound(sCurrentVideoLine) < iVideoTitleCol Then
                'errant line
            Else
                i = i_GetTriePositionForString(sCurrentVideoLine(iVideoIdCol), sYouTubeId, iYouTubeIdLessPtr, iYouTubeIdMorePtr, iYouTubeIdCount, False)
                sVideoChannelId(i) = sCurrentVideoLine(iChannelIdCol)
                sVideoTitle(i) = sCurrentVideoLine(iVideoTitleCol)
            End If
            sInputLine = fReadVideoInf.ReadLine
        Loop
        fReadVideoInf.Close()

    End Sub

#Region "Random samples of texts"
    ''' <summary>
    ''' Samples iSampleSize random lines for each value of column iCol, counting only values with at
    ''' least that many lines. The number of such values is shown through LookBusyAgain. The value
    ''' lookup built by IdentifyColumnsWithNEntries is reused by SaveRandomLinesFromNamedColumns, so
    ''' both must run in this order on the same file and column.
    ''' </summary>
    Public Sub RandomlyCopyNLinesFromColumns(ByRef sOpenFile As String, ByVal iCol As Integer, ByVal iSampleSize As Integer, _
                                             ByRef sSaveFile As String, ByRef frmSearch As Search)
        'Uses the method for selecting the first n lines only after a random sort of lines
        Dim sColsWithNvalues() As String
        Dim sColValue() As String
        Dim iColValueLessPtr() As Integer
        Dim iColValueMorePtr() As Integer
        Dim iColValueFreq() As Integer
        Dim iColValueCount As Integer
        IdentifyColumnsWithNEntries(sOpenFile, iCol, iSampleSize, sColsWithNvalues, sColValue, iColValueLessPtr, iColValueMorePtr, iColValueFreq, iColValueCount)
        Dim iColsWithNvaluesCount As Integer = 0
        ' sColsWithNvalues is zero-based, or Nothing when no value qualifies, hence UBound + 1 or
        ' 0.
        If sColsWithNvalues IsNot Nothing Then iColsWithNvaluesCount = UBound(sColsWithNvalues) + 1
        LookBusyAgain("Found " & CStr(iColsWithNvaluesCount) & " column values with " & CStr(iSampleSize) & " entries", _
                      frmSearch, 0, 0)
        SaveRandomLinesFromNamedColumns(sOpenFile, iCol, iSampleSize, sColValue, iColValueLessPtr, iColValueMorePtr, iColValueFreq, iColValueCount, sSaveFile)

    End Sub
    ''' <summary>
    ''' Counts the values of column iCol with CountFrequencyOfTextsInColumnN and returns those seen
    ''' at least iMinSampleSize times as a zero-based array, or Nothing. The 1-based frequency array
    ''' is read twice, first to size the result and then to fill it in lookup order. Example:
    ''' frequencies 5, 2 and 7 with a minimum of 5 give a two-element array of the first and third
    ''' values.
    ''' </summary>
    Public Sub IdentifyColumnsWithNEntries(ByRef sOpenFile As String, ByVal iCol As Integer, ByVal iMinSampleSize As Integer, _
                                          ByRef sColumnsWithNEntries() As String, _
                                          ByRef sColValue() As String, ByRef iColValueLessPtr() As Integer, _
                                          ByRef iColValueMorePtr() As Integer, ByRef iColValueFreq() As Integer, _
                                          ByRef iColValueCount As Integer)
        Dim iNColumns As Integer
        Dim i, j As Integer
        'count unique values (if any) with at least N occurrences
        CountFrequencyOfTextsInColumnN(sOpenFile, iCol, True, sColValue, iColValueLessPtr, iColValueMorePtr, iColValueFreq, iColValueCount)

        For i = 1 To iColValueCount
            If iColValueFreq(i) >= iMinSampleSize Then iNColumns = iNColumns + 1
        Next i
        If iNColumns = 0 Then
            sColumnsWithNEntries = Nothing
        Else
            ReDim sColumnsWithNEntries(iNColumns - 1)
            j = -1
            For i = 1 To iColValueCount
                If iColValueFreq(i) >= iMinSampleSize Then
                    j = j + 1
                    sColumnsWithNEntries(j) = sColValue(i)
                End If
            Next i
        End If
    End Sub
    ''' <summary>
    ''' Reads every line into sLine, with the header in slot 0. A data line whose value meets
    ''' iSampleSize keeps its slot with a random key and its value position; otherwise i steps back
    ''' so the next line overwrites that slot. Lines with too few fields keep their slot with key 0
    ''' and value position 0. Slots are then ordered by key and the first iSampleSize for each value
    ''' are written, so output order is random.
    ''' </summary>
    Public Sub SaveRandomLinesFromNamedColumns(ByRef sOpenFile As String, ByVal iCol As Integer, ByVal iSampleSize As Integer, _
                                           ByRef sColValue() As String, ByRef iColValueLessPtr() As Integer, _
                                           ByRef iColValueMorePtr() As Integer, ByRef iColValueFreq() As Integer, _
                                           ByVal iColValueCount As Integer, ByRef sSaveFile As String)
        Dim iLineCount As Integer = i_CountLinesInFile(sOpenFile, False)
        ' Fewer than two counted lines means there is no data line below a header, so nothing is
        ' written.
        If iLineCount < 2 Then Exit Sub
        Dim i As Integer
        Dim j As Integer
        ' The extra slot holds the final Nothing from ReadLine that ends the loop.
        Dim sLine(iLineCount + 1) As String
        Dim sValue() As String
        Dim fRandom(iLineCount) As Double
        Dim bSaveOK(iLineCount) As Boolean
        Dim iColValuePosn(iLineCount) As Integer
        Dim iColValueSampledFreq(iColValueCount) As Integer
        Dim fSampledFile As StreamWriter
        Dim iOldIndex() As Integer

        'save lines
        Dim fRead As New StreamReader(sOpenFile)
        ' Slot 0 receives the header, and data lines start at slot 1.
        sLine(i) = fRead.ReadLine
        If sLine(i) IsNot Nothing Then
            i = i + 1
            sLine(i) = fRead.ReadLine
        End If
        Do Until sLine(i) Is Nothing
            sValue = sLine(i).Split(vbTab)
            If UBound(sValue) >= iCol Then
                Dim iPosn As Integer = i_GetTriePositionForString(sValue(iCol), sColValue, iColValueLessPtr, iColValueMorePtr, iColValueCount, False)
                If iColValueFreq(iPosn) >= iSampleSize Then
                    iColValuePosn(i) = iPosn
                    fRandom(i) = VB.Rnd()
                Else
                    i = i - 1
                End If
            End If
            i = i + 1
            sLine(i) = fRead.ReadLine
        Loop
        fRead.Close()
        ' i points at the slot holding Nothing, so stepping back gives the number of kept lines.
        ' With none, no output file is created.
        i = i - 1
        If i < 1 Then Exit Sub
        ReDim iOldIndex(i)
        For j = 1 To i
            iOldIndex(j) = j
        Next j
        ' After the index sort, iOldIndex lists the kept slots in key order, so reading them in
        ' that order samples at random.
        QuickSortDoubleViaIndex(fRandom, iOldIndex, 1, i)
        'sort random numbers and save the first iSampleSize values for each column value
        fSampledFile = New StreamWriter(sSaveFile)
        fSampledFile.WriteLine(sLine(0)) 'header
        For j = 1 To i
            ' iColValueSampledFreq counts the lines written for each value. Once a value's count
            ' reaches iSampleSize, its remaining lines are skipped; with a sample size of 2 and
            ' three lines of value A, only the first two in key order are written.
            If iColValueSampledFreq(iColValuePosn(iOldIndex(j))) < iSampleSize Then
                fSampledFile.WriteLine(sLine(iOldIndex(j)))
                iColValueSampledFreq(iColValuePosn(iOldIndex(j))) += 1
            End If
        Next j
        fSampledFile.Close()

    End Sub
    ''' <summary>
    ''' sColValueNumber holds pairs, with the value at an even index and the number of lines wanted
    ''' at the next index. Lines are chosen in random order until each value's number is used up,
    ''' and are then written with the header in their original file order.
    ''' </summary>
    Public Sub CopyRandomLinesForEachColValue(ByRef sSourceFile As String, ByRef sColValueNumber() As String, _
                                               ByVal iCol As Integer, ByRef sSaveFile As String, ByRef frmSearch As Search)
        Dim iLineCount As Integer = i_CountLinesInFile(sSourceFile, False) + 1
        ' UBound/2 is floating division and CInt rounds half to even. UBound 5 (three pairs) gives
        ' 3.5, rounded to 4, and UBound 3 (two pairs) gives 2.5, rounded to 2. Either way the
        ' arrays have a slot per pair above index 0.
        Dim iColValueCount As Integer = CInt(UBound(sColValueNumber) / 2 + 1)
        Dim i As Integer, s As Integer
        Dim sColValue(iColValueCount) As String
        Dim iColFrq(iColValueCount) As Integer
        Dim iColValueLessPtr(iColValueCount) As Integer
        Dim iColValueMorePtr(iColValueCount) As Integer
        Dim iColRecordCount As Integer
        ' Each value is stored with its wanted count. iColFrq then serves as the remaining quota
        ' for each value, and iColRecordCount as the number of entries.
        For i = 0 To UBound(sColValueNumber) Step 2
            Trie.i_GetTriePositionForStringAndRecordCount(sColValueNumber(i), CInt(Val(sColValueNumber(i + 1))), sColValue, iColFrq, iColValueLessPtr, iColValueMorePtr, iColRecordCount)
        Next i
        Dim sColValueString(iLineCount) As String, iColValueFile(iLineCount) As Integer
        Dim sTieBreaker(iLineCount) As Double
        Dim iFileRecordCount As Integer
        ReadColumnOfFile(sSourceFile, iCol, sColValueString, iFileRecordCount, iLineCount)
        'put lines in random order
        For i = 1 To iFileRecordCount
            sTieBreaker(i) = VB.Rnd()
            iColValueFile(i) = i
        Next i
        Sort.QuickSortDoubleViaIndex(sTieBreaker, iColValueFile, 1, iFileRecordCount)
        Dim bIncludeThisLine(iFileRecordCount) As Boolean
        ' In random order, a record is chosen when its value is in the list (position above 0) and
        ' has quota left, and the quota then drops by one. Records whose value is not in the list
        ' are never chosen.
        For i = 1 To iFileRecordCount
            s = Trie.i_GetTriePositionForString(sColValueString(iColValueFile(i)), _
                                          sColValue, iColValueLessPtr, iColValueMorePtr, iColRecordCount, True)
            If s > 0 AndAlso iColFrq(s) > 0 Then
                bIncludeThisLine(iColValueFile(i)) = True
                iColFrq(s) -= 1
            End If
        Next i
        'save lines
        Dim fSourceFile As New StreamReader(sSourceFile)
        Dim fSaveFile As New StreamWriter(sSaveFile)
        Dim sInputLine As String
        Dim iTermCount As Integer
        sInputLine = fSourceFile.ReadLine
        If sInputLine IsNot Nothing Then
            fSaveFile.WriteLine(sInputLine)
            sInputLine = fSourceFile.ReadLine
        End If
        ' iTermCount numbers data lines from 1 after the header. It must match the record numbers
        ' used by ReadColumnOfFile for the choices to apply to the right lines.
        Do Until sInputLine Is Nothing
            iTermCount += 1
            If bIncludeThisLine(iTermCount) Then
                fSaveFile.WriteLine(sInputLine)
            End If
            sInputLine = fSourceFile.ReadLine
        Loop
        fSourceFile.Close()
        fSaveFile.Close()
    End Sub
#End Region

#Region "YouTube comments"
    ''' <summary>
    ''' Writes two frequency tables for the comment file, one for the query column and one for the
    ''' video-ID column, with progress "1/2" shown between them.
    ''' </summary>
    Public Sub DescribeYouTubeCommentFile(ByRef sCommentsFile As String, ByVal iCommentQueryCol As Integer, ByVal iCommentVideoIdCol As Integer, _
                                      ByRef sChannelFreqFile As String, ByRef sVideoFreqFile As String, ByRef frmSearch As Search)


        CountFrequencyOfTextsInColumnNAndSave(sCommentsFile, iCommentQueryCol, False, "", sChannelFreqFile)
        LookBusyAgain("1/2", frmSearch, 0, 0)
        CountFrequencyOfTextsInColumnNAndSave(sCommentsFile, iCommentVideoIdCol, False, "", sVideoFreqFile)


    End Sub
    ''' <summary>
    ''' Keeps the first comment by each commenter on each video and skips the rest. The commenter
    ''' lookup is cleared whenever the video ID changes, so deduplication works per run of
    ''' consecutive rows. Rows for one video must therefore be adjacent for a commenter to appear
    ''' only once per video. Kept rows lose the channel URL prefix from the commenter field and,
    ''' when the query field is not blank, get "query|" in front.
    ''' </summary>
    Public Sub YouTubeFilterCommentsToOnePerCommenterPerVideo(ByRef sCommentsFile As String, ByVal iQueryCol As Integer, _
                                                             ByVal iVideoIdCol As Integer, ByVal iCommenterUriCol As Integer, _
                                                             ByRef sSaveFile As String, ByRef frmSearch As Search)
        Dim iInitialUniqueCommenterVideoArrayLimit As Integer = 50000
        Dim sCommenterVideoUri(iInitialUniqueCommenterVideoArrayLimit) As String
        Dim iUriLessPtr(iInitialUniqueCommenterVideoArrayLimit) As Integer
        Dim iUriMorePtr(iInitialUniqueCommenterVideoArrayLimit) As Integer
        Dim iCommenterVideoCount, iOldRecordCount As Integer
        'will record only the first result match per commenter-video pair, & skip the rest
        Dim sLastVideoId As String
        Dim iMaxColToCheck As Integer = Math.Max(Math.Max(iQueryCol, iVideoIdCol), iCommenterUriCol)
        Dim fRead As New StreamReader(sCommentsFile)
        Dim fWrite As New StreamWriter(sSaveFile)
        Dim sLine As String = fRead.ReadLine 'header
        If sLine IsNot Nothing Then
            fWrite.WriteLine(sLine)
            sLine = fRead.ReadLine
        End If
        Dim sTabField() As String
        Dim iVideoCount, iSkipCount, iKeepCount As Integer
        Dim sMsg As String
        Do Until sLine Is Nothing
            sTabField = sLine.Split(vbTab)
            If UBound(sTabField) < iMaxColToCheck Then
                'skip
            Else
                ' sLastVideoId starts as Nothing, which VB string comparison treats as "". A first
                ' row with a blank video ID therefore does not count as a new video.
                If sTabField(iVideoIdCol) <> sLastVideoId Then
                    'start new video
                    sLastVideoId = sTabField(iVideoIdCol)
                    iVideoCount = iVideoCount + 1
                    ' Clearing and progress are skipped while no commenter has been stored.
                    If iCommenterVideoCount > 0 Then
                        SetTrieToZero(iUriLessPtr, iUriMorePtr, iCommenterVideoCount)
                        sMsg = iVideoCount & " videos; comments: " & iKeepCount & "; skipped: " & iSkipCount
                        LookBusyAgain(sMsg, frmSearch, 0, 0)
                    End If
                End If
                iOldRecordCount = iCommenterVideoCount
                ' When the entry count reaches the array limit, all three arrays double (from
                ' 50000 to 100000 on the first growth) with ReDim Preserve, so the coming insert
                ' has room.
                If iCommenterVideoCount = iInitialUniqueCommenterVideoArrayLimit Then
                    iInitialUniqueCommenterVideoArrayLimit *= 2
                    ReDim Preserve sCommenterVideoUri(iInitialUniqueCommenterVideoArrayLimit)
                    ReDim Preserve iUriLessPtr(iInitialUniqueCommenterVideoArrayLimit)
                    ReDim Preserve iUriMorePtr(iInitialUniqueCommenterVideoArrayLimit)
                End If
                ' The return value is not needed; only the change in iCommenterVideoCount is used.
                Call i_GetTriePositionForString(sTabField(iCommenterUriCol), sCommenterVideoUri, iUriLessPtr, iUriMorePtr, iCommenterVideoCount, False)
                ' A rise in the count across the call shows the URI was new for this video.
                ' Otherwise the row is a repeat and is counted as skipped.
                If iOldRecordCount < iCommenterVideoCount Then
                    If sTabField(iCommenterUriCol).IndexOf("http://www.youtube.com/channel/") >= 0 Then _
                        sTabField(iCommenterUriCol) = sTabField(iCommenterUriCol).Replace("http://www.youtube.com/channel/", "")
                    If sTabField(iQueryCol) <> "" Then
                        sTabField(iCommenterUriCol) = sTabField(iQueryCol) & "|" & sTabField(iCommenterUriCol)
                    End If
                    WriteArrayToTabSeparatedFile(sTabField, fWrite)
                    iKeepCount = iKeepCount + 1
                Else
                    iSkipCount = iSkipCount + 1
                End If
            End If
            sLine = fRead.ReadLine
        Loop
        fRead.Close()
        fWrite.Close()
    End Sub
    ''' <summary>
    ''' Reads the video info file into a lookup of video IDs with channel IDs and names, then makes
    ''' names consistent per channel. It then passes over the comment file. A matched video ID puts
    ''' the channel ID, optionally followed by "|name", in the query column. An unmatched row goes
    ''' unchanged to sInvalidFile or to the output. Rows too short for both columns are dropped.
    ''' </summary>
    Public Function s_ReplaceSearchWithChannelIDs(ByRef sCommentsFile As String, ByVal iCommentQueryCol As Integer, ByVal iCommentVideoIdCol As Integer, _
                                       ByRef sVideoInfoFile As String, ByVal iChannelVideoIDCol As Integer, ByVal iChannelIDCol As Integer, _
                                       ByVal iChannelNameCol As Integer, ByVal bAppendChannelName As Boolean, _
                                       ByVal bRemoveInvalidAndNonMatches As Boolean, ByRef sSaveFile As String, _
                                       ByRef sInvalidFile As String, ByRef frmSearch As Search) As String
        'replaces ID searches with channel IDs in sCommentsFile, 
        'Optionally Appends name to the ID,
        'meaning that sCommentFile is now in a suitable format for network drawing,
        'Optionally Removes cases without a channel ID match, saving these in sInvalidFile, and
        'resulting comment file is saved in sSaveFile.
        'Function returns string with match report on number of replacements and non-replacements.
        'assume video info file (iVideoCount lines) is smaller than comments file (probably)
        Dim iVideoCount As Integer = i_CountLinesInFile(sVideoInfoFile, False)
        Dim sVideoId(iVideoCount) As String
        Dim iIdLessPtr(iVideoCount) As Integer
        Dim iIdMorePtr(iVideoCount) As Integer
        Dim iTriePosn As Integer
        Dim sVideoChannelId(iVideoCount) As String
        Dim sVideoChannelName(iVideoCount) As String

        Dim iCompleteMatchCount, iPosn, iNonMatchCount, iHighestVideoColumnNeeded As Integer
        Dim sExampleNonMatch As String
        Trie.ReadTrieOfColumnValuesAndStringAndString(sVideoInfoFile, iChannelVideoIDCol, iChannelIDCol, _
                             iChannelNameCol, sVideoId, iIdLessPtr, iIdMorePtr, sVideoChannelId, sVideoChannelName, iTriePosn, iVideoCount)
        ' sVideoId(1) shows one example ID; the lookup is 1-based.
        LookBusyAgain(CStr(iTriePosn) & " videos found, like " & sVideoId(1), frmSearch, 0, 0)
        'Make all channel names the same
        MakeAllChannelNamesTheSame(sVideoChannelId, sVideoChannelName, iTriePosn)
        'do the matching
        iHighestVideoColumnNeeded = Math.Max(iCommentQueryCol, iCommentVideoIdCol)
        Dim fReadComment As New StreamReader(sCommentsFile)
        Dim fWritingIds As New StreamWriter(sSaveFile)
        Dim fWriteInvalidAndNonMatches As StreamWriter
        ' fWriteInvalidAndNonMatches exists only when bRemoveInvalidAndNonMatches is set, and each
        ' use below checks the same flag.
        If bRemoveInvalidAndNonMatches Then fWriteInvalidAndNonMatches = New StreamWriter(sInvalidFile)
        Dim sCommentLine As String
        Dim sCommentField() As String
        sCommentLine = fReadComment.ReadLine 'header
        If sCommentLine IsNot Nothing Then
            fWritingIds.WriteLine(sCommentLine)
            If bRemoveInvalidAndNonMatches Then fWriteInvalidAndNonMatches.WriteLine(sCommentLine)
            sCommentLine = fReadComment.ReadLine
        End If
        Do Until sCommentLine Is Nothing
            'find match
            sCommentField = sCommentLine.Split(vbTab)
            If UBound(sCommentField) < iHighestVideoColumnNeeded Then
                'comment record too short
            Else
                iPosn = i_GetTriePositionForString(sCommentField(iCommentVideoIdCol), sVideoId, iIdLessPtr, iIdMorePtr, iTriePosn, True)
                If iPosn > 0 Then
                    ' The channel ID replaces the query text in place, so the output keeps the
                    ' same column layout.
                    If bAppendChannelName Then
                        sCommentField(iCommentQueryCol) = sVideoChannelId(iPosn) & "|" & sVideoChannelName(iPosn)
                    Else
                        sCommentField(iCommentQueryCol) = sVideoChannelId(iPosn)
                    End If
                    WriteArrayToTabSeparatedFile(sCommentField, fWritingIds)
                    iCompleteMatchCount += 1
                Else
                    If bRemoveInvalidAndNonMatches Then
                        fWriteInvalidAndNonMatches.WriteLine(sCommentLine)
                    Else
                        fWritingIds.WriteLine(sCommentLine)
                    End If
                    iNonMatchCount += 1
                    sExampleNonMatch = sCommentField(iCommentVideoIdCol)
                End If
            End If
            sCommentLine = fReadComment.ReadLine()
            ' Progress is shown whenever the running total is a multiple of 1000. This includes 0
            ' before any record has been counted, and repeats on each short record while the total
            ' stays the same.
            If (iCompleteMatchCount + iNonMatchCount) Mod 1000 = 0 Then _
                LookBusyAgain(CStr(iCompleteMatchCount) & " matches and " & CStr(iNonMatchCount) & " non-matches, e.g., " & sExampleNonMatch, frmSearch, 0, 0)
        Loop
        fReadComment.Close()
        fWritingIds.Close()
        If bRemoveInvalidAndNonMatches Then fWriteInvalidAndNonMatches.Close()
        ' sExampleNonMatch holds the last unmatched video ID, or nothing when every record
        ' matched.
        Return CStr(iCompleteMatchCount) & " matches and " & CStr(iNonMatchCount) & " non-matches. Example non-match: " & sExampleNonMatch

    End Function
    ''' <summary>
    ''' Makes every video of a channel share one channel name. Indices 1 to iVideoCount are sorted
    ''' by channel ID while the arrays stay in place. In each run of equal IDs every name is set to
    ''' the one before it, so the whole run takes the first name. Example: IDs A, B, A with names x,
    ''' y, z sort as the two A entries then B, and the second A takes the first A's name; which A
    ''' comes first depends on the sort.
    ''' </summary>
    Public Sub MakeAllChannelNamesTheSame(ByRef sVideoChannelId() As String, ByRef sVideoChannelName() As String, ByVal iVideoCount As Integer)
        Dim i As Integer
        If iVideoCount < 2 Then Exit Sub
        Dim iOldIndex(iVideoCount) As Integer
        For i = 1 To iVideoCount
            iOldIndex(i) = i
        Next i
        Sort.QuickSortStringsViaIndex(sVideoChannelId, iOldIndex, 1, iVideoCount)
        For i = 2 To iVideoCount
            If sVideoChannelId(iOldIndex(i)) = sVideoChannelId(iOldIndex(i - 1)) AndAlso _
                sVideoChannelName(iOldIndex(i)) <> sVideoChannelName(iOldIndex(i - 1)) Then _
                sVideoChannelName(iOldIndex(i)) = sVideoChannelName(iOldIndex(i - 1))
        Next i
    End Sub
#End Region
#Region "Special characters"
    ''' <summary>
    ''' Removes combining marks. The text is decomposed with FormD, so "é" becomes "e" plus a
    ''' combining acute. NonSpacingMark characters are dropped and the rest is recomposed with
    ''' FormC. Letters with no canonical decomposition, such as "ø", are kept. Text without marks is
    ''' returned before any rebuilding.
    ''' </summary>
    Public Sub RemoveDiacritics(ByRef sText As String)
        If Not b_ContainsAccentedCharacters(sText) Then Exit Sub
        Dim sNormalizedText As String = sText.Normalize(NormalizationForm.FormD)
        Dim sb As New StringBuilder()
        For Each letter As Char In sNormalizedText
            Select Case CharUnicodeInfo.GetUnicodeCategory(letter)
                Case UnicodeCategory.NonSpacingMark
                Case Else
                    sb.Append(letter)
            End Select
        Next
        sText = sb.ToString.Normalize(NormalizationForm.FormC)
    End Sub
    Public Sub StandardiseHyphens(ByRef sText As String)
        ' Replaces each en dash with an ASCII hyphen-minus.
        If sText.IndexOf("–") >= 0 Then sText = sText.Replace("–", "-")
    End Sub
    ''' <summary>
    ''' Returns True when the FormD decomposition of sText contains a combining mark, including a
    ''' mark already standing on its own. Returns False for plain text or "".
    ''' </summary>
    Public Function b_ContainsAccentedCharacters(ByRef sText As String) As Boolean
        Dim sNormalizedText As String = sText.Normalize(NormalizationForm.FormD)
        For Each letter As Char In sNormalizedText
            Select Case CharUnicodeInfo.GetUnicodeCategory(letter)
                Case UnicodeCategory.NonSpacingMark
                    Return True
            End Select
        Next
        Return False
    End Function
#End Region


End Module
