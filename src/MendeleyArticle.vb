''' <summary>
''' Holds one catalogue article's bibliographic fields and reader statistics, fills them from a JSON
''' text using plain string searches, and scores how well the article fits a search.
''' ProcessCatalogJson drives the reading. It cuts out each key's value and passes the reader-count
''' objects to ExtractReaderTypes and ExtractSubDisciplines and the author array to MakeAuthorList,
''' and these write into the shared public fields. Reader statistics are kept as paired 1-based name
''' and count arrays with a separate used count. The constructor's deep copy and Add's merge by name
''' both rely on that layout. CalculateSearchMatchProbability reads the filled fields, normalises
''' identifiers through the s_Standardise functions, and multiplies penalties and a title
''' word-overlap score into fgCorrectSearchMatchProbability, so it needs ProcessCatalogJson to have
''' run first.
''' </summary>
Public Class MendeleyArticle

    ''' <summary>
    ''' Total readers, read from the "reader_count" key; 0 when the value cannot be converted to an
    ''' Integer.
    ''' </summary>
    Public igReaderCount As Integer

    ''' <summary>
    ''' Each reader breakdown is a name array and a count array paired by index, plus a Count field
    ''' giving how many slots are used. Entries start at index 1 and index 0 is left empty. The
    ''' arrays can be longer than Count because they are sized by an upper bound.
    ''' </summary>
    Public sgReaderCountByAcademicStatus() As String
    Public igReaderCountByAcademicStatus() As Integer
    Public igReaderCountByAcademicStatusCount As Integer

    Public sgReaderCountByCountry() As String
    Public igReaderCountByCountry() As Integer
    Public igReaderCountByCountryCount As Integer

    ''' <summary>
    ''' Discipline totals are built by ExtractSubDisciplines as the sum of that discipline's
    ''' sub-discipline counts.
    ''' </summary>
    Public sgReaderCountByDiscipline() As String
    Public igReaderCountByDiscipline() As Integer
    Public igReaderCountByDisciplineCount As Integer

    ''' <summary>
    ''' Names are stored as discipline, underscore, sub-discipline, for example Medicine_Surgery, so
    ''' the same sub-discipline under two disciplines stays separate when Add merges by name.
    ''' </summary>
    Public sgReaderCountBySubDiscipline() As String
    Public igReaderCountBySubDiscipline() As Integer
    Public igReaderCountBySubDisciplineCount As Integer

    Public igGroupCount As Integer

    Public sgID As String
    Public sgType As String
    Public sgMonth As String
    Public igYear As Integer
    Public igDay As Integer
    Public sgAbstract As String
    Public sgTitle As String
    Public sgRevision As String
    Public sgSource As String
    Public sgIssn As String
    Public sgIsbn As String
    Public sgScopus As String
    Public sgDoi As String
    Public sgPmid As String
    ''' <summary>
    ''' Built by MakeAuthorList as "Last, First; " per author, including a trailing "; ".
    ''' </summary>
    Public sgAuthors As String
    Public sgKeywords As String
    Public sgVolume As String
    Public sgIssue As String
    Public sgChapter As String
    Public sgPages As String
    Public sgPublisher As String
    Public sgEditors As String
    Public sgSeries As String
    Public sgInstitution As String
    Public sgCity As String
    Public sgEdition As String
    Public sgLink As String

    ''' <summary>
    ''' Starts at 1, so an article that was never scored counts as a full match;
    ''' CalculateSearchMatchProbability resets it and only ever multiplies it by factors of 1 or
    ''' less.
    ''' </summary>
    Public fgCorrectSearchMatchProbability As Double = 1

    ''' <summary>
    ''' Every key marker is a quoted name followed directly by a colon with no space, so the code
    ''' expects compact JSON such as "year":2015. Each field is taken from the text between its
    ''' marker and a terminator chosen for that field's value type.
    ''' </summary>
    Public Sub ProcessCatalogJson(ByRef sJson As String)
        Dim sJsonSubset As String


        Try
            ' Val reads the leading number and gives 0 for empty text. The Try catches a value too
            ' large for an Integer and falls back to 0.
            igReaderCount = Val(s_TextInMiddle(sJson, Chr(34) & "reader_count" & Chr(34) & ":", ","))
        Catch
            igReaderCount = 0
        End Try

        ' Ending at the first "}" works because these objects hold only flat name:count pairs.
        ' ExtractReaderTypes resizes and fills the field arrays through its ByRef parameters.
        sJsonSubset = s_TextInMiddle(sJson, Chr(34) & "reader_count_by_academic_status" & Chr(34) & ":{", "}")
        ExtractReaderTypes(sJsonSubset, sgReaderCountByAcademicStatus, igReaderCountByAcademicStatus, igReaderCountByAcademicStatusCount)

        sJsonSubset = s_TextInMiddle(sJson, Chr(34) & "reader_count_by_country" & Chr(34) & ":{", "}")
        ExtractReaderTypes(sJsonSubset, sgReaderCountByCountry, igReaderCountByCountry, igReaderCountByCountryCount)

        ' This object nests one object per discipline, so the search stops at the first "}}",
        ' where the last inner object and the outer object close together. Appending "}" restores
        ' the inner brace that the end marker consumed. For example,
        ' ...:{"Medicine":{"Surgery":2}} yields "Medicine":{"Surgery":2}.
        sJsonSubset = (s_TextInMiddle(sJson, Chr(34) & "reader_count_by_subdiscipline" & Chr(34) & ":{", "}}") & "}")
        ExtractSubDisciplines(sJsonSubset)

        ' The first "]" ends the author array, and MakeAuthorList splits the text between the
        ' brackets into one object per author.
        sJsonSubset = s_TextInMiddle(sJson, Chr(34) & "authors" & Chr(34) & ":[", "]")
        MakeAuthorList(sJsonSubset, sgAuthors)


        sgKeywords = s_TextInMiddle(sJson, Chr(34) & "keywords" & Chr(34) & ":[", "]")
        If sgKeywords <> "" Then
            ' Joins the quoted items with "|": "a","b" becomes a|b. Any quote left over, including
            ' one inside a keyword, is removed.
            sgKeywords = sgKeywords.Replace(Chr(34) & "," & Chr(34), "|").Replace(Chr(34), "")
        End If

        Try
            igGroupCount = Val(s_TextInMiddle(sJson, Chr(34) & "group_count" & Chr(34) & ":", ","))
        Catch
            igGroupCount = 0
        End Try

        ' String values include the opening quote in the marker and stop at the next quote
        ' character.
        sgID = s_TextInMiddle(sJson, Chr(34) & "id" & Chr(34) & ":" & Chr(34), Chr(34))
        sgType = s_TextInMiddle(sJson, Chr(34) & "type" & Chr(34) & ":" & Chr(34), Chr(34))
        ' month is read as bare text up to the next comma and kept as a string, unlike year and
        ' day, which go through Val.
        sgMonth = s_TextInMiddle(sJson, Chr(34) & "month" & Chr(34) & ":", ",")
        sgLink = s_TextInMiddle(sJson, Chr(34) & "link" & Chr(34) & ":" & Chr(34), Chr(34))

        sgIssn = s_TextInMiddle(sJson, Chr(34) & "issn" & Chr(34) & ":" & Chr(34), Chr(34))
        sgIsbn = s_TextInMiddle(sJson, Chr(34) & "isbn" & Chr(34) & ":" & Chr(34), Chr(34))

        sgScopus = s_TextInMiddle(sJson, Chr(34) & "scopus" & Chr(34) & ":" & Chr(34), Chr(34))
        sgDoi = s_TextInMiddle(sJson, Chr(34) & "doi" & Chr(34) & ":" & Chr(34), Chr(34))
        sgPmid = s_TextInMiddle(sJson, Chr(34) & "pmid" & Chr(34) & ":" & Chr(34), Chr(34))

        Try
            igYear = Val(s_TextInMiddle(sJson, Chr(34) & "year" & Chr(34) & ":", ","))
        Catch
            igYear = 0
        End Try

        Try
            igDay = Val(s_TextInMiddle(sJson, Chr(34) & "day" & Chr(34) & ":", ","))
        Catch
            igDay = 0
        End Try

        ' Abstract and title may contain escaped quotes, so they end at the quote-comma-quote that
        ' begins the next key rather than at the first quote. In the abstract, each escaped quote
        ' is turned back into a plain quote.
        sgAbstract = s_TextInMiddle(sJson, Chr(34) & "abstract" & Chr(34) & ":" & Chr(34), Chr(34) & "," & Chr(34))
        If sgAbstract.IndexOf("\" & Chr(34)) >= 0 Then
            sgAbstract = sgAbstract.Replace("\" & Chr(34), Chr(34))
        End If
        sgTitle = s_TextInMiddle(sJson, Chr(34) & "title" & Chr(34) & ":" & Chr(34), Chr(34) & "," & Chr(34))
        ' In the title, backslash-quote pairs are dropped entirely rather than restored, so
        ' escaped quotes leave no trace in sgTitle.
        If sgTitle.IndexOf("\" & Chr(34)) >= 0 Then
            sgTitle = sgTitle.Replace("\" & Chr(34), "")
        End If

        sgRevision = s_TextInMiddle(sJson, Chr(34) & "revision" & Chr(34) & ":" & Chr(34), Chr(34))
        ' volume ends at a quote followed by a comma, unlike the neighbouring fields, which stop
        ' at the first quote.
        sgVolume = s_TextInMiddle(sJson, Chr(34) & "volume" & Chr(34) & ":" & Chr(34), Chr(34) & ",")
        sgIssue = s_TextInMiddle(sJson, Chr(34) & "issue" & Chr(34) & ":" & Chr(34), Chr(34))
        sgChapter = s_TextInMiddle(sJson, Chr(34) & "chapter" & Chr(34) & ":" & Chr(34), Chr(34))
        sgPages = s_TextInMiddle(sJson, Chr(34) & "pages" & Chr(34) & ":" & Chr(34), Chr(34))
        sgPublisher = s_TextInMiddle(sJson, Chr(34) & "publisher" & Chr(34) & ":" & Chr(34), Chr(34))

        sgSeries = s_TextInMiddle(sJson, Chr(34) & "series" & Chr(34) & ":" & Chr(34), Chr(34))
        sgInstitution = s_TextInMiddle(sJson, Chr(34) & "institution" & Chr(34) & ":" & Chr(34), Chr(34))
        sgCity = s_TextInMiddle(sJson, Chr(34) & "city" & Chr(34) & ":" & Chr(34), Chr(34))
        sgEdition = s_TextInMiddle(sJson, Chr(34) & "edition" & Chr(34) & ":" & Chr(34), Chr(34))
        sgSource = s_TextInMiddle(sJson, Chr(34) & "source" & Chr(34) & ":" & Chr(34), Chr(34))

    End Sub

    ''' <summary>
    ''' Walks the author array one brace-delimited object at a time. Each pass takes the text
    ''' between a "{" and the next "}", reads last_name and first_name from it, and appends "Last,
    ''' First; ". Two authors give something like "Smith, Ann; Lee, Bo; ". The list is reset first,
    ''' and a "{" with no later "}" ends the walk, keeping the authors added so far.
    ''' </summary>
    Private Sub MakeAuthorList(ByRef sAuthorListJson As String, ByRef sAuthorList As String)
        Dim iAuthorListBlockStart As Integer
        Dim iAuthorListBlockEnd As Integer
        Dim sAuthor As String

        sAuthorList = ""
        iAuthorListBlockStart = sAuthorListJson.IndexOf("{")

        Do While iAuthorListBlockStart >= 0

            iAuthorListBlockEnd = sAuthorListJson.IndexOf("}", iAuthorListBlockStart)
            If iAuthorListBlockEnd < 0 Then Exit Sub

            sAuthor = sAuthorListJson.Substring(iAuthorListBlockStart + 1, iAuthorListBlockEnd - iAuthorListBlockStart - 1)
            sAuthorList = sAuthorList & s_TextInMiddle(sAuthor, Chr(34) & "last_name" & Chr(34) & ":" & Chr(34), Chr(34)) & ", " & s_TextInMiddle(sAuthor, Chr(34) & "first_name" & Chr(34) & ":" & Chr(34), Chr(34)) & "; "

            ' Searching from the closing brace moves past the object just read, so each object is
            ' read once and the loop ends when no "{" remains.
            iAuthorListBlockStart = sAuthorListJson.IndexOf("{", iAuthorListBlockEnd)

        Loop

    End Sub

    ''' <summary>
    ''' Uses the same colon-count sizing and quote-to-colon scan as ExtractReaderTypes, but writes
    ''' the academic-status fields directly instead of ByRef parameters; ProcessCatalogJson fills
    ''' those fields through ExtractReaderTypes.
    ''' </summary>
    Private Sub ExtractAcademicStatuses(ByRef sJsonSubset As String)
        Dim iQuotesStart As Integer
        Dim iQuotesEnd As Integer
        Dim iSearchEnd As Integer

        igReaderCountByAcademicStatusCount = i_CountMatchingCharsInString(sJsonSubset, ":")

        If igReaderCountByAcademicStatusCount = 0 Then Exit Sub

        ReDim sgReaderCountByAcademicStatus(igReaderCountByAcademicStatusCount)
        ReDim igReaderCountByAcademicStatus(igReaderCountByAcademicStatusCount)

        igReaderCountByAcademicStatusCount = 0
        iQuotesEnd = -1

        iSearchEnd = sJsonSubset.Length
        Do
            iQuotesStart = sJsonSubset.IndexOf(Chr(34), iQuotesEnd + 1)
            If iQuotesStart < 0 OrElse iQuotesStart = iSearchEnd Then Exit Sub
            iQuotesEnd = sJsonSubset.IndexOf(Chr(34) & ":", iQuotesStart + 1)
            If iQuotesEnd < 0 OrElse iQuotesEnd >= iSearchEnd - 2 Then Exit Sub
            sgReaderCountByAcademicStatus(igReaderCountByAcademicStatusCount + 1) = sJsonSubset.Substring(iQuotesStart + 1, iQuotesEnd - iQuotesStart)

            iQuotesStart = iQuotesEnd + 2
            iQuotesEnd = sJsonSubset.IndexOf(",", iQuotesStart + 1)
            If iQuotesEnd > 0 Then
                igReaderCountByAcademicStatus(igReaderCountByAcademicStatusCount + 1) = Val(sJsonSubset.Substring(iQuotesStart, iQuotesEnd - iQuotesStart))
                igReaderCountByAcademicStatusCount += 1
            Else
                igReaderCountByAcademicStatus(igReaderCountByAcademicStatusCount + 1) = Val(sJsonSubset.Substring(iQuotesStart))
                igReaderCountByAcademicStatusCount += 1
                Exit Sub
            End If
        Loop

    End Sub


    ''' <summary>
    ''' Parses a flat object body such as "Student":3,"Professor":5 into paired arrays passed ByRef,
    ''' so the caller's fields receive new arrays and the used count. The colon count is an upper
    ''' bound on the number of pairs, so the arrays are sized with it and filled from index 1. A
    ''' colon inside a name only leaves spare slots. With no colon, the count becomes 0 and the
    ''' existing arrays are left as they were.
    ''' </summary>
    Private Sub ExtractReaderTypes(ByRef sJsonSubset As String, ByRef sReaderSubtype() As String, ByRef iReaderSubtype() As Integer, ByRef iReaderSubtypeCount As Integer)
        Dim iQuotesStart As Integer
        Dim iQuotesEnd As Integer
        Dim iSearchEnd As Integer

        iReaderSubtypeCount = i_CountMatchingCharsInString(sJsonSubset, ":")

        If iReaderSubtypeCount = 0 Then Exit Sub

        ReDim sReaderSubtype(iReaderSubtypeCount)
        ReDim iReaderSubtype(iReaderSubtypeCount)

        iReaderSubtypeCount = 0
        ' Starting at -1 makes the first quote search begin at index 0; after that, iQuotesEnd
        ' marks the position after which the next name is searched for.
        iQuotesEnd = -1

        iSearchEnd = sJsonSubset.Length
        Do
            ' Trace for "Student":3,"Professor":5 (length 25). The first name runs from the quote
            ' at 0 to the quote-colon at 8, giving Student, and its count lies between 10 and the
            ' comma at 11, giving 3. The next name starts at the quote at 12 and ends at 22,
            ' giving Professor.
            iQuotesStart = sJsonSubset.IndexOf(Chr(34), iQuotesEnd + 1)
            If iQuotesStart < 0 OrElse iQuotesStart = iSearchEnd Then Exit Sub
            iQuotesEnd = sJsonSubset.IndexOf(Chr(34) & ":", iQuotesStart + 1)
            ' A quote-colon inside the last two characters leaves no room for a count, so the scan
            ' stops there.
            If iQuotesEnd < 0 OrElse iQuotesEnd >= iSearchEnd - 2 Then Exit Sub
            sReaderSubtype(iReaderSubtypeCount + 1) = sJsonSubset.Substring(iQuotesStart + 1, iQuotesEnd - iQuotesStart - 1)

            ' Skips the closing quote and the colon, so the count starts right after them.
            iQuotesStart = iQuotesEnd + 2
            iQuotesEnd = sJsonSubset.IndexOf(",", iQuotesStart + 1)
            ' A following comma ends the count. With no comma this is the last pair, so the rest
            ' of the text is the count and the scan ends. For Professor the count starts at 24, no
            ' comma follows, and Val("5") gives 5.
            If iQuotesEnd > 0 Then
                iReaderSubtype(iReaderSubtypeCount + 1) = Val(sJsonSubset.Substring(iQuotesStart, iQuotesEnd - iQuotesStart))
                iReaderSubtypeCount += 1
            Else
                iReaderSubtype(iReaderSubtypeCount + 1) = Val(sJsonSubset.Substring(iQuotesStart))
                iReaderSubtypeCount += 1
                Exit Sub
            End If
        Loop

    End Sub

    ''' <summary>
    ''' Parses the nested discipline object into two sets of paired arrays at once. Each outer name
    ''' becomes a discipline whose total is the sum of its inner counts, and each inner pair becomes
    ''' a sub-discipline named Discipline_Sub. All four arrays are sized by the total colon count,
    ''' which covers both outer and inner pairs. Both counts are reset first, so input with no colon
    ''' leaves them at 0 and keeps any older arrays.
    ''' </summary>
    Private Sub ExtractSubDisciplines(ByRef sJsonSubset As String)
        Dim iQuotesStart As Integer
        Dim iQuotesEnd As Integer
        Dim iQuotes2Start As Integer
        Dim iQuotes2End As Integer
        Dim iOpeningSquareBracket As Integer
        Dim iClosingSquareBracket As Integer
        Dim sDiscipline As String
        Dim sSubDiscipline As String
        Dim iSearchEnd2 As Integer

        igReaderCountBySubDisciplineCount = i_CountMatchingCharsInString(sJsonSubset, ":")
        igReaderCountByDisciplineCount = 0

        If igReaderCountBySubDisciplineCount = 0 Then Exit Sub

        ReDim sgReaderCountBySubDiscipline(igReaderCountBySubDisciplineCount)
        ReDim igReaderCountBySubDiscipline(igReaderCountBySubDisciplineCount)
        ReDim sgReaderCountByDiscipline(igReaderCountBySubDisciplineCount)
        ReDim igReaderCountByDiscipline(igReaderCountBySubDisciplineCount)

        igReaderCountBySubDisciplineCount = 0
        iClosingSquareBracket = -1

        iSearchEnd2 = sJsonSubset.Length
        Do
            ' Each discipline name is searched for after the previous inner object's closing
            ' brace; on the first pass the search starts at index 0.
            iQuotesStart = sJsonSubset.IndexOf(Chr(34), iClosingSquareBracket + 1)
            If iQuotesStart < 0 OrElse iQuotesStart = iSearchEnd2 Then Exit Sub
            ' The marker is a quote, a colon and an opening brace, so it matches only a name that
            ' opens an inner object, never an inner name followed by a number.
            iQuotesEnd = sJsonSubset.IndexOf("" & Chr(34) & ":{", iQuotesStart + 1)
            If iQuotesEnd < 0 OrElse iQuotesEnd >= iSearchEnd2 - 3 Then Exit Sub

            igReaderCountByDisciplineCount += 1

            sgReaderCountByDiscipline(igReaderCountByDisciplineCount) = sJsonSubset.Substring(iQuotesStart + 1, iQuotesEnd - iQuotesStart - 1)

            ' Skips the quote, colon and brace, so this points at the first character inside the
            ' inner object.
            iOpeningSquareBracket = iQuotesEnd + 3

            If iClosingSquareBracket >= iSearchEnd2 - 4 Then Exit Sub
            iClosingSquareBracket = sJsonSubset.IndexOf("}", iOpeningSquareBracket + 1)
            If iClosingSquareBracket < 0 OrElse iClosingSquareBracket >= iSearchEnd2 Then Exit Sub

            ' The inner object's body without its braces, e.g. "Surgery":2,"Nursing":1, is scanned
            ' below with the same quote-to-colon method as ExtractReaderTypes.
            sSubDiscipline = sJsonSubset.Substring(iOpeningSquareBracket, iClosingSquareBracket - iOpeningSquareBracket)

            iQuotes2End = -1
            Do
                iQuotes2Start = sSubDiscipline.IndexOf(Chr(34), iQuotes2End + 1)
                If iQuotes2Start < 0 OrElse iQuotes2Start = sSubDiscipline.Length Then Exit Do
                iQuotes2End = sSubDiscipline.IndexOf(Chr(34) & ":", iQuotes2Start + 1)
                If iQuotes2End < 0 OrElse iQuotes2End >= sSubDiscipline.Length - 2 Then Exit Do
                sDiscipline = sSubDiscipline.Substring(iQuotes2Start + 1, iQuotes2End - iQuotes2Start - 1)

                iQuotes2Start = iQuotes2End + 2
                iQuotes2End = sSubDiscipline.IndexOf(",", iQuotes2Start + 1)

                igReaderCountBySubDisciplineCount += 1
                ' Trace for "Medicine":{"Surgery":2,"Nursing":1}: Medicine_Surgery gets 2,
                ' Medicine_Nursing gets 1, and each is added to the discipline total, leaving
                ' Medicine at 3.
                sgReaderCountBySubDiscipline(igReaderCountBySubDisciplineCount) = sgReaderCountByDiscipline(igReaderCountByDisciplineCount) & "_" & sDiscipline
                ' No comma after the count means this is the last pair in the inner object. The
                ' inner loop ends, and the outer loop looks for the next discipline after the
                ' closing brace.
                If iQuotes2End < 0 Then
                    igReaderCountBySubDiscipline(igReaderCountBySubDisciplineCount) = Val(sSubDiscipline.Substring(iQuotes2Start))
                    igReaderCountByDiscipline(igReaderCountByDisciplineCount) += igReaderCountBySubDiscipline(igReaderCountBySubDisciplineCount)
                    Exit Do
                Else
                    igReaderCountBySubDiscipline(igReaderCountBySubDisciplineCount) = Val(sSubDiscipline.Substring(iQuotes2Start, iQuotes2End - iQuotes2Start))
                    igReaderCountByDiscipline(igReaderCountByDisciplineCount) += igReaderCountBySubDiscipline(igReaderCountBySubDisciplineCount)
                End If
            Loop
        Loop
    End Sub

    ''' <summary>
    ''' Reduces a DOI written in common forms to a bare lower-case identifier, so two DOIs can be
    ''' compared as strings. The steps run in this order: lowercase and trim, drop a leading "doi ",
    ''' remove every space, then drop a leading "doi:" and the listed URL prefixes. For example,
    ''' "DOI: 10.1000/ABC" becomes "doi:10.1000/abc" once spaces are removed, then "10.1000/abc".
    ''' Nothing, empty or all-space input gives an empty string.
    ''' </summary>
    Private Function s_StandardiseDOI(ByRef sDoi As String) As String
        Dim sStandardised As String

        If sDoi Is Nothing OrElse sDoi = "" Then Return ""

        sStandardised = sDoi.ToLower.Trim

        If sStandardised = "" Then Return ""

        Try
            If sStandardised.IndexOf("doi ") = 0 Then sStandardised = sStandardised.Substring(4)
        Catch
            Return ""
        End Try

        If sStandardised.IndexOf(" ") >= 0 Then
            sStandardised = sStandardised.Replace(" ", "")
            If sStandardised = "" Then Return ""
        End If

        Try
            If sStandardised.IndexOf("doi:") = 0 Then sStandardised = sStandardised.Substring(4)
        Catch
            Return ""
        End Try
        Try
            If sStandardised.IndexOf("http://dx.doi.org/") = 0 Then sStandardised = sStandardised.Substring(18)
        Catch
            Return ""
        End Try
        Try
            If sStandardised.IndexOf("https://dx.doi.org/") = 0 Then sStandardised = sStandardised.Substring(19)
            If sStandardised.IndexOf("https://doi.org/") = 0 Then sStandardised = sStandardised.Substring(16)
        Catch
            Return ""
        End Try

        Return sStandardised

    End Function

    ''' <summary>
    ''' Only lowercases and removes spaces; no prefix is stripped. For example, "12 345" becomes
    ''' "12345".
    ''' </summary>
    Private Function s_StandardisePmid(ByRef sPmid As String) As String
        Dim sStandardised As String

        If sPmid Is Nothing OrElse sPmid = "" Then Return ""

        sStandardised = sPmid.ToLower.Replace(" ", "")

        If sStandardised = "" Then Return ""

        Return sStandardised

    End Function

    ''' <summary>
    ''' Lowercases, removes spaces and a leading "scopus_id:", then keeps the text from the last
    ''' minus sign onward, including the sign, when that sign is not the first character. For
    ''' example, "2-s2.0-123" gives "-123" and "SCOPUS_ID:123" gives "123".
    ''' </summary>
    Private Function s_StandardiseScopus(ByRef sScopus As String) As String
        Dim sStandardised As String
        Dim iMinusSign As Integer

        If sScopus Is Nothing OrElse sScopus = "" Then Return ""

        sStandardised = sScopus.ToLower.Replace(" ", "")

        If sStandardised = "" Then Return ""

        Try
            If sStandardised.IndexOf("scopus_id:") = 0 Then sStandardised = sStandardised.Substring(10)
        Catch
            Return ""
        End Try
        iMinusSign = sStandardised.LastIndexOf("-")
        If iMinusSign > 0 Then
            Try
                sStandardised = sStandardised.Substring(iMinusSign)
            Catch
                Return ""
            End Try
        End If

        Return sStandardised

    End Function

    ''' <summary>
    ''' Scores how likely it is that this article is the one a search describes. The score starts at
    ''' 1, penalty factors are multiplied in, and the result is left in
    ''' fgCorrectSearchMatchProbability. Identifiers are checked first: when a DOI, Scopus ID or
    ''' PubMed ID on both sides standardises to the same non-empty value, the method returns at once
    ''' with the score built so far, so later checks cannot lower it. Otherwise, identifier
    ''' mismatches, years outside the range, a missing first author and weak title overlap each
    ''' scale the score down.
    ''' </summary>
    Public Sub CalculateSearchMatchProbability(ByRef sQuery As String, ByRef sSearchTitle As String, ByRef sSearchAuthors As String, ByVal iMinYear As Integer, ByVal iMaxYear As Integer, ByRef sSearchDoi As String, ByRef sSearchScopus As String, ByRef sSearchPubMed As String, ByRef sSearchSourceNoPointUsing As String)
        Dim sDOI As String
        Dim sDOIentered As String
        Dim sSearchScopusID As String
        Dim sScopusID As String
        Dim sSearchPmid As String
        Dim sPubmed As String
        Dim asAuthors() As String
        Dim sFirstSearchAuthor As String
        Dim sAuthorsLowCase As String
        Dim asSearchTitle() As String
        Dim iIndexOf As Integer

        Dim iYearRange As Integer

        fgCorrectSearchMatchProbability = 1.0#

        ' An empty identifier on either side skips this check, leaving the score unchanged rather
        ' than penalised.
        If sSearchDoi <> "" AndAlso sgDoi <> "" Then
            sDOIentered = s_StandardiseDOI(sSearchDoi)
            sDOI = s_StandardiseDOI(sgDoi)
            If sDOIentered = sDOI AndAlso sDOI <> "" Then Exit Sub 'DOI will determine whether the result will be included or not
            If sDOIentered <> "" AndAlso sDOI <> "" Then fgCorrectSearchMatchProbability *= 0.1 'wrong DOI - unlikely to process this article
        End If

        ' A Scopus match returns even after a DOI mismatch, in which case the score stays at 0.1.
        If sSearchScopus <> "" AndAlso sgScopus <> "" Then
            sSearchScopusID = s_StandardiseScopus(sSearchScopus)
            sScopusID = s_StandardiseScopus(sgScopus)
            If sSearchScopusID = sScopusID AndAlso sScopusID <> "" Then Exit Sub 'Scopus ID will determine whether the result will be included or not
            If sSearchScopusID <> "" AndAlso sScopusID <> "" Then fgCorrectSearchMatchProbability *= 0.1 'wrong Scopus ID - unlikely to process this article
        End If

        If sSearchPubMed <> "" AndAlso sgPmid <> "" Then
            sSearchPmid = s_StandardisePmid(sSearchPubMed)
            sPubmed = s_StandardisePmid(sgPmid)
            If sSearchPmid = sPubmed AndAlso sPubmed <> "" Then Exit Sub 'PubMed ID will determine whether the result will be included or not
            If sSearchPmid <> "" AndAlso sPubmed <> "" Then fgCorrectSearchMatchProbability *= 0.2 'wrong PubMed ID - unlikely to process this article
        End If

        'Year of Publication Match Probability
        If iMinYear > 0 Then
            ' A limit of 0 disables this check. With iMinYear 2010, a year of 2009 gives -1 and
            ' halves the score, 2008 or earlier multiplies it by 0.1, and 2010 onward leaves it
            ' unchanged. A year stored as 0 counts as far too early.
            iYearRange = (igYear - iMinYear)
            If iYearRange = -1 Then
                fgCorrectSearchMatchProbability *= 0.5
            ElseIf iYearRange < -1 Then
                fgCorrectSearchMatchProbability *= 0.1
            End If
        End If
        If iMaxYear > 0 Then
            ' Mirrors the lower bound. Factors from all checks multiply: one year too late
            ' combined with a wrong DOI gives 0.1 × 0.5 = 0.05.
            iYearRange = (igYear - iMaxYear)
            If iYearRange = 1 Then
                fgCorrectSearchMatchProbability *= 0.5
            ElseIf iYearRange > 1 Then
                fgCorrectSearchMatchProbability *= 0.1
            End If
        End If

        If sSearchAuthors <> "" Then
            ' Only the first comma-separated search author is used. "Smith J, Jones K" gives
            ' "Smith J", which is trimmed and cut at its first space to "Smith". Spaces, hyphens,
            ' semicolons and dots are then removed, the text is lowercased and passed through
            ' s_StripAccentMarks, giving "smith".
            asAuthors = sSearchAuthors.Split(Chr(44))
            ' The cut to the first word happens only when the first space is after position 0. An
            ' entry with a leading space keeps all its words, joined once spaces are removed: "
            ' Smith J" becomes "smithj".
            If asAuthors(0).IndexOf(" ") > 0 Then
                asAuthors(0) = asAuthors(0).Trim
                iIndexOf = asAuthors(0).IndexOf(" ")
                If iIndexOf > 0 Then
                    asAuthors(0) = asAuthors(0).Substring(0, iIndexOf)
                End If
            End If
            sFirstSearchAuthor = s_StripAccentMarks(asAuthors(0).Replace(" ", "").Replace("-", "").Replace(";", "").Replace(".", "").ToLower)
            If sFirstSearchAuthor <> "" Then
                ' sgAuthors is searched with spaces and hyphens removed, so "smith" is found in
                ' "smith,ann;lee,bo;". A substring match is enough, so part of a longer surname
                ' also counts as found.
                sAuthorsLowCase = s_StripAccentMarks(sgAuthors.Replace("-", "").Replace(" ", "").ToLower)
                If sAuthorsLowCase.IndexOf(sFirstSearchAuthor) < 0 Then
                    fgCorrectSearchMatchProbability *= 0.5
                End If
            End If
        End If

        ' A title containing " | " is treated as alternatives: the score uses the best similarity
        ' among the whole text and each of the first two sides, trimmed. Because the separator is
        ' found after position 0, Split yields at least two parts, so index 1 exists. An empty
        ' title leaves the score as it is.
        If sSearchTitle.IndexOf(Chr(32) & "|" & Chr(32)) > 0 Then
            asSearchTitle = sSearchTitle.Split(Chr(124))
            fgCorrectSearchMatchProbability *= Math.Max(Math.Max(fTwoSentencesSimilarity(sSearchTitle, sgTitle), fTwoSentencesSimilarity(asSearchTitle(0).Trim, sgTitle)), fTwoSentencesSimilarity(asSearchTitle(1).Trim, sgTitle))
        ElseIf sSearchTitle <> "" Then
            fgCorrectSearchMatchProbability *= fTwoSentencesSimilarity(sSearchTitle, sgTitle)
        End If

    End Sub

    ''' <summary>
    ''' Returns a word-overlap score from 0 to 1. Both texts go through s_StripAccentMarks, lose
    ''' commas, semicolons and dots, have hyphens turned into spaces, and are lowercased and split
    ''' on spaces. Identical word sequences return 1. Otherwise, each word of either text that
    ''' appears anywhere in the other counts once, and the total is divided by the combined word
    ''' count. An empty text on either side returns 0.
    ''' </summary>
    Private Function fTwoSentencesSimilarity(ByRef sSentence1 As String, ByRef sSentence2 As String) As Double
        Dim asWords1() As String
        Dim asWords2() As String
        Dim i As Integer
        Dim j As Integer
        Dim iMatchedWordsCount As Integer

        If sSentence1 = "" OrElse sSentence2 = "" Then Return 0

        asWords1 = s_StripAccentMarks(sSentence1).Replace(",", "").Replace(";", "").Replace(".", "").Replace("-", " ").ToLower.Split(" ")
        asWords2 = s_StripAccentMarks(sSentence2).Replace(",", "").Replace(";", "").Replace(".", "").Replace("-", " ").ToLower.Split(" ")
        If UBound(asWords1) < 0 OrElse UBound(asWords2) < 0 Then Return 0

        ' Position-by-position check: 1 is returned immediately only when the word counts are
        ' equal and every word lines up.
        If UBound(asWords1) = UBound(asWords2) Then
            For i = 0 To UBound(asWords1)
                If asWords1(i) = asWords2(i) Then iMatchedWordsCount += 1
            Next
            If iMatchedWordsCount = UBound(asWords1) + 1 Then Return 1
        End If

        iMatchedWordsCount = 0

        For i = 0 To UBound(asWords1)
            For j = 0 To UBound(asWords2)
                If asWords1(i) = asWords2(j) Then
                    iMatchedWordsCount += 1
                    Exit For
                End If
            Next
        Next

        ' Counting in both directions makes the score symmetric. "gene expression in mice" against
        ' "gene expression in rats" matches 3 words each way, so the score is 6 / 8 = 0.75.
        ' Repeated words are each counted, and double spaces produce empty words that also count.
        For i = 0 To UBound(asWords2)
            For j = 0 To UBound(asWords1)
                If asWords2(i) = asWords1(j) Then
                    iMatchedWordsCount += 1
                    Exit For
                End If
            Next
        Next

        ' Adding 2 turns the two upper bounds into word counts, and / gives a Double, so the ratio
        ' is not rounded.
        Return (iMatchedWordsCount / (UBound(asWords1) + UBound(asWords2) + 2))

    End Function

    ''' <summary>
    ''' Creates an empty article, or, given templateArticle, a copy of all its fields including the
    ''' match probability. MakeArrayCopy builds new count arrays element by element, so Add on the
    ''' copy, which changes counts in place, leaves the template's arrays untouched. Without a
    ''' template the score keeps its initial 1.
    ''' </summary>
    Public Sub New(Optional ByRef templateArticle As MendeleyArticle = Nothing)

        If templateArticle Is Nothing = False Then

            igReaderCount = templateArticle.igReaderCount


            MakeArrayCopy(templateArticle.sgReaderCountByAcademicStatus, sgReaderCountByAcademicStatus)
            MakeArrayCopy(templateArticle.igReaderCountByAcademicStatus, igReaderCountByAcademicStatus)
            igReaderCountByAcademicStatusCount = templateArticle.igReaderCountByAcademicStatusCount

            MakeArrayCopy(templateArticle.sgReaderCountByCountry, sgReaderCountByCountry)
            MakeArrayCopy(templateArticle.igReaderCountByCountry, igReaderCountByCountry)
            igReaderCountByCountryCount = templateArticle.igReaderCountByCountryCount

            MakeArrayCopy(templateArticle.sgReaderCountByDiscipline, sgReaderCountByDiscipline)
            MakeArrayCopy(templateArticle.igReaderCountByDiscipline, igReaderCountByDiscipline)
            igReaderCountByDisciplineCount = templateArticle.igReaderCountByDisciplineCount

            MakeArrayCopy(templateArticle.sgReaderCountBySubDiscipline, sgReaderCountBySubDiscipline)
            MakeArrayCopy(templateArticle.igReaderCountBySubDiscipline, igReaderCountBySubDiscipline)
            igReaderCountBySubDisciplineCount = templateArticle.igReaderCountBySubDisciplineCount

            igGroupCount = templateArticle.igGroupCount

            sgID = templateArticle.sgID
            sgType = templateArticle.sgType
            sgMonth = templateArticle.sgMonth
            igYear = templateArticle.igYear
            igDay = templateArticle.igDay
            sgAbstract = templateArticle.sgAbstract
            sgTitle = templateArticle.sgTitle
            sgRevision = templateArticle.sgRevision
            sgSource = templateArticle.sgSource
            sgIssn = templateArticle.sgIssn
            sgIsbn = templateArticle.sgIsbn
            sgScopus = templateArticle.sgScopus
            sgDoi = templateArticle.sgDoi
            sgPmid = templateArticle.sgPmid
            sgAuthors = templateArticle.sgAuthors
            sgKeywords = templateArticle.sgKeywords
            sgVolume = templateArticle.sgVolume
            sgIssue = templateArticle.sgIssue
            sgChapter = templateArticle.sgChapter
            sgPages = templateArticle.sgPages
            sgPublisher = templateArticle.sgPublisher
            sgEditors = templateArticle.sgEditors
            sgSeries = templateArticle.sgSeries
            sgInstitution = templateArticle.sgInstitution
            sgCity = templateArticle.sgCity
            sgEdition = templateArticle.sgEdition
            sgLink = templateArticle.sgLink

            fgCorrectSearchMatchProbability = templateArticle.fgCorrectSearchMatchProbability

        End If

    End Sub

    ''' <summary>
    ''' Merges another article's reader statistics into this one. The reader and group totals are
    ''' summed, and each breakdown is merged by name through AddNameValueArrays. Bibliographic
    ''' fields and the match probability keep this article's values, and a Nothing argument changes
    ''' nothing.
    ''' </summary>
    Public Sub Add(ByRef extraArticle As MendeleyArticle)

        If extraArticle Is Nothing Then Exit Sub

        igReaderCount += extraArticle.igReaderCount

        AddNameValueArrays(sgReaderCountByAcademicStatus, igReaderCountByAcademicStatus, igReaderCountByAcademicStatusCount, extraArticle.sgReaderCountByAcademicStatus, extraArticle.igReaderCountByAcademicStatus, extraArticle.igReaderCountByAcademicStatusCount)
        AddNameValueArrays(sgReaderCountByCountry, igReaderCountByCountry, igReaderCountByCountryCount, extraArticle.sgReaderCountByCountry, extraArticle.igReaderCountByCountry, extraArticle.igReaderCountByCountryCount)
        AddNameValueArrays(sgReaderCountByDiscipline, igReaderCountByDiscipline, igReaderCountByDisciplineCount, extraArticle.sgReaderCountByDiscipline, extraArticle.igReaderCountByDiscipline, extraArticle.igReaderCountByDisciplineCount)
        AddNameValueArrays(sgReaderCountBySubDiscipline, igReaderCountBySubDiscipline, igReaderCountBySubDisciplineCount, extraArticle.sgReaderCountBySubDiscipline, extraArticle.igReaderCountBySubDiscipline, extraArticle.igReaderCountBySubDisciplineCount)

        igGroupCount += extraArticle.igGroupCount

    End Sub

    ''' <summary>
    ''' Merges one 1-based name/count list into another. Counts for names already present are added,
    ''' unseen names are appended in their original order, and iMainCount grows to match. Names must
    ''' match exactly, including case. When the main list is empty, it is replaced by new arrays
    ''' holding a copy of the added list. Example: main A:2,B:1 plus added B:3,C:4 gives A:2,B:4,C:4
    ''' with a count of 3.
    ''' </summary>
    Private Sub AddNameValueArrays(ByRef sMainNames() As String, ByRef iMainValues() As Integer, ByRef iMainCount As Integer, ByRef sAddNames() As String, ByRef iAddValues() As Integer, ByRef iAddCount As Integer)
        Dim bNamesMatched() As Boolean
        Dim i As Integer
        Dim j As Integer
        Dim iMatchedNames As Integer

        If iAddCount < 1 Then Exit Sub

        If iMainCount = 0 Then
            ReDim sMainNames(iAddCount)
            ReDim iMainValues(iAddCount)
            Do While iMainCount < iAddCount
                iMainCount += 1
                sMainNames(iMainCount) = sAddNames(iMainCount)
                iMainValues(iMainCount) = iAddValues(iMainCount)
            Loop
        Else
            ' bNamesMatched records which added entries were summed, so the second pass appends
            ' only the rest; iMatchedNames counts them.
            ReDim bNamesMatched(iAddCount)
            For i = 1 To iAddCount
                bNamesMatched(i) = False
                For j = 1 To iMainCount
                    If sAddNames(i) = sMainNames(j) Then
                        iMainValues(j) += iAddValues(i)
                        bNamesMatched(i) = True
                        iMatchedNames += 1
                        Exit For
                    End If
                Next
            Next
            If iMatchedNames = iAddCount Then Exit Sub
            ' The arrays grow only when the free slots past iMainCount (UBound minus count) cannot
            ' hold the unmatched names. In the example above, the upper bound is 2, the count is 2
            ' and one name is unmatched, so the new upper bound is 2 + 1 - 0 = 3.
            If iAddCount - iMatchedNames > UBound(sMainNames) - iMainCount Then
                ReDim Preserve sMainNames(UBound(sMainNames) + (iAddCount - iMatchedNames) - (UBound(sMainNames) - iMainCount))
                ReDim Preserve iMainValues(UBound(sMainNames) + (iAddCount - iMatchedNames) - (UBound(sMainNames) - iMainCount))
            End If

            For i = 1 To iAddCount
                If bNamesMatched(i) = False Then
                    iMainCount += 1
                    sMainNames(iMainCount) = sAddNames(i)
                    iMainValues(iMainCount) = iAddValues(i)
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Gives the target a new array with the same upper bound and copies every element, index 0
    ''' included; a Nothing source makes the target Nothing. Strings are immutable, so copying their
    ''' references keeps the two articles independent.
    ''' </summary>
    Private Sub MakeArrayCopy(ByRef sSourceArray() As String, ByRef sTargetArray() As String)
        Dim i As Integer

        If sSourceArray Is Nothing Then
            sTargetArray = Nothing
        Else
            ReDim sTargetArray(UBound(sSourceArray))
            For i = 0 To UBound(sSourceArray)
                sTargetArray(i) = sSourceArray(i)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Integer overload for the count arrays, following the same rules.
    ''' </summary>
    Private Sub MakeArrayCopy(ByRef iSourceArray() As Integer, ByRef iTargetArray() As Integer)
        Dim i As Integer

        If iSourceArray Is Nothing Then
            iTargetArray = Nothing
        Else
            ReDim iTargetArray(UBound(iSourceArray))
            For i = 0 To UBound(iSourceArray)
                iTargetArray(i) = iSourceArray(i)
            Next
        End If
    End Sub


End Class
