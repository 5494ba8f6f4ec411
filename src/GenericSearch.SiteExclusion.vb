Partial Module GenericSearch
    ''' <summary>
    ''' The -site: terms that keep a site's own pages out of a search: one for each of its domains
    ''' (sWebSiteDomains(iWebSite, 1 to iWebSiteDomains(iWebSite))), or, with bExcludeEntireSites,
    ''' one for the whole site that each domain belongs to, each named once. For example, the
    ''' domains www.example.ac.uk and lib.example.ac.uk give "-site:example.ac.uk" for entire sites
    ''' and "-site:www.example.ac.uk -site:lib.example.ac.uk" otherwise.
    ''' </summary>
    Public Function s_MakeSiteExclusionSearches(ByRef sWebSiteDomains(,) As String, ByRef iWebSiteDomains() As Integer, ByRef iWebSite As Integer, ByVal bExcludeEntireSites As Boolean) As String
        Dim iDomain As Integer
        Dim sExcluded As String
        Dim sExclusions As String = ""
        For iDomain = 1 To iWebSiteDomains(iWebSite)
            sExcluded = s_DomainNameOfURL(sWebSiteDomains(iWebSite, iDomain), False, False)
            If bExcludeEntireSites Then sExcluded = s_GetSiteNameFromDomainName(sExcluded, False)
            If sExcluded <> "" AndAlso (sExclusions & " ").IndexOf(" -site:" & sExcluded & " ") < 0 Then sExclusions &= " -site:" & sExcluded
        Next
        Return sExclusions.Trim
    End Function
End Module
