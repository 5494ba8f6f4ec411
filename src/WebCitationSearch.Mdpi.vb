Option Strict Off
Option Explicit On

Imports System.IO

Partial Module WebCitationSearch

    ''' <summary>
    ''' Reads one saved MDPI review report page (article/review_report) and writes a line to each file
    ''' opened by s_ExtractMdpiArticleReviewInfoFromHtml: the file, URL, DOI, journal, year and reviewer
    ''' labels, then for 5 rounds x 6 reviewers the report and the authors' reply (the info file: their
    ''' texts; the stats file: their word counts and whether each has a doc or pdf file attached).
    ''' Rounds start at "Round n" and each reviewer's part at "Reviewer n Report"; the authors'
    ''' reply is the part of it after "Author Response".
    ''' </summary>
    Private Sub ExtractMdpiReviewInfoFromArticleHtml(ByRef sFile As String, ByRef swInfo As StreamWriter, ByRef swStats As StreamWriter)
        Const iMaxReplyRounds As Integer = 5
        Const iMaxReviewers As Integer = 6
        Dim sHTML As String = s_ReadFile(sFile)
        If sHTML.Length < 100 Then Exit Sub

        Dim sDoi As String = s_TextInMiddle(sHTML, "<meta name=""citation_doi"" content=""", """>")
        Dim sURL As String = s_TextInMiddle(sHTML, "<meta name=""citation_abstract_html_url"" content=""", """>")
        Dim sJournal As String = s_TextInMiddle(sHTML, "<meta name=""citation_journal_title"" content=""", """>")
        Dim sYear As String = Left(s_TextInMiddle(sHTML, "<meta name=""citation_publication_date"" content=""", """>"), 4)
        Dim sRounds() As String = System.Text.RegularExpressions.Regex.Split(sHTML, "Round (?=\d)")
        Dim sReviewerNames As String = ""
        Dim sLine As String = s_FileNameOfFile(sFile) & vbTab & sURL & vbTab & sDoi & vbTab & sJournal & vbTab & sYear
        Dim sInfo As String = "", sStats As String = ""

        For iRound As Integer = 1 To iMaxReplyRounds
            For iReviewer As Integer = 1 To iMaxReviewers
                Dim sReview As String = "", sReply As String = ""
                If iRound <= UBound(sRounds) Then
                    Dim sRound As String = sRounds(iRound)
                    Dim iStart As Integer = sRound.IndexOf("Reviewer " & iReviewer & " Report")
                    If iStart >= 0 Then
                        If iRound = 1 Then sReviewerNames &= If(sReviewerNames = "", "", "|") & "Reviewer " & iReviewer
                        Dim iEnd As Integer = sRound.IndexOf("Reviewer " & (iReviewer + 1) & " Report", iStart)
                        Dim sPart As String = If(iEnd < 0, sRound.Substring(iStart), sRound.Substring(iStart, iEnd - iStart))
                        Dim iReply As Integer = sPart.IndexOf("Author Response")
                        sReview = If(iReply < 0, sPart, sPart.Substring(0, iReply))
                        If iReply >= 0 Then sReply = sPart.Substring(iReply)
                    End If
                End If
                Dim sReviewText As String = s_CleanTextFromTabCrLf(s_StripTagsFromHTML(sReview)).Trim
                Dim sReplyText As String = s_CleanTextFromTabCrLf(s_StripTagsFromHTML(sReply)).Trim
                sInfo &= vbTab & sReviewText & vbTab & sReplyText
                sStats &= vbTab & i_CountWords(sReviewText) & vbTab & If(b_HasDocOrPdf(sReview), 1, 0) & vbTab & i_CountWords(sReplyText) & vbTab & If(b_HasDocOrPdf(sReply), 1, 0)
            Next iReviewer
        Next iRound

        swInfo.WriteLine(sLine & vbTab & sReviewerNames & sInfo)
        swStats.WriteLine(sLine & vbTab & sReviewerNames & sStats)
    End Sub

    Private Function i_CountWords(ByVal sText As String) As Integer
        Return sText.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries).Length
    End Function

    Private Function b_HasDocOrPdf(ByVal sHTML As String) As Boolean
        Return System.Text.RegularExpressions.Regex.IsMatch(sHTML, "href=""[^""]+\.(pdf|docx?)""", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
    End Function

End Module
