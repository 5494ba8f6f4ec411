' Reads bibliographic fields out of raw article records, and decides whether a result found by a
' query belongs to the queried authors and affiliations. ExtractEfetchMetadata reads tagged
' article XML and ExtractEfetchMetadata_Jsonold reads brace-delimited catalogue text; both are
' plain string searches through s_TextInMiddle, not a real parser. The matching path starts with
' GetAuthorsAndAffiliationsFromScopusQuery, which fills 1-based query arrays.
' f_AuthorAndAffiliationMatch then compares those arrays with the article's 0-based author and
' affiliation arrays, trying exact, then substring, then institution-code matching. An author and
' an affiliation only pair up when they sit at the same index.
Option Strict Off
Option Explicit On
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports System.Math

Partial Module WoSandScopus

    ''' <summary>
    ''' Every output is ByRef and is overwritten. Each field is found from a section anchor:
    ''' journal-meta, article-meta, article-categories, pub-date or kwd-group. The lookup starts at
    ''' that anchor's offset, so a tag elsewhere in the reply is not picked up first.
    ''' </summary>
    Private Sub ExtractEfetchMetadata(ByRef sXml As String, ByRef sTitle As String, ByRef sAuthors As String, ByRef sJournal As String, ByRef sJournalMlJta As String, ByRef sIssn As String, ByRef sIssnEpub As String, ByRef sYear As String, ByRef sVolume As String, ByRef sIssue As String, ByRef sPages As String, ByRef sArticleType As String, ByRef sDoi As String, _
                            ByRef sPMID As String, ByRef sPMCID As String, _
                            ByRef sAbstract As String, ByRef sMesh As String)

        Dim ipf As Int32
        Dim iAuthor As Int32
        Dim ithk As Int32
        Dim iis As Int32
        Dim iar As Int32
        Dim iab As Int32
        Dim iab2 As Int32
        Dim ikw As Int32
        Dim ikw2 As Int32

        ' All outputs are cleared before the guards below, so an early exit still hands the caller
        ' empty strings rather than values from an earlier record.
        sPMCID = ""
        sIssnEpub = ""
        sTitle = ""
        sAuthors = ""
        sJournal = ""
        sJournalMlJta = ""
        sIssn = ""
        sYear = ""
        sVolume = ""
        sIssue = ""
        sPages = ""
        sArticleType = ""
        sDoi = ""
        sPMID = ""
        sAbstract = ""
        sMesh = ""

        If sXml Is Nothing Then Exit Sub
        ' Replies shorter than 40 characters are treated as carrying no article.
        If sXml.Length < 40 Then Exit Sub

        ' The title is searched from offset 1, so the first article-title anywhere in the reply
        ' wins.
        sTitle = s_TextInMiddle(sXml, "<article-title>", "</article-title>", 1)
        StripLfCrTab(sTitle)

        ' Authors are collected only after contrib-group. A reply without that block leaves
        ' sAuthors empty.
        ipf = sXml.IndexOf("<contrib-group>")
        If ipf > 0 Then
            iAuthor = sXml.IndexOf("<contrib contrib-type=""author"" ", ipf)
            Do While iAuthor > 0
                ' Moves the position past the start of the current author marker, so the IndexOf
                ' at the loop's end finds the next author instead of this one.
                iAuthor += 29
                ' Each author adds "|surname" and then ", given-names". Both are looked up from
                ' the current author position, which gives entries like "|Smith, John|Doe, Ann".
                sAuthors &= "|" & s_TextInMiddle(sXml, "<surname>", "</surname>", iAuthor)
                sAuthors &= ", " & s_TextInMiddle(sXml, "<given-names>", "</given-names>", iAuthor)
                iAuthor = sXml.IndexOf("<contrib contrib-type=""author"" ", iAuthor)
            Loop
            ' Removes the leading bar that the first author added, so two authors give "Smith,
            ' John|Doe, Ann".
            sAuthors = sAuthors.Trim("|")
        End If

        ' Journal title, ISO abbreviation and both ISSNs are searched from journal-meta. ithk is
        ' reused below as the start offset for volume, issue and pages.
        ithk = sXml.IndexOf("<journal-meta>")
        If ithk > 0 Then
            sJournal = s_TextInMiddle(sXml, "<journal-title>", "</journal-title>", ithk)
            StripLfCrTab(sJournal)
            sJournalMlJta = s_TextInMiddle(sXml, "<journal-id journal-id-type=""iso-abbrev"">", "</journal-id>", ithk)
            sIssn = s_TextInMiddle(sXml, "<issn pub-type=""ppub"">", "</issn>", ithk)
            sIssnEpub = s_TextInMiddle(sXml, "<issn pub-type=""epub"">", "</issn>", ithk)
        End If
        If ithk < 0 Then ithk = 0 ' a reply without journal-meta (an efetch error for an unknown ID) is searched from its start

        ' The article type is the subject inside the heading subj-group, and only when that group
        ' follows article-categories.
        iar = sXml.IndexOf("<article-categories>")
        If iar > 0 Then
            iar = sXml.IndexOf("<subj-group subj-group-type=""heading"">", iar + 10)
            If iar > 0 Then
                sArticleType = s_TextInMiddle(sXml, "<subject>", "</subject>", iar)
            End If
        End If


        ' The print publication year is preferred. ChopAfterInteger keeps only its leading digits,
        ' so "2019 " becomes "2019".
        iis = sXml.IndexOf("<pub-date pub-type=""ppub"">")
        If iis > 0 Then
            sYear = s_TextInMiddle(sXml, "<year>", "</year>", iis)
            ChopAfterInteger(sYear)
        End If

        'Should we accept epublication date as publication year?
        iis = sXml.IndexOf("<pub-date pub-type=""epub"">")
        If iis > 0 Then
            If sYear = "" Then
                sYear = s_TextInMiddle(sXml, "<year>", "</year>", iis)
                ChopAfterInteger(sYear)
            End If
        End If

        ' Volume and issue are searched from the journal-meta offset, or from 0 when it was
        ' absent.
        sVolume = s_TextInMiddle(sXml, "<volume>", "</volume>", ithk)
        sIssue = s_TextInMiddle(sXml, "<issue>", "</issue>", ithk)

        sPages = s_TextInMiddle(sXml, "<fpage>", "</fpage>", ithk)
        ' Pages are always stored as first page, a dash, then last page, even when one side is
        ' empty.
        sPages &= "-" & s_TextInMiddle(sXml, "<lpage>", "</lpage>", ithk)

        ' DOI, PMID and PMCID are read only from article-id tags found after article-meta.
        iar = sXml.IndexOf("<article-meta>")
        If iar > 0 Then
            sDoi = s_TextInMiddle(sXml, "<article-id pub-id-type=""doi"">", "</article-id>", iar)
            sPMID = s_TextInMiddle(sXml, "<article-id pub-id-type=""pmid"">", "</article-id>", iar)
            sPMCID = s_TextInMiddle(sXml, "<article-id pub-id-type=""pmc"">", "</article-id>", iar)
        End If

        ' An abstract with an id attribute is looked for first, then a bare abstract tag. It is
        ' used only when a closing tag follows it.
        iab = sXml.IndexOf("<abstract id=")
        If iab < 0 Then iab = sXml.IndexOf("<abstract>")
        iab2 = sXml.IndexOf("</abstract>", iab + 12)
        If (iab > 0 AndAlso iab2 > iab) Then
            ' Using ">" as the start marker skips the rest of the opening tag, whatever attributes
            ' it has. Line breaks, tabs and repeated spaces are then collapsed.
            sAbstract = s_TextInMiddle(sXml, ">", "</abstract>", iab)
            StripLfCrTab(sAbstract)
            Call StripMultipleSpaces(sAbstract)
        End If

        ' Keywords are taken only when a kwd-group has a closing tag after it. They are stored in
        ' sMesh.
        ikw = sXml.IndexOf("<kwd-group")
        ikw2 = sXml.IndexOf("</kwd-group>", ikw + 1)
        If ikw > 0 And ikw2 > ikw Then
            iAuthor = sXml.IndexOf("<kwd>", ikw)
            Do While iAuthor > 0
                ' Each keyword lookup is also passed the group's closing offset, so that the
                ' search stays inside this kwd-group. Keywords are joined with "|".
                sMesh = sMesh & "|" & s_TextInMiddle(sXml, "<kwd>", "</kwd>", iAuthor, ikw2)
                iAuthor = sXml.IndexOf("<kwd>", iAuthor + 6)
            Loop
            sMesh = sMesh.Trim("|")
            StripLfCrTab(sMesh)
        End If

    End Sub

    ''' <summary>
    ''' Reads the same kind of fields from brace-delimited catalogue text with quoted values. It
    ''' fills language instead of article type and has no PMCID or e-ISSN. Nothing is read unless a
    ''' "cit {" block exists.
    ''' </summary>
    Private Sub ExtractEfetchMetadata_Jsonold(ByRef sJson As String, ByRef sTitle As String, ByRef sAuthors As String, ByRef sJournal As String, ByRef sJournalMlJta As String, ByRef sIssn As String, ByRef sYear As String, ByRef sVolume As String, ByRef sIssue As String, ByRef sPages As String, ByRef sLangauge As String, ByRef sDoi As String, _
        ByRef sPMID As String, _
        ByRef sAbstract As String, ByRef sMesh As String)
        'Extract fields from nlm_catalogue

        Dim ipf As Int32
        Dim iAuthor As Int32
        Dim ithk As Int32
        Dim iis As Int32
        Dim iids As Int32
        Dim imsh As Int32
        Dim iterm As Int32
        Dim irangestart As Int32
        Dim irangeend As Int32

        'Out
        sTitle = ""
        sAuthors = ""
        sJournal = ""
        sJournalMlJta = ""
        sIssn = ""
        sYear = ""
        sVolume = ""
        sIssue = ""
        sPages = ""
        sLangauge = ""
        sDoi = ""
        sPMID = ""
        sAbstract = ""
        sMesh = ""

        ' The title is the first quoted name after "cit {". ithk is kept for the quote repair at
        ' the end.
        ithk = sJson.IndexOf("cit {")
        If ithk < 0 Then Exit Sub
        sTitle = s_TextInMiddle(sJson, "name """, """", ithk)

        Call StripLfCrTab(sTitle)


        ipf = sJson.IndexOf("authors {")
        If ipf > 0 Then
            ' Every quoted string that follows a "name ml " marker after "authors {" becomes one
            ' author. The authors are joined with "|".
            iAuthor = sJson.IndexOf("name ml ", ipf)
            Do While iAuthor > 0
                sAuthors &= "|" & s_TextInMiddle(sJson, """", """", iAuthor)
                iAuthor = sJson.IndexOf("name ml ", iAuthor + 8)
            Loop
            sAuthors = sAuthors.Trim("|")
        End If

        'Some more fields 
        iis = sJson.IndexOf("from journal {")
        If iis > 0 Then
            sJournal = s_TextInMiddle(sJson, "name """, """", iis)
            StripLfCrTab(sJournal)
            ' The year is unquoted and runs up to the next comma. The journal, year and the other
            ' fields here are all searched from "from journal {".
            sYear = s_TextInMiddle(sJson, "year ", ",", iis)
            ChopAfterInteger(sYear)
            sJournalMlJta = s_TextInMiddle(sJson, "ml-jta """, """", iis)
            sIssn = s_TextInMiddle(sJson, "issn """, """", iis)
            sVolume = s_TextInMiddle(sJson, "volume """, """", iis)
            sIssue = s_TextInMiddle(sJson, "issue """, """", iis)
            sPages = s_TextInMiddle(sJson, "pages """, """", iis)
            sLangauge = s_TextInMiddle(sJson, "language """, """", iis)
        End If
        iids = sJson.IndexOf("ids {")
        If iids > 0 Then
            sDoi = s_TextInMiddle(sJson, "doi """, """", iids)
            ' The PMID is unquoted, so it is read up to a comma and cut to its leading digits.
            sPMID = s_TextInMiddle(sJson, "pubmed ", ",", iids)
            ChopAfterInteger(sPMID)
        End If
        ' The abstract is the first quoted value after "abstract " anywhere in the text.
        sAbstract = s_TextInMiddle(sJson, "abstract """, """", 1)
        StripLfCrTab(sAbstract)

        ' Each MeSH term is stored as "|term", followed by ";subheading" for each of its
        ' subheadings, for example "Humans|Neoplasms;genetics;therapy".
        imsh = sJson.IndexOf("mesh {")
        If imsh > 0 Then
            iterm = sJson.IndexOf("term """, imsh)
            Do While iterm > 0
                sMesh &= "|" & s_TextInMiddle(sJson, """", """", iterm)
                irangestart = sJson.IndexOf("term """, iterm + 8)
                ' A term's subheadings end at the next term, or else at the first "pub-type {"
                ' block, or else at the end of the text.
                If irangestart < 0 Then irangestart = sJson.IndexOf("pub-type {", iterm + 8)
                If irangestart < 0 Then irangestart = sJson.Length - 1
                ' The count argument limits the "subh" search to the span before irangestart, so
                ' subheadings of a later term are not attached to this one.
                irangeend = sJson.IndexOf("subh """, iterm + 8, irangestart - iterm - 8)
                Do While irangeend > 0
                    sMesh &= ";" & s_TextInMiddle(sJson, """", """", irangeend)
                    irangeend = sJson.IndexOf("subh """, irangeend + 8, irangestart - irangeend - 8)
                Loop
                iterm = sJson.IndexOf("term """, iterm + 8)
            Loop
            sMesh = sMesh.Trim("|")
            StripLfCrTab(sMesh)
        End If
        ' A doubled quote inside a quoted value cuts the first title read short. The title is read
        ' again from a copy where doubled quotes become apostrophes, and the longer result is
        ' kept.
        If sJson.IndexOf("""""") > 0 AndAlso sTitle <> "" Then
            'Repair concatenated string with quotatiin marks, found in some records...
            Dim sTitleRep As String
            sTitleRep = sJson.Replace("""""", "'")
            Dim sTitleTemp As String = s_TextInMiddle(sTitleRep, "name """, """", ithk)
            StripLfCrTab(sTitleTemp)
            If sTitleTemp.Length > sTitle.Length Then sTitle = sTitleTemp
        End If

    End Sub

    ''' <summary>
    ''' Keeps only the leading run of digits. "2019a" becomes "2019", "(2019)" becomes empty, and an
    ''' all-digit or empty string is left as it is.
    ''' </summary>
    Public Sub ChopAfterInteger(ByRef sText As String)
        Dim i As Int32
        If sText Is Nothing Then Exit Sub
        If sText.Length = 0 Then Exit Sub
        For i = 0 To sText.Length - 1
            Select Case sText.Substring(i, 1)
                ' Both cases compare one character as a string, so any digit from "0" to "9" falls
                ' through and the loop moves on.
                Case "0", "1" To "9"
                Case Else
                    If i = 0 Then
                        sText = ""
                        Exit Sub
                    Else
                        sText = sText.Substring(0, i)
                        Exit Sub
                    End If
            End Select
        Next i
    End Sub

    ''' <summary>
    ''' Cuts the text just before the first occurrence of sChar. For example, "12-34" with "-" gives
    ''' "12". The text is left alone when sChar is absent and becomes empty when sChar is first.
    ''' </summary>
    Public Sub ChopAtFirstChar(ByRef sText As String, ByRef sChar As String)
        Dim i1 As Int32

        If sText Is Nothing Then Exit Sub

        i1 = sText.IndexOf(sChar)
        If Not i1 = -1 Then
            If i1 = 0 Then
                sText = ""
            Else
                sText = sText.Substring(0, i1)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns 1 when some article author matched the query and the affiliation at that same index
    ''' also matched. It returns -1 when authors and affiliations both matched, but never at one
    ''' shared index. It returns 0 when either list is too short or either side found no match.
    ''' iAuthorID is always left at 0.
    ''' </summary>
    Private Function f_AuthorAndAffiliationMatch(ByRef sArticleAuthorList As String, ByRef sArticleAffiliationList As String, ByRef sQueryAuthors() As String, ByRef sQueryAffiliations() As String, iQueryAuthorsCount As Int32, iQueryAffiliationsCount As Int32, ByRef iAuthorID As Int32) As Double
        ' returns -1 in case of no match, returns +1 in case of match, returns 0 if there are no country affiliations 

        Dim sArticleAuthors() As String
        Dim sArticleAffiliations() As String
        Dim bArticleAuthorMatch() As Boolean
        Dim bArticleAffiliationMatch() As Boolean
        Dim i As Int32
        Dim iArticleAuthorsMatched As Int32
        Dim iQueryAffiliationsMatched As Int32

        iAuthorID = 0
        ' Lists under two characters cannot hold a usable entry, so the answer is undecided rather
        ' than a mismatch.
        If sArticleAuthorList.Length < 2 Then Return 0
        If sArticleAffiliationList.Length < 2 Then Return 0

        ' Article authors are normalized like the query authors: accents stripped, lowercase,
        ' hyphens turned into spaces, double spaces collapsed. Dots and commas are removed later,
        ' in the author matcher.
        sArticleAuthors = s_StripAccentMarks(sArticleAuthorList).ToLower.Replace("-", " ").Replace("  ", " ").Split("|")
        sArticleAffiliations = s_StripAccentMarks(sArticleAffiliationList).ToLower.Split("|")



        ' The flag arrays are 0-based and parallel to the split arrays. The matchers set flags by
        ' article index.
        ReDim bArticleAuthorMatch(UBound(sArticleAuthors))
        ReDim bArticleAffiliationMatch(UBound(sArticleAffiliations))

        Dim bStrongMatch As Boolean = False
        MatchQueryAuthorsInScopusAuthors(sQueryAuthors, iQueryAuthorsCount, sArticleAuthors, bArticleAuthorMatch, iArticleAuthorsMatched)
        MatchQueryAffiliationsInScopusAffiliations(sQueryAffiliations, iQueryAffiliationsCount, sArticleAffiliations, bArticleAffiliationMatch, iQueryAffiliationsMatched)

        ' A match on only one side gives 0, not -1, so the caller can tell "cannot decide" apart
        ' from "wrong author/affiliation pairing".
        If iArticleAuthorsMatched = 0 OrElse iQueryAffiliationsMatched = 0 Then Return 0

        ' Example: authors "smith j|doe a" with affiliations "univ x|univ y". If the query matches
        ' "doe a" (index 1) and "univ y" (index 1), the result is 1. If the affiliation matched
        ' only at index 0, the result is -1. Extra authors without an affiliation are skipped by
        ' the bound check.
        For i = 0 To UBound(sArticleAuthors)
            If bArticleAuthorMatch(i) Then If i <= UBound(bArticleAffiliationMatch) AndAlso bArticleAffiliationMatch(i) Then Return 1
        Next i

        Return -1
    End Function

    ''' <summary>
    ''' Query arrays are read from index 1 to the count, and article arrays from 0 to their upper
    ''' bound. The article entries are changed in place: dots and commas are removed.
    ''' </summary>
    Private Sub MatchQueryAuthorsInScopusAuthors(ByRef sQueryAuthors() As String, iQueryAuthorsCount As Int32, ByRef sArticleAuthors() As String, ByRef bArticleAuthorMatch() As Boolean, ByRef iAuthorMatches As Int32)
        'assumes arrays start at 1

        Dim iAuthor As Int32
        Dim iQueryAuthor As Int32

        iAuthorMatches = 0
        For iAuthor = 0 To UBound(sArticleAuthors)
            ' Removing dots and commas makes "smith, j." equal to the query form "smith j", which
            ' the query parser also strips.
            sArticleAuthors(iAuthor) = sArticleAuthors(iAuthor).Replace(".", "")
            sArticleAuthors(iAuthor) = sArticleAuthors(iAuthor).Replace(",", "")
            For iQueryAuthor = 1 To iQueryAuthorsCount
                If sArticleAuthors(iAuthor) = sQueryAuthors(iQueryAuthor) Then
                    bArticleAuthorMatch(iAuthor) = True
                    iAuthorMatches += 1
                End If
            Next
        Next iAuthor
        ' The looser pass below runs only when the exact pass found no author at all.
        If iAuthorMatches > 0 Then Exit Sub

        For iAuthor = 0 To UBound(sArticleAuthors)
            For iQueryAuthor = 1 To iQueryAuthorsCount
                'NO stronger match, if we have matched the exact family name
                'If standalone family name is matched, query should not be wider than the article author string (beginning with family name) 
                If sArticleAuthors(iAuthor).Length > 4 AndAlso sQueryAuthors(iQueryAuthor).Length > 4 Then
                    If sArticleAuthors(iAuthor).Length > sQueryAuthors(iQueryAuthor).Length Then
                        If sArticleAuthors(iAuthor).IndexOf(" " & sQueryAuthors(iQueryAuthor)) >= 0 Then
                            bArticleAuthorMatch(iAuthor) = True
                            iAuthorMatches += 1
                        End If
                    Else
                        If sQueryAuthors(iQueryAuthor).IndexOf(" " & sArticleAuthors(iAuthor)) >= 0 Then
                            bArticleAuthorMatch(iAuthor) = True
                            iAuthorMatches += 1
                        End If
                    End If
                End If
            Next
        Next iAuthor
    End Sub

    ''' <summary>
    ''' Fills the affiliation flags in three stages, each tried only if the one before found
    ''' nothing. The stages are exact equality, then containment of one string in the other, then
    ''' equal non-zero codes from i_MatchUnivesityName.
    ''' </summary>
    Private Sub MatchQueryAffiliationsInScopusAffiliations(ByRef sQueryAffiliations() As String, iQueryAffiliationsCount As Int32, ByRef sArticleAffiliations() As String, ByRef bArticleAffiliationMatch() As Boolean, ByRef iAffiliationMatches As Int32)
        'assumes arrays start at 1

        Dim iAffiliation As Int32
        Dim iQueryAffiliation As Int32

        iAffiliationMatches = 0
        For iAffiliation = 0 To UBound(sArticleAffiliations)
            ' Exact equality needs the same case, accents and spacing as the normalized query.
            For iQueryAffiliation = 1 To iQueryAffiliationsCount
                If sArticleAffiliations(iAffiliation) = sQueryAffiliations(iQueryAffiliation) Then
                    bArticleAffiliationMatch(iAffiliation) = True
                    iAffiliationMatches += 1
                End If
            Next
        Next iAffiliation
        If iAffiliationMatches > 0 Then Exit Sub

        'If the strong matching algorithm fails
        For iAffiliation = 0 To UBound(sArticleAffiliations)
            If sArticleAffiliations(iAffiliation).Length > 4 Then
                For iQueryAffiliation = 1 To iQueryAffiliationsCount
                    If sQueryAffiliations(iQueryAffiliation).Length > 4 Then
                        ' The shorter string, of more than four characters, must appear inside the
                        ' longer one. Strings of equal length are skipped, because equal strings
                        ' were already caught by the exact pass.
                        If sArticleAffiliations(iAffiliation).Length > sQueryAffiliations(iQueryAffiliation).Length Then
                            If sArticleAffiliations(iAffiliation).IndexOf(sQueryAffiliations(iQueryAffiliation)) >= 0 Then
                                bArticleAffiliationMatch(iAffiliation) = True
                                iAffiliationMatches += 1
                            End If
                        ElseIf sArticleAffiliations(iAffiliation).Length < sQueryAffiliations(iQueryAffiliation).Length Then
                            If sQueryAffiliations(iQueryAffiliation).IndexOf(sArticleAffiliations(iAffiliation)) >= 0 Then
                                bArticleAffiliationMatch(iAffiliation) = True
                                iAffiliationMatches += 1
                            End If
                        End If
                    End If
                Next
            End If
        Next iAffiliation
        ' The code-based pass lets different spellings of one institution match, for example a
        ' Dutch and an English name that map to the same code.
        If iAffiliationMatches > 0 Then Exit Sub

        'If the strong matching algorithm solves the wrong problem
        MatchQueryAffiliationsInScopusAffiliationsBelgium(sQueryAffiliations, iQueryAffiliationsCount, sArticleAffiliations, bArticleAffiliationMatch, iAffiliationMatches)

    End Sub

    ''' <summary>
    ''' Each query affiliation is turned into a code. Article affiliations are coded and compared
    ''' only if at least one query code is non-zero, and code 0 never counts as a match.
    ''' </summary>
    Private Sub MatchQueryAffiliationsInScopusAffiliationsBelgium(ByRef sQueryAffiliations() As String, iQueryAffiliationsCount As Int32, ByRef sArticleAffiliations() As String, ByRef bArticleAffiliationMatch() As Boolean, ByRef iAffiliationMatches As Int32)
        'assumes arrays start at 1

        Dim i_QueryStronglyMatched As Int32
        Dim iAffiliation As Int32
        Dim iQueryAffiliation As Int32
        ' These code arrays are sized from the input arrays' upper bounds, so they follow the same
        ' 1-based and 0-based layouts.
        Dim iQueryAffiliationMatchID(UBound(sQueryAffiliations)) As Int32
        Dim iArticleAffiliationMatchID(UBound(sArticleAffiliations)) As Int32

        iAffiliationMatches = 0
        i_QueryStronglyMatched = 0
        For iQueryAffiliation = 1 To iQueryAffiliationsCount
            iQueryAffiliationMatchID(iQueryAffiliation) = i_MatchUnivesityName(sQueryAffiliations(iQueryAffiliation))
            If iQueryAffiliationMatchID(iQueryAffiliation) > 0 Then i_QueryStronglyMatched += 1
        Next

        If i_QueryStronglyMatched > 0 Then
            For iAffiliation = 0 To UBound(sArticleAffiliations)
                iArticleAffiliationMatchID(iAffiliation) = i_MatchUnivesityName(sArticleAffiliations(iAffiliation))
                If iArticleAffiliationMatchID(iAffiliation) > 0 Then
                    For iQueryAffiliation = 1 To iQueryAffiliationsCount
                        If iQueryAffiliationMatchID(iQueryAffiliation) = iArticleAffiliationMatchID(iAffiliation) Then
                            bArticleAffiliationMatch(iAffiliation) = True
                            iAffiliationMatches += 1
                            ' Stops at the first equal query code, so each article affiliation
                            ' adds at most one to the match count.
                            Exit For
                        End If
                    Next
                End If
            Next iAffiliation
        End If
    End Sub


    ''' <summary>
    ''' Maps a free-text affiliation to a fixed institution code, or 0 when no rule fits. The rules
    ''' are checked in order and the first hit returns. Unrelated rules can share a code on purpose,
    ''' for example 1001 and 1002, so those spellings count as one institution.
    ''' </summary>
    Public Function i_MatchUnivesityName(ByVal sAffil As String) As Int32
        sAffil = sAffil.ToLower
        Dim bIsUniversity As Boolean = False
        Dim bIsInstitution As Boolean = False
        Dim bRoyal As Boolean = False
        Dim bBelgium As Boolean = False

        ' Plain substring tests on the lowercased text. "universit" covers "university",
        ' "universite" and "universiteit", and "institu" covers "institute" and "instituut".
        If sAffil.IndexOf("universit") >= 0 Then bIsUniversity = True
        If sAffil.IndexOf("institu") >= 0 Then bIsInstitution = True
        If sAffil.IndexOf("royal") >= 0 OrElse sAffil.IndexOf("koninklijk") >= 0 Then bRoyal = True
        If sAffil.IndexOf("belgi") > 0 Then bBelgium = True

        ' A text containing "universit" only tries the university rules here, even if it also
        ' contains "institu". Example: "institute of tropical medicine antwerp" skips this branch
        ' and returns 105, while "university of antwerp" returns 5.
        If bIsUniversity Then
            If (sAffil.IndexOf("vrij") >= 0 OrElse sAffil.IndexOf("free") >= 0 OrElse sAffil.IndexOf("libre") >= 0) AndAlso _
                (sAffil.IndexOf("brussel") >= 0 OrElse sAffil.IndexOf("bruxelles") >= 0) Then Return 1001

            If sAffil.IndexOf("southampton") >= 0 Then Return 3

            If sAffil.IndexOf("second") >= 0 AndAlso sAffil.IndexOf("naples") >= 0 _
                OrElse sAffil.IndexOf("vanvitelli") >= 0 Then Return 4

            If sAffil.IndexOf("antwerp") >= 0 Then Return 5

            If sAffil.IndexOf("humboldt") >= 0 AndAlso sAffil.IndexOf("berlin") >= 0 Then Return 6

            If sAffil.IndexOf("pretoria") >= 0 Then Return 7

            If sAffil.IndexOf("ghent") >= 0 Then Return 8

            If sAffil.IndexOf("wageningen") >= 0 Then Return 9
            If sAffil.IndexOf("techni") >= 0 AndAlso _
                (sAffil.IndexOf("wien") >= 0 OrElse sAffil.IndexOf("vienna") >= 0) Then Return 10

            If sAffil.IndexOf("tucuman") >= 0 AndAlso _
                (sAffil.IndexOf("national") >= 0 OrElse sAffil.IndexOf("nacional") >= 0) Then Return 11

            If sAffil.IndexOf("rennes 2") >= 0 _
                OrElse sAffil.IndexOf("rennes ii") >= 0 _
                OrElse sAffil.IndexOf("haute bretagne") >= 0 _
                OrElse sAffil.IndexOf("upper brittany") >= 0 Then Return 12

        ElseIf bIsInstitution Then
            If (sAffil.IndexOf("recherche agronomique") >= 0 OrElse sAffil.IndexOf("agricultural research") >= 0) AndAlso _
                sAffil.IndexOf("national") >= 0 Then Return 101
            If sAffil.IndexOf("netherlands") >= 0 AndAlso sAffil.IndexOf("ecolog") >= 0 Then Return 102

            ' This royal institute rule also needs a Belgian country mention.
            If bRoyal Then
                If bBelgium AndAlso _
                    ((sAffil.IndexOf("natuurwetenschappen") >= 0 OrElse sAffil.IndexOf("sciences naturelles") >= 0) _
                    OrElse sAffil.IndexOf("natural sciences") >= 0) Then Return 1002
            End If

            If (sAffil.IndexOf("vlaams") >= 0 OrElse sAffil.IndexOf("flanders") >= 0) AndAlso (sAffil.IndexOf("de zee") >= 0 OrElse sAffil.IndexOf("marine") >= 0) Then Return 104
            If (sAffil.IndexOf("tropical medicine") >= 0 OrElse sAffil.IndexOf("tropische geneeskunde") >= 0) AndAlso sAffil.IndexOf("antwerp") >= 0 Then Return 105
            If sAffil.IndexOf("carnegie") >= 0 AndAlso (sAffil.IndexOf("for science") >= 0 OrElse sAffil.IndexOf("washington") >= 0) Then Return 106
            If sAffil.IndexOf("alfred") >= 0 AndAlso sAffil.IndexOf("wegener") >= 0 AndAlso sAffil.IndexOf("helmholtz") >= 0 Then Return 107
            If sAffil.IndexOf("research") >= 0 AndAlso sAffil.IndexOf("nature and forest") >= 0 Then Return 108
        Else
            ' This branch covers text that names neither a university nor an institute.
            If sAffil.IndexOf("european commission") >= 0 AndAlso Not bIsUniversity _
           AndAlso (sAffil.IndexOf("joint research centre") >= 0 OrElse sAffil.IndexOf("joint research center") >= 0 _
           OrElse sAffil.IndexOf("jrc") >= 0) Then Return 202
            If sAffil.IndexOf("koninklijke militaire school") >= 0 OrElse sAffil.IndexOf("ecole royale militaire") >= 0 OrElse sAffil.IndexOf("royal military academy") >= 0 Then Return 203
            If sAffil.IndexOf("avia-gis") >= 0 OrElse sAffil.IndexOf("avia gis") >= 0 Then Return 205
            If sAffil.IndexOf("commonwealth scientific and industrial research organi") >= 0 Then Return 206
            If sAffil.IndexOf("belgian nuclear research cent") >= 0 OrElse sAffil.IndexOf("studiecentrum voor kernenergie") >= 0 Then Return 207
            If sAffil.IndexOf("wegener") >= 0 AndAlso sAffil.IndexOf("helmholtz") >= 0 Then Return 208
            ' "imdc" must be the whole affiliation, not just part of it.
            If sAffil = "imdc" OrElse sAffil.IndexOf("international marine and dredging consultants") >= 0 Then Return 209
            If sAffil.IndexOf("walloon agricultural research cent") >= 0 OrElse sAffil.IndexOf("wallon agricultural research cent") >= 0 Then Return 210
            If sAffil.IndexOf("consejo superior de investiga") >= 0 Then Return 211
        End If
        ' The rules from here on run for every text that the branches above did not already return
        ' for, whatever its type.
        If sAffil.IndexOf("ku leuven") >= 0 _
                OrElse (bIsUniversity AndAlso (sAffil.IndexOf("leuven") >= 0 OrElse sAffil.IndexOf("louvain") >= 0) _
                AndAlso sAffil.IndexOf("atholi") >= 0) Then Return 301
        If (bIsUniversity AndAlso sAffil.IndexOf("liege") >= 0) OrElse (sAffil.IndexOf("liege") >= 0 AndAlso sAffil.IndexOf("spatial") >= 0) Then Return 302

        If (sAffil.IndexOf("solar") >= 0 AndAlso sAffil.IndexOf("terrestrial") >= 0 AndAlso sAffil.IndexOf("cent") >= 0 AndAlso sAffil.IndexOf("excellence") >= 0) _
            OrElse (bRoyal AndAlso sAffil.IndexOf("observatory of belgium") >= 0) _
            OrElse (bRoyal AndAlso bIsInstitution AndAlso sAffil.IndexOf("meteorological") >= 0) _
            OrElse (bRoyal AndAlso bIsInstitution AndAlso sAffil.IndexOf("space aeronomy") >= 0) Then Return 303
        If bRoyal AndAlso (sAffil.IndexOf("military academy") >= 0 OrElse sAffil.IndexOf("militaire school") >= 0) Then Return 304
        If sAffil.IndexOf("vanderhave") >= 0 Then Return 305
        ' The spaces around "nasa" keep the abbreviation from matching inside longer words.
        If sAffil.IndexOf("national aeronautics and space administration") >= 0 _
            OrElse sAffil.IndexOf(" nasa") >= 0 _
            OrElse sAffil.IndexOf("nasa ") >= 0 Then Return 306
        ' These two share codes with earlier rules (1001 and 1002), so each compares equal to that
        ' institution.
        If sAffil.IndexOf("hospital erasme") >= 0 Then Return 1001
        If sAffil.IndexOf("geological survey of belgium") >= 0 Then Return 1002

        Return 0
    End Function

    ''' <summary>
    ''' Reads author and affiliation clauses from the query text into caller-supplied arrays,
    ''' starting at index 1. The arrays are not resized here, so they must already be large enough
    ''' for every clause. On return, the counts tell how many entries are valid.
    ''' </summary>
    Public Sub GetAuthorsAndAffiliationsFromScopusQuery(ByRef sQuery As String, ByRef sQueryAuthors() As String, ByRef sQueryAffiliations() As String, ByRef iQueryAuthorsCount As Int32, ByRef iQueryAffiliationsCount As Int32)
        'Input/output quering array and count 

        Dim i1 As Int32
        Dim i2 As Int32

        iQueryAuthorsCount = 0
        ' Each clause runs from the opening marker to the first ")" after it, so a closing bracket
        ' inside the name ends the clause early.
        i1 = sQuery.IndexOf("AUTHOR-NAME(")
        Do Until i1 < 0
            i1 += 12
            i2 = sQuery.IndexOf(")", i1)
            If i2 < 0 Then Exit Do
            ' Clauses with two characters or fewer between the brackets are skipped.
            If i2 - i1 > 2 Then
                iQueryAuthorsCount += 1
                ' Example: AUTHOR-NAME("De-Smet, J.") becomes "de smet j". The steps are
                ' lowercase, trim quotes, drop dots and commas, turn hyphens into spaces, collapse
                ' double spaces, trim, then strip accents.
                sQueryAuthors(iQueryAuthorsCount) = s_StripAccentMarks(sQuery.Substring(i1, i2 - i1).ToLower.Trim(Chr(34)).Replace(".", "").Replace(",", "").Replace("-", " ").Replace("  ", " ").Trim)
            End If
            i1 = sQuery.IndexOf("AUTHOR-NAME(", i2)
            ' A name equal to the one just before it is dropped by taking back the count. Only
            ' adjacent repeats are caught.
            If iQueryAuthorsCount > 1 AndAlso sQueryAuthors(iQueryAuthorsCount) = sQueryAuthors(iQueryAuthorsCount - 1) Then iQueryAuthorsCount -= 1
        Loop

        iQueryAffiliationsCount = 0
        ' Affiliation clauses are parsed the same way. Here an unclosed clause ends the whole sub,
        ' which is the same as exiting the loop, because nothing follows it.
        i1 = sQuery.IndexOf("AFFIL(")
        Do Until i1 < 0
            i1 += 6
            i2 = sQuery.IndexOf(")", i1)
            If i2 < 0 Then Exit Sub
            If (i2 - i1 > 2) Then
                iQueryAffiliationsCount += 1
                ' Affiliations only have accents stripped, are lowercased and have quotes and
                ' spaces trimmed. Punctuation is kept, and the article affiliations are normalized
                ' to match this.
                sQueryAffiliations(iQueryAffiliationsCount) = s_StripAccentMarks(sQuery.Substring(i1, i2 - i1)).ToLower.Trim(Chr(34)).Trim
            End If

            ' An affiliation that repeats the previous one is discarded, as with the authors.
            If iQueryAffiliationsCount > 1 AndAlso sQueryAffiliations(iQueryAffiliationsCount) = sQueryAffiliations(iQueryAffiliationsCount - 1) Then iQueryAffiliationsCount -= 1
            i1 = sQuery.IndexOf("AFFIL(", i2)
        Loop

    End Sub

End Module
