' Scrapes Goodreads HTML pages into tab-separated text files, each starting with a header row:
' author book lists, group member lists with each member's read shelf, group discussions, and list
' or shelf pages. Each top-level routine opens its writers, loops over its inputs and calls a
' per-item routine, which keeps calling a per-page routine until the page URL passed by reference
' comes back empty. Each per-page routine fetches the HTML, clears the URL, pauses, sets the URL
' to the next-page link if it finds one, then cuts the page into records between successive start
' markers and pulls fields out with s_TextInMiddle. Progress goes into the calling form's caption,
' with DoEvents after each update so the window keeps responding. Book and reader IDs are fed into
' three parallel arrays that double in size when full.
Imports System.IO

Partial Module PageScraping

#Region "Fail due to Ajax"
    '2016-01
    'This replicates a published method
    'using Ajax to extract comments from the Goodreads web page.
    'Unfortunately it fails because
    'the track id is hard-coded, and computed only once a day.
    'The correct track id for a given day is at the top of the
    'response to a "http://www.goodreads.com/trackid" call.
    Private Sub GetAllBookReaders__fail_due_to_Ajax(ByRef sBookIDs() As String,
                                                    ByVal iBookCount As Integer,
                                                    ByRef sReaderIDs() As String,
                                                    ByRef iReaderIDsLessPtr() As Integer,
                                                    ByRef iReaderIDsMorePtr() As Integer,
                                                    ByRef iReaderCount As Integer,
                                                    ByRef iReaderMax As Integer,
                                                    ByRef sSaveFile As String,
                                                    ByRef frmForm As Search)
        Dim iBookNo As Integer
        ' A zero iReaderMax means the arrays have not been sized yet, so they get 1000000 slots;
        ' ReDim Preserve keeps any existing entries, and all three arrays get the same bound so
        ' they stay parallel.
        If iReaderMax = 0 Then
            iReaderMax = 1000000
            ReDim Preserve sReaderIDs(iReaderMax)
            ReDim Preserve iReaderIDsLessPtr(iReaderMax)
            ReDim Preserve iReaderIDsMorePtr(iReaderMax)
        End If
        ' The writer overwrites sSaveFile, is shared by every book and page call below, and is
        ' closed only after the last book; the header and each data row both have eight
        ' tab-separated fields.
        Dim swOutReaders As New StreamWriter(sSaveFile)
        swOutReaders.WriteLine("BookID" & vbTab & "ReaderID" & vbTab & "ReaderName" & vbTab &
                               "ReaderRating" & vbTab & "ReaderDate" & vbTab &
                               "ReaderReview" & vbTab & "ReaderReviewLikes" & vbTab &
                               "ReaderReviewComments")
        ' sBookIDs is read from index 1 through iBookCount, so slot 0 is not used here.
        For iBookNo = 1 To iBookCount
            frmForm.Text = iBookNo & "/" & iBookCount
            ' DoEvents lets the form repaint the new caption and handle input between books.
            System.Windows.Forms.Application.DoEvents()
            GetBookReaders__fail_due_to_Ajax(sBookIDs(iBookNo), sReaderIDs, iReaderIDsLessPtr, iReaderIDsMorePtr, iReaderCount, iReaderMax, swOutReaders, frmForm)
        Next iBookNo
        swOutReaders.Close()
    End Sub

    ''' <summary>
    ''' Walks every page for one book. It starts at the book's page URL and keeps calling the page
    ''' routine, which replaces the URL with the next-page link or an empty string, so the loop ends
    ''' after the first page without a next link. frmText saves the caller's caption so each page
    ''' URL is added to it instead of piling up.
    ''' </summary>
    Private Sub GetBookReaders__fail_due_to_Ajax(ByRef sBookID As String,
                                                 ByRef sReaderIDs() As String,
                                                 ByRef iReaderIDsLessPtr() As Integer,
                                                 ByRef iReaderIDsMorePtr() As Integer,
                                                 ByRef iReaderCount As Integer,
                                                 ByRef iReaderMax As Integer,
                                                 ByRef swOutReaders As StreamWriter,
                                                 ByRef frmForm As Search)
        Dim frmText = frmForm.Text
        Dim sBookReadersPageURL As String = "https://www.goodreads.com/book/show/" &
        sBookID
        Do Until sBookReadersPageURL = ""
            frmForm.Text = frmText & ": " & sBookReadersPageURL
            System.Windows.Forms.Application.DoEvents()
            ' The URL is passed by reference; this call both reads it and sets it for the next
            ' pass of the loop.
            GetBookReadersPage__fail_due_to_Ajax(sBookReadersPageURL, sBookID, sReaderIDs, iReaderIDsLessPtr, iReaderIDsMorePtr, iReaderCount, iReaderMax, swOutReaders, frmForm)
        Loop
    End Sub

    ''' <summary>
    ''' Handles one fetched page: it reports the next page back through sBookReadersPageURL, writes
    ''' one row per record and hands each record's ID to the shared ID arrays.
    ''' </summary>
    Private Sub GetBookReadersPage__fail_due_to_Ajax(ByRef sBookReadersPageURL As String,
                                                     ByRef sBookID As String,
                                                     ByRef sReaderIDs() As String,
                                                     ByRef iReaderIDsLessPtr() As Integer,
                                                     ByRef iReaderIDsMorePtr() As Integer,
                                                     ByRef iReaderCount As Integer,
                                                     ByRef iReaderMax As Integer,
                                                     ByRef swOutReaders As StreamWriter,
                                                     ByRef frmForm As Search)
        Dim sHTML As String
        Dim iRecordStart, iRecordEnd As Integer
        Dim sReaderID, sReaderName, sReaderURL, sReaderRating, sReaderDate,
        sReaderReview, sReaderReviewLikes As String
        sHTML = s_GetHTML(sBookReadersPageURL)
        ' Cleared right after the fetch, so the caller's loop stops after this page unless a
        ' next-page link is found below.
        sBookReadersPageURL = ""
        ResponsiveSleep2(1000)
        'Get URL of next page (if any)
        iRecordStart = sHTML.IndexOf(
        "<a class=""next_page"" rel=""next""")
        ' IndexOf returns -1 when nothing is found, so only a match after the start of the HTML
        ' leads on to the path search.
        If iRecordStart > 0 Then
            iRecordStart = sHTML.IndexOf("/group/", iRecordStart)
            If iRecordStart > 0 Then
                ' The closing quote is searched from ten characters into the path. The text
                ' between is prefixed with the site host; for example, a path at index 500 whose
                ' quote is at index 530 gives a 30-character relative URL.
                iRecordEnd = sHTML.IndexOf("""",
                                           iRecordStart + 10)
                If iRecordEnd > 0 Then sBookReadersPageURL = "https://www.goodreads.com" &
                sHTML.Substring(iRecordStart,
                                iRecordEnd - iRecordStart)
            End If
        End If
        'Get list of ratings
        iRecordStart = sHTML.IndexOf(
        "<tr itemscope itemtype=""http://schema.org/Book"">")
        ' Each record runs from its start marker to the next marker, or to the end of the HTML for
        ' the last record; the loop ends when no marker was found or the final record has been
        ' handled.
        Do Until iRecordStart <= 0 Or
            iRecordEnd >= sHTML.Length
            ' Searching from 25 characters on skips the marker this record begins with, because
            ' the marker is longer than that.
            iRecordEnd = sHTML.IndexOf(
            "<tr itemscope itemtype=""http://schema.org/Book"">",
            iRecordStart + 25)
            If iRecordEnd < 0 Then iRecordEnd = sHTML.Length
            'Get reader id
            sReaderID = s_TextInMiddle(sHTML,
                                       "href=""/book/show/",
                                       """",
                                       iRecordStart, iRecordEnd)
            'Get name
            sReaderName = s_TextInMiddle(sHTML,
                                         "<a title=""",
                                         """",
                                         iRecordStart, iRecordEnd)
            'Get url
            sReaderURL = s_TextInMiddle(sHTML,
                                        "href=""/author/show/",
                                        """",
                                        iRecordStart, iRecordEnd)
            'Get rating and date
            sReaderRating = s_TextInMiddle(sHTML,
                                           "</span></span> ",
                                           " avg rating",
                                           iRecordStart, iRecordEnd).Trim
            sReaderDate = s_TextInMiddle(sHTML,
                                         "</span></span> ",
                                         " avg rating",
                                         iRecordStart, iRecordEnd).Trim
            'Get review
            sReaderReview = s_TextInMiddle(sHTML,
                                           "</span></span> ",
                                           " avg rating",
                                           iRecordStart, iRecordEnd).Trim
            'Get review likes
            sReaderReviewLikes = s_TextInMiddle(sHTML,
                                                "avg rating &mdash; ",
                                                " rating",
                                                iRecordStart, iRecordEnd).Trim
            ' One row per record goes to the shared writer before the ID is recorded, so rows are
            ' written even for IDs already seen.
            swOutReaders.WriteLine(sBookID & vbTab &
                               sReaderID & vbTab & sReaderName & vbTab &
                               sReaderURL & vbTab &
                               sReaderRating & vbTab & sReaderDate & vbTab &
                               sReaderReview & vbTab & sReaderReviewLikes)
            ' When the count reaches capacity, all three arrays double together (for example
            ' 1000000 to 2000000), so the next entry fits and the arrays keep the same length.
            If iReaderMax = iReaderCount Then
                iReaderMax *= 2
                ReDim Preserve sReaderIDs(iReaderMax)
                ReDim Preserve iReaderIDsLessPtr(iReaderMax)
                ReDim Preserve iReaderIDsMorePtr(iReaderMax)
            End If
            ' The ID goes to i_GetTriePositionForString together with the three parallel arrays,
            ' with False as the last argument; iReaderCount is passed by reference so that call
            ' can change it.
            i_GetTriePositionForString(sReaderID, sReaderIDs, iReaderIDsLessPtr, iReaderIDsMorePtr, iReaderCount, False)
            ' The next record begins where this one ended.
            iRecordStart = iRecordEnd
        Loop
    End Sub

