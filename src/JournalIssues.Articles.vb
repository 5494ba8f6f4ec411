Partial Public Class JournalIssues

    ''' <summary>
    ''' Adds one article to its journal issue (found or made from the journal, volume, issue and the
    ''' year at the start of sYearOrDate), and returns the issue's ID. The issue's item count, citation
    ''' total and comma-separated lists of citations and paper IDs grow by the article; when Mendeley
    ''' columns are being extracted, the article's value of each (from its row sData) joins the
    ''' issue's list for that column, in the same order as the paper IDs.
    ''' </summary>
    Public Function i_AddArticle(ByRef sJournal As String, ByRef sVolume As String, ByRef sIssue As String, ByRef sYearOrDate As String, ByRef sArticleTitle As String, ByRef sAuthor As String, ByVal iCitations As Integer, ByRef sScopusID As String, ByRef sData() As String) As Integer
        Dim bNewEntry As Boolean
        Dim sYear As String = Left(sYearOrDate, 4)
        Dim iIssueID As Integer = i_GetIDofIssue(sJournal, sVolume, sIssue, sYear, False, bNewEntry)
        Call IncreasePaperArraysIfNecessary()
        Dim iPaperID As Integer = i_AddPaperToPaperArrays(sArticleTitle, sAuthor, iCitations, sScopusID)
        Dim sSeparator As String = If(igJournalVolIssYearItems(iIssueID) = 0, "", ",")

        igJournalVolIssYearItems(iIssueID) += 1
        igJournalVolIssYearCitations(iIssueID) += iCitations
        sgJournalVolIssYearCitations(iIssueID) &= sSeparator & iCitations
        sgJournalVolIssYearPaperIDs(iIssueID) &= sSeparator & iPaperID
        If sgMendeleyExtraInfo IsNot Nothing AndAlso sData IsNot Nothing Then
            For j As Integer = 0 To UBound(sgMendeleyExtraColumnHeaders)
                Dim sValue As String = ""
                If igMendeleyExtraColumnIDs(j) <= UBound(sData) Then sValue = sData(igMendeleyExtraColumnIDs(j))
                sgMendeleyExtraInfo(j, iIssueID) &= sSeparator & sValue
            Next j
        End If
        Return iIssueID
    End Function

End Class
