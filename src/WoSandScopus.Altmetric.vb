Option Strict Off
Option Explicit On

Imports System.IO

Partial Module WoSandScopus

    ''' <summary>
    ''' The values of an Altmetric API record that GetAltmetricInfoForFileOfIDs saves, one column each,
    ''' in this order. A row that could not be got has as many empty cells after its ID.
    ''' </summary>
    Private ReadOnly sgAltmetricFields() As String = {"title", "doi", "pmid", "pmc", "arxiv_id", "ads_id", "handle",
        "isbns", "issns", "journal", "altmetric_jid", "type", "published_on", "added_on", "last_updated", "is_oa",
        "altmetric_id", "url", "details_url", "score", "pub", "sci", "com", "doc",
        "1y", "6m", "3m", "1m", "1w", "6d", "5d", "4d", "3d", "2d", "1d", "at",
        "cited_by_posts_count", "cited_by_accounts_count", "cited_by_tweeters_count", "cited_by_feeds_count",
        "cited_by_fbwalls_count", "cited_by_gplus_count", "cited_by_rdts_count", "cited_by_msm_count",
        "cited_by_videos_count", "cited_by_policies_count", "cited_by_wikipedia_count", "cited_by_patents_count",
        "cited_by_peer_review_sites_count", "cited_by_qna_count", "cited_by_weibo_count", "cited_by_linkedin_count",
        "cited_by_pinners_count", "cited_by_book_reviews_count", "cited_by_rh_count", "readers_count", "mendeley"}

    ''' <summary>
    ''' Writes the header of the Altmetric results: the ID column and one column a saved value.
    ''' </summary>
    Public Sub WriteAltmetricInfoHeaders(ByRef swOut As StreamWriter)
        swOut.WriteLine("ID" & vbTab & String.Join(vbTab, sgAltmetricFields))
    End Sub

    ''' <summary>
    ''' Writes the values of one Altmetric API JSON record to the rest of the current line, in the order
    ''' of the header; a value that the record lacks leaves its cell empty.
    ''' </summary>
    Public Sub SaveAltmetricInfoForOneTitle(ByRef sResponse As String, ByRef swOut As StreamWriter)
        Dim sValues(UBound(sgAltmetricFields)) As String
        For i As Integer = 0 To UBound(sgAltmetricFields)
            sValues(i) = s_CleanTextFromTabCrLf(twitter.s_GetJsonValue(sResponse, sgAltmetricFields(i), 0, sResponse.Length))
        Next
        swOut.WriteLine(String.Join(vbTab, sValues))
    End Sub

End Module