#End Region
#Region "GoodReadS shared book information"
    ''' <summary>
    ''' Collects the books of many authors into one file. sAuthorURLs is visited from index 1 to
    ''' iAuthorCount through GetAuthorsBooks, and every author writes to the same writer and the
    ''' same book ID arrays, so IDs build up across authors.
    ''' </summary>
    Private Sub GetAllAuthorsBooks(ByRef sAuthorURLs() As String,
                                   ByVal iAuthorCount As Integer,
                                   ByRef sBookIDs() As String,
                                   ByRef iBookIDsLessPtr() As Integer,
                                   ByRef iBookIDsMorePtr() As Integer,
                                   ByRef iBookCount As Integer,
                                   ByRef iBookMax As Integer,
                                   ByRef sSaveFile As String,
                                   ByRef frmForm As Search)
        Dim iAuthorNo As Integer
        ' A zero iBookMax means the arrays are unsized, so they start at 100000 slots each, with
        ' existing entries kept.
        If iBookMax = 0 Then
            iBookMax = 100000
            ReDim Preserve sBookIDs(iBookMax)
            ReDim Preserve iBookIDsLessPtr(iBookMax)
            ReDim Preserve iBookIDsMorePtr(iBookMax)
        End If
        ' Opening the writer overwrites sSaveFile; the header has six columns, matching the six
        ' fields written for each book.
        Dim swOutBooks As New StreamWriter(sSaveFile)
        swOutBooks.WriteLine("AuthorID" & vbTab & "BookID" & vbTab & "BookTitle" & vbTab &
                             "BookAuthor" & vbTab & "BookAverageRating" & vbTab & "RatingCount")
        For iAuthorNo = 1 To iAuthorCount
            frmForm.Text = iAuthorNo & "/" & iAuthorCount
            System.Windows.Forms.Application.DoEvents()
            GetAuthorsBooks(sAuthorURLs(iAuthorNo), sBookIDs, iBookIDsLessPtr, iBookIDsMorePtr, iBookCount, iBookMax, swOutBooks, frmForm)
        Next iAuthorNo
        swOutBooks.Close()
    End Sub

    ''' <summary>
    ''' The author ID is the URL with the author-page prefix removed, so a URL in any other form is
    ''' kept whole as the ID. The first list page comes from swapping the show path for the list
    ''' path, and list pages are then fetched one after another until GetAuthorsBooksPage returns no
    ''' next-page URL.
    ''' </summary>
    Private Sub GetAuthorsBooks(ByRef sAuthorURL As String,
                                ByRef sBookIDs() As String,
                                ByRef iBookIDsLessPtr() As Integer,
                                ByRef iBookIDsMorePtr() As Integer,
                                ByRef iBookCount As Integer,
                                ByRef iBookMax As Integer,
                                ByRef swOut As StreamWriter,
                                ByRef frmForm As Search)
        Dim sAuthorID As String
        Dim sAuthorBooksURL As String
        ' Keeps the caller's caption so each list page URL is appended to the same prefix.
        Dim frmText = frmForm.Text
        sAuthorID = sAuthorURL.Replace("https://www.goodreads.com/author/show/", "")
        sAuthorBooksURL = sAuthorURL.Replace("/author/show/", "/author/list/")
        Do Until sAuthorBooksURL = ""
            frmForm.Text = frmText & ": " & sAuthorBooksURL
            System.Windows.Forms.Application.DoEvents()
            GetAuthorsBooksPage(sAuthorBooksURL, sAuthorID, sBookIDs, iBookIDsLessPtr, iBookIDsMorePtr, iBookCount, iBookMax, swOut, frmForm)
        Loop
    End Sub

    ''' <summary>
    ''' Parses one author book-list page. The next-page URL is returned through
    ''' sAuthorsBooksPageURL, and each book record produces one output row and one entry handed to
    ''' the ID arrays.
    ''' </summary>
    Private Sub GetAuthorsBooksPage(ByRef sAuthorsBooksPageURL As String,
                                    ByRef sAuthorID As String,
                                    ByRef sBookIDs() As String,
                                    ByRef iBookIDsLessPtr() As Integer,
                                    ByRef iBookIDsMorePtr() As Integer,
                                    ByRef iBookCount As Integer,
                                    ByRef iBookMax As Integer,
                                    ByRef swOutBooks As StreamWriter,
                                    ByRef frmForm As Search)
        Dim sHTML As String
        Dim iRecordStart, iRecordEnd As Integer
        Dim sRatingCount As String
        Dim sBookID, sBookTitle, sBookAuthor, sBookAverageRating As String
        sHTML = s_GetHTML(sAuthorsBooksPageURL)
        ' Emptied straight after the fetch, so paging stops unless a usable next link is found
        ' below.
        sAuthorsBooksPageURL = ""
        ResponsiveSleep2(1000)
        'Get URL of next page (if any)
        iRecordStart = sHTML.IndexOf(
        "<a class=""next_page"" rel=""next""")
        If iRecordStart > 0 Then
            iRecordStart = sHTML.IndexOf("/author/list/", iRecordStart)
            If iRecordStart > 0 Then
                ' The quote that ends the link is searched from ten characters past the start of
                ' the path; the path up to it, prefixed with the host, becomes the next page URL.
                iRecordEnd = sHTML.IndexOf("""",
                                           iRecordStart + 10)
                If iRecordEnd > 0 Then sAuthorsBooksPageURL = "https://www.goodreads.com" &
                sHTML.Substring(iRecordStart,
                                iRecordEnd - iRecordStart)
                'If there is a space in the URL, abort in case it has been broken
                If sAuthorsBooksPageURL.IndexOf(" ") > 0 Then sAuthorsBooksPageURL = ""
            End If
        End If
        'Get next list of shared books
        iRecordStart = sHTML.IndexOf(
        "<tr itemscope itemtype=""http://schema.org/Book"">")
        ' Records are cut between successive book-row markers; the last record runs to the end of
        ' the HTML, which also ends the loop.
        Do Until iRecordStart <= 0 Or
            iRecordEnd >= sHTML.Length
            sBookID = ""
            sBookTitle = ""
            sBookAuthor = ""
            sBookAverageRating = ""
            iRecordEnd = sHTML.IndexOf(
            "<tr itemscope itemtype=""http://schema.org/Book"">",
            iRecordStart + 25)
            ' With no further marker, the record runs to the end of the page, and the loop
            ' condition then stops after this record.
            If iRecordEnd < 0 Then iRecordEnd = sHTML.Length
            'Get Book ID
            sBookID = s_TextInMiddle(sHTML,
                                     "href=""/book/show/",
                                     """",
                                     iRecordStart, iRecordEnd)
            'Get Book Title
            sBookTitle = s_TextInMiddle(sHTML,
                                        "<a title=""",
                                        """",
                                        iRecordStart, iRecordEnd)
            'Get Book Author
            sBookAuthor = s_TextInMiddle(sHTML,
                                         "/author/show/",
                                         """",
                                         iRecordStart, iRecordEnd)
            'Get Book Average Rating
            sBookAverageRating = s_TextInMiddle(sHTML,
                                                "</span></span> ",
                                                " avg rating",
                                                iRecordStart, iRecordEnd).Trim
            'Get Book Rating Count
            sRatingCount = s_TextInMiddle(sHTML,
                                          "avg rating &mdash; ",
                                          " rating",
                                          iRecordStart, iRecordEnd).Trim
            'Write result to file
            swOutBooks.WriteLine(sAuthorID & vbTab &
                                 sBookID & vbTab & sBookTitle & vbTab &
                                 sBookAuthor & vbTab & sBookAverageRating & vbTab &
                                 sRatingCount)
            'Expand memory allocation if exceeded
            If iBookMax = iBookCount Then
                ' For example, a bound of 100000 becomes 200000 once 100000 books are counted; the
                ' three arrays are resized together so they stay aligned.
                iBookMax *= 2
                ReDim Preserve sBookIDs(iBookMax)
                ReDim Preserve iBookIDsLessPtr(iBookMax)
                ReDim Preserve iBookIDsMorePtr(iBookMax)
            End If
            'Calculate the position in the tries
            i_GetTriePositionForString(sBookID, sBookIDs, iBookIDsLessPtr, iBookIDsMorePtr, iBookCount, False)
            ' Moves to the next record's start marker.
            iRecordStart = iRecordEnd
        Loop
    End Sub

#End Region
#Region "Goodreads members and their books"

    ''' <summary>
    ''' Works in two passes. First, every page of the group's member list is read into two parallel
    ''' arrays of 100001 slots, with indices 1 to 100000 used. Then each member's read shelf is
    ''' scraped. Member rows go to sSaveFile and book rows to a second file named from
    ''' s_ChopFileNameExtension(sSaveFile) plus _Books.txt.
    ''' </summary>
    Public Sub GoodreadsExtractForumMemberInformation(ByRef sForumMembersURL As String,
                                                      ByRef sSaveFile As String,
                                                      ByRef frmForm As Search)
        Const iMaxMembers As Integer = 100000
        Dim sListOfMembers(iMaxMembers) As String
        Dim sListOfMembersInfo(iMaxMembers) As String
        Dim iListOfMembersCount As Integer
        'Get list of members
        GoodreadsMembersList(sForumMembersURL,
                             sListOfMembers, sListOfMembersInfo, iListOfMembersCount, frmForm)
        Dim iMemberNo As Integer
        Dim swOutMembers As New StreamWriter(sSaveFile)
        Dim swOutBooks As New StreamWriter(
        s_ChopFileNameExtension(sSaveFile) & "_Books.txt")
        swOutMembers.WriteLine("MemberURL" & vbTab & "Name" & vbTab & "Comments" & vbTab &
                               "Books" & vbTab & "Joined" & vbTab & "Read")
        swOutBooks.WriteLine("MemberID" & vbTab & "BookID" & vbTab & "BookTitle" & vbTab &
                             "Author" & vbTab & "DateRead" & vbTab & "DateAdded" & vbTab &
                             "AverageRating" & vbTab & "Rating" & vbTab & "BookDatePub")
        For iMemberNo = 1 To iListOfMembersCount
            ' The caption shows the member's position, their stored info string and the part of
            ' the forum URL between /group/ and /members.
            frmForm.Text = iMemberNo & "/" & iListOfMembersCount & ": " &
            sListOfMembersInfo(iMemberNo) &
            s_TextInMiddle(sForumMembersURL, "/group/", "/members")
            System.Windows.Forms.Application.DoEvents()
            ' Both writers are passed down, but only the first shelf page of each member writes to
            ' swOutMembers.
            GoodreadsMemberBooksList(sListOfMembers(iMemberNo), sListOfMembersInfo(iMemberNo), swOutMembers, swOutBooks, frmForm)
        Next iMemberNo
        ' Both files are closed only after every member has been processed.
        swOutMembers.Close()
        swOutBooks.Close()
    End Sub

    Private Sub GoodreadsMembersList(ByRef sForumMembersURL As String,
                                     ByRef sListOfMembers() As String,
                                     ByRef sListOfMembersInfo() As String,
                                     ByRef iListOfMembersCount As Integer,
                                     ByRef frmForm As Search)
        ' The count restarts at zero, so each page call appends members after the previous page's
        ' last index.
        iListOfMembersCount = 0
        Dim sForumMembersPageURL As String = sForumMembersURL
        ' The page routine clears the URL and sets it again only when a next-page link exists, so
        ' this loop ends after the last member page.
        Do Until sForumMembersPageURL = ""
            GoodreadsMembersListPage(sForumMembersPageURL, sListOfMembers, sListOfMembersInfo, iListOfMembersCount)
            frmForm.Text = iListOfMembersCount & " members found " & sForumMembersPageURL
            System.Windows.Forms.Application.DoEvents()
        Loop
    End Sub

    ''' <summary>
    ''' Each member record runs from one elementList div to the next. For each record the count is
    ''' raised first, so members are stored from index 1. The profile URL goes into sListOfMembers,
    ''' and a tab-joined name, comment count, book count and join date go into sListOfMembersInfo at
    ''' the same index.
    ''' </summary>
    Private Sub GoodreadsMembersListPage(ByRef sForumMembersPageURL As String,
                                         ByRef sListOfMembers() As String,
                                         ByVal sListOfMembersInfo() As String, 'Passing a pointer, despite not altering the pointer,
                                         ByRef iListOfMembersCount As Integer) 'so that this variable can be changed in the sub.
        Dim sHTML As String
        Dim iRecordStart, iRecordEnd, iSubrecordStart As Integer
        Dim sBooksCount, sDateJoined As String
        Dim sMemberID, sMemberURL As String
        sHTML = s_GetHTML(sForumMembersPageURL)
        ' Cleared after the fetch so the caller stops unless a next-page link is found.
        sForumMembersPageURL = ""
        ResponsiveSleep2(1000)
        'Get URL of next page (if any)
        iRecordStart = sHTML.IndexOf(
        "<a class=""next_page"" rel=""next""")
        If iRecordStart > 0 Then
            iRecordStart = sHTML.IndexOf("/group/", iRecordStart)
            If iRecordStart > 0 Then
                ' The relative link runs from /group/ up to the next quote, searched from ten
                ' characters on, and the host is put in front of it.
                iRecordEnd = sHTML.IndexOf("""",
                                           iRecordStart + 10)
                If iRecordEnd > 0 Then sForumMembersPageURL = "https://www.goodreads.com" &
                sHTML.Substring(iRecordStart,
                                iRecordEnd - iRecordStart)
            End If
        End If
        'Get list of members
        iRecordStart = sHTML.IndexOf(
        "<div class=""elementList"">")
        Do Until iRecordStart <= 0 Or
            iRecordEnd >= sHTML.Length
            ' The +25 offset skips the marker this record starts with, so the next marker marks
            ' where the record ends.
            iRecordEnd = sHTML.IndexOf(
            "<div class=""elementList"">",
            iRecordStart + 25)
            If iRecordEnd < 0 Then iRecordEnd = sHTML.Length
            iListOfMembersCount += 1
            'Get member url
            sListOfMembers(iListOfMembersCount) = "https://www.goodreads.com/user/show/" & s_TextInMiddle(sHTML,
                                                                                                          "href=""/user/show/",
                                                                                                          """",
                                                                                                          iRecordStart, iRecordEnd)
            'Get member name
            sMemberID = s_TextInMiddle(sHTML,
                                       "<a title=""",
                                       """",
                                       iRecordStart, iRecordEnd)
            'Get member url
            sMemberURL = s_TextInMiddle(sHTML,
                                        "href=""/user/show/",
                                        """",
                                        iRecordStart, iRecordEnd)
            'Get member books
            iSubrecordStart = sHTML.IndexOf("<span class=""meta"">",
                                            iRecordStart)
            ' The meta span counts only if it lies inside the current record; otherwise the book
            ' count stays empty. The +30 offset moves the search past the span's start before the
            ' text ending in " books</a>" is taken.
            If iSubrecordStart > 0 And iSubrecordStart < iRecordEnd Then
                sBooksCount = s_TextInMiddle(sHTML, """>", " books</a>",
                                             iSubrecordStart + 30, iRecordEnd).Trim
            Else
                sBooksCount = ""
            End If
            'Get member comments
            iSubrecordStart = sHTML.IndexOf("<a href=""/group/",
                                            iRecordStart)
            ' A group link counts only inside this record; sMemberURL is reused to hold the text
            ' before " comment", so the info string's second field is this comment count, matching
            ' the Comments column.
            If iSubrecordStart > 0 And iSubrecordStart < iRecordEnd Then
                sMemberURL = s_TextInMiddle(sHTML, """>", " comment",
                                             iSubrecordStart + 30, iRecordEnd).Trim
            Else
                sMemberURL = ""
            End If
            'Get member date joined
            sDateJoined = s_TextInMiddle(sHTML,
                                         "member since ", "</div>",
                                         iRecordStart, iRecordEnd).Trim

            ' The field order matches the Name, Comments, Books and Joined columns; the caller
            ' puts the profile URL in front and adds the read count at the end.
            sListOfMembersInfo(iListOfMembersCount) = sMemberID & vbTab & sMemberURL & vbTab & sBooksCount & vbTab & sDateJoined
            iRecordStart = iRecordEnd

        Loop
    End Sub

    ''' <summary>
    ''' Builds the member's read-shelf URL and pages through it. The user ID is everything before
    ''' the first hyphen of the profile URL; for example, .../user/show/123-abc becomes
    ''' .../review/list/123?shelf=read.
    ''' </summary>
    Private Sub GoodreadsMemberBooksList(ByRef sMemberURL As String,
                                         ByRef sMemberInfo As String,
                                         ByRef swOutMembers As StreamWriter,
                                         ByRef swOutBooks As StreamWriter,
                                         ByRef frmform As Search)
        Dim sBookListURL As String
        ' The caption at entry, plus a space, is kept as a prefix for the page URLs shown below.
        Dim sText As String = frmform.Text & " "
        'Form URL for starting read book list, and abort if it cannot be done (if the member URL contains no "-")
        sBookListURL = sMemberURL.Replace("/user/show/", "/review/list/")
        Dim i As Integer = sBookListURL.IndexOf("-")
        ' Without a hyphen, no list URL can be built, so the member is skipped and no member row
        ' is written for them.
        If i < 0 Then Exit Sub
        sBookListURL = sBookListURL.Substring(0, i) & "?shelf=read"
        ' The first page is fetched with swOutMembers, so the member's summary row is written
        ' once; later pages pass Nothing instead.
        GoodreadsMemberBooksListPage(sBookListURL, sMemberURL, sMemberInfo, swOutMembers, swOutBooks)
        ' Runs only while the first page or a later one has set a next-page URL.
        Do Until sBookListURL = ""
            GoodreadsMemberBooksListPage(sBookListURL, sMemberURL, sMemberInfo, Nothing, swOutBooks)
            frmform.Text = sText & " " & sBookListURL
        Loop
    End Sub

    ''' <summary>
    ''' Parses one shelf page for a member: it sets the next-page URL, writes the member summary row
    ''' when a member writer is given, and writes one row per book found in the shelf table.
    ''' </summary>
    Private Sub GoodreadsMemberBooksListPage(ByRef sMemberPageURL As String,
                                             ByRef sMemberURL As String,
                                             ByRef sMemberInfo As String,
                                             ByRef swOutMembers As StreamWriter,
                                             ByRef swOutBooks As StreamWriter)
        Dim sText As String
        Dim i, iRecordStart, iRecordEnd As Integer
        Dim j, iCommentStart As Integer
        Dim sReadDate, sBookURL, sBookID, sBookAuthor, sBookPubDate, sBookDateAdded, sBookRating, sBookAverageRating, sString As String
        sText = s_GetHTML(sMemberPageURL)
        ' Emptied after the fetch, so paging ends unless a next review-list link is found.
        sMemberPageURL = ""
        ResponsiveSleep2(1000)
        'Get URL of next page (if any)
        iRecordStart = sText.IndexOf("<a class=""next_page"" rel=""next""")
        If iRecordStart > 0 Then
            iRecordStart = sText.IndexOf("/review/list/", iRecordStart)
            If iRecordStart > 0 Then
                iRecordEnd = sText.IndexOf("""", iRecordStart + 10)
                ' The next link runs from /review/list/ up to the following quote, searched from
                ' ten characters on, with the site host put in front.
                If iRecordEnd > 0 Then sMemberPageURL = "https://www.goodreads.com" & sText.Substring(iRecordStart, iRecordEnd - iRecordStart)
            End If
        End If
        'Output member's summary number of books
        If swOutMembers IsNot Nothing Then swOutMembers.WriteLine(sMemberURL & vbTab & sMemberInfo & vbTab & s_TextInMiddle(sText, "on Goodreads (", " book").Trim)
        'Get start of list of shared book
        iRecordStart = sText.IndexOf("<tbody id=""booksBody"">")
        ' A page without the books table body gives no book rows.
        If iRecordStart < 0 Then Exit Sub
        ' The +20 offset moves past the table-body tag before looking for the first row.
        iRecordStart = sText.IndexOf("<tr id=", iRecordStart + 20)
        If iRecordStart < 0 Then Exit Sub
        'Get list of shared books
        Do Until iRecordStart <= 0 Or
            iRecordEnd >= sText.Length
            ' Searching from 25 characters on skips the current row's marker, so the next row's
            ' start marks this row's end.
            iRecordEnd = sText.IndexOf("<tr id=", iRecordStart + 25)
            If iRecordEnd < 0 Then iRecordEnd = sText.Length
            ' These three values are written to the BookID, BookTitle and Author columns: the
            ' /book/show/ link path, the title attribute and the /author/show/ link path.
            sBookURL = s_TextInMiddle(sText, "href=""/book/show/", """", iRecordStart, iRecordEnd)
            sBookID = s_TextInMiddle(sText, "<a title=""", """", iRecordStart, iRecordEnd)
            sBookAuthor = s_TextInMiddle(sText, "href=""/author/show/", """", iRecordStart, iRecordEnd)
            sReadDate = s_TextInMiddle(sText, "<span class=""date_read_value"">", "</span>", iRecordStart, iRecordEnd)
            'Get Book Publication Date
            sString = s_TextInMiddle(sText, "<label>date pub</label><div class=""value"">", "</div>", iRecordStart, iRecordEnd).Trim
            ' Any text containing "unknown" is normalised to "Unknown", which has no comma or
            ' space and passes the two steps below unchanged.
            If sString.IndexOf("unknown") >= 0 Then sString = "Unknown"
            ' Keeps the text after the first comma; for example, "Jan 05, 1999" has its comma at
            ' index 6, which leaves "1999".
            i = sString.IndexOf(",")
            If i > 0 Then
                Try
                    sString = sString.Substring(i + 1).Trim
                Catch ex As Exception
                End Try
            End If
            ' Then keeps the text after the first space; for example, "March 1999" has no comma
            ' and becomes "1999" here.
            j = sString.IndexOf(" ")
            If j > 0 Then
                Try
                    sString = sString.Substring(j + 1).Trim
                Catch ex As Exception
                End Try
            End If
            sBookPubDate = sString
            'Get Book Date Added
            iCommentStart = sText.IndexOf("<label>date added</label>", iRecordStart)
            ' The date-added label counts only if it falls inside this row; the date is then taken
            ' from the first span title after it.
            If iCommentStart > 0 And iCommentStart < iRecordEnd Then
                sBookDateAdded = s_TextInMiddle(sText, "<span title=""", """", iCommentStart, iRecordEnd)
            Else
                sBookDateAdded = ""
            End If
            'Get Book Rating
            sBookRating = s_TextInMiddle(sText, "<span class="" staticStars"" title=""", """", iRecordStart, iRecordEnd).Trim
            ' Star titles become the numbers 5 down to 1, stored in the String variable by
            ' implicit conversion; any other text, including an empty value when there is no
            ' rating, is written as found.
            Select Case sBookRating
                Case "it was amazing"
                    sBookRating = 5
                Case "really liked it"
                    sBookRating = 4
                Case "liked it"
                    sBookRating = 3
                Case "it was ok"
                    sBookRating = 2
                Case "did not like it"
                    sBookRating = 1
            End Select
            'Get Book Average Rating
            sBookAverageRating = s_TextInMiddle(sText, "<label>avg rating</label><div class=""value"">", "<", iRecordStart, iRecordEnd).Trim
            'Write result to file
            swOutBooks.WriteLine(sMemberURL.Replace("https://www.goodreads.com/user/show/", "") & vbTab & sBookURL & vbTab & sBookID & vbTab & sBookAuthor & vbTab & sReadDate & vbTab & sBookDateAdded & vbTab & sBookAverageRating & vbTab & sBookRating & vbTab & sBookPubDate)
            ' The next row starts where this one ended; the MemberID column written above is the
            ' profile URL with the user-show prefix removed.
            iRecordStart = iRecordEnd
        Loop
    End Sub

#End Region
#Region "Goodreads forum comments"
    ''' <summary>
    ''' Checks the group URL with s_GoodreadsGroupID and stops with a message box when that yields
    ''' an empty ID, before any file is opened. It then writes a nine-column header and visits every
    ''' discussion board and every topic in it. Each topic URL is handed to
    ''' WriteGoodreadsDiscussionTopicMessages together with the shared writer.
    ''' </summary>
    Public Sub GoodreadsExtractForumComments(ByRef sForumDiscussionsURL As String,
                                             ByRef sSaveFile As String,
                                             ByRef frmForm As Search)
        Dim sGroupID As String = s_GoodreadsGroupID(sForumDiscussionsURL)
        If sGroupID = "" Then
            MsgBox("URL not recognised: " & vbCrLf & sForumDiscussionsURL)
            Exit Sub
        End If
        Dim swOutComments As New StreamWriter(sSaveFile)
        Dim iDiscussionNumber As Integer
        ' Both URL arrays have 10001 slots and are read from index 1; sTopicURLs is passed again
        ' for each discussion.
        Dim sDiscussionURLs() As String = New String(10000) {}
        Dim iDiscussionCount As Integer
        Dim iTopicCount As Integer
        Dim iTopicNo As Integer
        Dim sTopicURLs() As String = New String(10000) {}
        swOutComments.WriteLine("Board" & vbTab & "Discussion" & vbTab & "Topic" & vbTab & "User" & vbTab & "UserURL" & vbTab & "Moderator" & vbTab & "Date" & vbTab & "MessageNo" & vbTab & "Message")
        'Get URLs of all discussion topics in the group
        GoodreadsDiscussionsList(sForumDiscussionsURL, sDiscussionURLs, iDiscussionCount)
        For iDiscussionNumber = 1 To iDiscussionCount
            GoodreadsTopicsList(sDiscussionURLs(iDiscussionNumber), sTopicURLs, iTopicCount)
            For iTopicNo = 1 To iTopicCount
                WriteGoodreadsDiscussionTopicMessages(sTopicURLs(iTopicNo), swOutComments)
                ' The caption is updated after each topic is written, showing both the board and
                ' topic positions.
                frmForm.Text = iDiscussionNumber & "/" & iDiscussionCount & ": " & iTopicNo & "/" & iTopicCount & " " & sTopicURLs(iTopicNo) & " please wait..."
                System.Windows.Forms.Application.DoEvents()
            Next iTopicNo
        Next iDiscussionNumber
        ' The comments file is closed only after every board and topic has been visited.
        swOutComments.Close()
    End Sub

#End Region
#Region "Goodreads Listopia"

    ''' <summary>
    ''' Reads one URL per line until the end of the file. Lines containing a space are trimmed, and
    ''' only non-empty lines containing :// are fetched, so blank lines and other text are skipped.
    ''' All lists share one output file, and the raw pages are saved under a name made from
    ''' sSaveFile with ListPage.html added.
    ''' </summary>
    Public Sub GoodreadsDownloadListsOrShelves(ByRef sListopiaURLsFile As String,
                                               ByRef sSaveFile As String,
                                               ByRef frmForm As Search)
        Dim sShelfURL As String
        Dim swOut As New StreamWriter(sSaveFile)
        Dim srIn As New StreamReader(sListopiaURLsFile)
        Dim sSaveHTMLFile As String = s_ChopFileNameExtension(sSaveFile) & "ListPage.html"
        swOut.WriteLine("List" & vbTab & "Number" & vbTab & "URL" & vbTab & "Title" & vbTab & "Author" & vbTab & "Year" & vbTab & "Avg rating" & vbTab & "Ratings" & vbTab & "Score" & vbTab & "Voters")
        sShelfURL = srIn.ReadLine
        ' ReadLine returns Nothing only at the end of the file, so empty lines do not stop the
        ' loop.
        Do Until sShelfURL Is Nothing
            If sShelfURL <> "" Then
                If sShelfURL.IndexOf(" ") >= 0 Then sShelfURL = sShelfURL.Trim
            End If
            If sShelfURL <> "" Then
                If sShelfURL.IndexOf("://") >= 0 Then
                    frmForm.Text = sShelfURL
                    System.Windows.Forms.Application.DoEvents()
                    GoodreadsDownloadListOrShelf(sShelfURL, sSaveHTMLFile, swOut, frmForm)
                End If
            End If
            sShelfURL = srIn.ReadLine
        Loop
        swOut.Close()
        srIn.Close()
    End Sub

    ''' <summary>
    ''' The first page is fetched with the bare URL before the loop; later pages add ?page= and the
    ''' page number. Paging stops when a fetch returns an empty page, when the extractor reports
    ''' zero or fewer books, or after the first page of a shelf URL. The starting count of 100 only
    ''' makes sure the loop is entered.
    ''' </summary>
    Private Sub GoodreadsDownloadListOrShelf(ByRef sListOrShelfURL As String,
                                             ByRef sSaveHTMLFile As String,
                                             ByRef swOut As StreamWriter,
                                             ByRef frmForm As Search)
        Dim sHTML As String
        sHTML = JSON.s_GetWebPage(sListOrShelfURL, Nothing)
        Dim sPageURL As String = sListOrShelfURL
        Dim iPageCount As Integer = 100
        Dim iPageNo As Integer = 1
        Do Until sHTML = "" Or iPageCount <= 0
            If iPageNo > 1 Then
                sPageURL = sListOrShelfURL & "?page=" & iPageNo
                sHTML = JSON.s_GetWebPage(sPageURL, Nothing)
                frmForm.Text = sPageURL
            End If
            ' The extractor writes the rows and returns a count, and that count decides whether
            ' another page is requested.
            iPageCount = i_GoodreadsExtractBooksFromListOrShelf(sHTML, sPageURL, swOut)
            'Pause between page requests
            ResponsiveSleep2(5000)
            ' Each non-empty page is also kept as raw HTML through
            ' SaveTextToNextFreeNumberedFilename with sSaveHTMLFile.
            If sHTML <> "" Then SaveTextToNextFreeNumberedFilename(sHTML, sSaveHTMLFile)
            iPageNo += 1
            'Goodreads shelves do not allow pagination, so quit if this is a shelf
            If sListOrShelfURL.IndexOf("/shelf/show/") > 0 Then Exit Do
        Loop
    End Sub
#End Region
#Region "Goodreads list/shelf page extraction"
    ''' <summary>
    ''' URLs containing /shelf/show/ after their first character go to the shelf extractor and all
    ''' others to the list extractor; the result is returned unchanged, and the caller treats zero
    ''' as the end of paging.
    ''' </summary>
    Private Function i_GoodreadsExtractBooksFromListOrShelf(ByRef sHTML As String,
                                                   ByRef sListOrShelfURL As String,
                                                   ByRef swOut As StreamWriter) As Integer
        If sListOrShelfURL.IndexOf("/shelf/show/") > 0 Then
            Return i_GoodreadsExtractBooksFromShelf(sHTML, sListOrShelfURL, swOut)
        Else
            Return i_GoodreadsExtractBooksFromList(sHTML, sListOrShelfURL, swOut)
        End If
    End Function

    ''' <summary>
    ''' Writes one row per book record on a list page and returns how many rows it wrote.
    ''' </summary>
    Private Function i_GoodreadsExtractBooksFromList(ByRef sHTML As String,
                                                   ByRef sListopiaURL As String,
                                                   ByRef swOut As StreamWriter) As Integer
        Dim iRecordStart, iRecordEnd, iBookCount As Integer
        Dim sRecordStart As String = "<tr itemscope itemtype=""http://schema.org/Book"">"
        Dim sItem0, sItem1, sItem2, sItem3, sItem4, sItem5, sItem6, sItem7, sItem8 As String
        'Iterate for each Book record
        iRecordStart = sHTML.IndexOf(sRecordStart)
        ' A marker at index 0 or not found at all ends the loop, so a page without records returns
        ' 0.
        Do Until iRecordStart <= 0
            ' Starting one character short of the marker's length past the record start skips the
            ' current marker, so the next match marks where this record ends.
            iRecordEnd = sHTML.IndexOf(sRecordStart, iRecordStart + sRecordStart.Length - 1)
            If iRecordEnd < 0 Then iRecordEnd = sHTML.Length
            sItem0 = s_TextInMiddle(sHTML, "<td valign=""top"" class=""number"">", "</td>", iRecordStart, iRecordEnd)
            sItem1 = s_TextInMiddle(sHTML, "<a class=""bookTitle"" itemprop=""url"" href=""/", """>", iRecordStart, iRecordEnd)
            sItem2 = s_TextInMiddle(sHTML, "<a title=""", """ href=", iRecordStart, iRecordEnd)
            sItem3 = s_TextInMiddle(sHTML, "<span itemprop=""name"">", "</span>", iRecordStart, iRecordEnd)
            ' The minirating block is taken first and both the average rating and the rating count
            ' are cut from it, so both stay empty when a record has no such block.
            sItem8 = s_TextInMiddle(sHTML, "<span class=""minirating"">", "</div>", iRecordStart, iRecordEnd)
            If sItem8 <> "" Then
                sItem4 = s_TextInMiddle(sItem8, "</span> ", " avg rating ")
                sItem5 = s_TextInMiddle(sItem8, "&mdash; ", " rating")
            Else
                sItem4 = ""
                sItem5 = ""
            End If
            sItem6 = s_TextInMiddle(sHTML, ">score: ", "</a>", iRecordStart, iRecordEnd)
            sItem7 = s_TextInMiddle(sHTML, "&#39;)}); return false;"">", " voted</a>", iRecordStart, iRecordEnd)
            ' Strips the voter wording; for example, "12 people" becomes "12" and "1 person"
            ' becomes "1".
            If sItem7 <> "" Then sItem7 = sItem7.Replace(" people", "").Replace(" person", "")
            ' The doubled tab after the author leaves the Year column empty, so the later fields
            ' stay under the Avg rating, Ratings, Score and Voters headers.
            swOut.WriteLine(sListopiaURL & vbTab & sItem0 & vbTab & sItem1 & vbTab & sItem2 & vbTab & sItem3 & vbTab &
                            vbTab & sItem4 & vbTab & sItem5 & vbTab & sItem6 & vbTab & sItem7
                            )
            iBookCount += 1
            ' Once the last record, which ends at the end of the HTML, has been written, setting
            ' the start to 0 ends the loop.
            If iRecordEnd = sHTML.Length Then
                iRecordStart = 0
            Else
                iRecordStart = iRecordEnd
            End If
        Loop
        ' This count becomes iPageCount in the caller, where zero stops the request for further
        ' pages.
        Return iBookCount
    End Function
#End Region
End Module
