Option Strict Off
Option Explicit On

Partial Module PageScraping

    ''' <summary>
    ''' Analyse the book reading of a group of people, outputting up to 5 files: 
    ''' 1. a Pajek file for a network connecting all pairs of top books read by a person
    ''' 2. a ranked (desceding order) list of all books and their popularity among the group
    ''' 3. a network connecting all pairs of top authors read by a person
    ''' 4. a ranked (descending order) list of authors and their number of readers in the group
    ''' 5. a table of the number of readers who read each number of books by each author
    ''' </summary>
    ''' <param name="sBookInformationFile">Input (file generated from Goodreads forum spidering)</param>
    ''' <param name="iNodesToInclude">Input (number of authors or books to include in the two networks)</param>
    ''' <param name="sBooksNetworkFile">Input/Output</param>
    ''' <param name="sAuthorsNetworkFile">Input/Output</param>
    ''' <param name="sBookReadFreqFile">Input/Output</param>
    ''' <param name="sAuthorReadFreqFile">Input/Output</param>
    ''' <param name="iMinReadersToIncludeAuthor">Input (authors need more readers than this to be included in the books per author table)</param>
    ''' <param name="frmForm">Input/Output (for updating the user about progress, and allowing the user to halt the operation)
    ''' </param>
    Sub GoodreadsMakeBookReadingNetwork(ByRef sBookInformationFile As String, ByVal iNodesToInclude As Integer, ByRef sBooksNetworkFile As String, ByRef sAuthorsNetworkFile As String, ByRef sBookReadFreqFile As String, ByRef sAuthorReadFreqFile As String, ByRef sBooksPerAuthorByReaders As String, ByVal iMinReadersToIncludeAuthor As Integer, ByRef frmForm As Search)
        ' The line count sizes every row array, so each data row fits; the header line is counted
        ' too, and index 0 is never filled.
        Dim iLineCount As Integer = modBasicFileOperations.i_CountLinesInFile(sBookInformationFile, False)

        frmForm.Text = "Reading book data..."
        Call System.Windows.Forms.Application.DoEvents()
        Dim sMemberID(iLineCount) As String, sBookID(iLineCount) As String, sTitle(iLineCount) As String, sAuthor(iLineCount) As String
        Dim sAverageRating(iLineCount) As String, sRating(iLineCount) As String
        Dim dDateRead(iLineCount) As Date, dDateAdded(iLineCount) As Date, iPublishedYear(iLineCount) As Integer
        Dim iBookCount As Integer, iBookListCount As Integer, iAuthorListCount As Integer

        ' The reader adds to iBookCount, so it must start at zero here. Passing False keeps rows
        ' with no date read.
        Call ReadGoodreadsForumMemberBooks(sBookInformationFile, sMemberID, sBookID, sTitle, sAuthor, dDateRead, dDateAdded, sAverageRating, sRating, iPublishedYear, iBookCount, False)
        ' Distinct book IDs cannot outnumber rows, so iBookCount is enough room for the book trie.
        Dim sBookListID(iBookCount) As String, iBookListLessPtr(iBookCount) As Integer, iBookListMorePtr(iBookCount) As Integer, iBookListFreq(iBookCount) As Integer

        ' Every row adds 1, so a book's count is the number of rows carrying its ID, not the
        ' number of distinct members.
        Call CountBookFrequency(sBookID, iBookCount, sBookListID, iBookListLessPtr, iBookListMorePtr, iBookListFreq, iBookListCount)
        Dim iBookListFreqIndex(iBookListCount) As Integer, i As Integer
        Dim sAuthorListID() As String, iAuthorListLessPtr() As Integer, iAuthorListMorePtr() As Integer, iAuthorListFreq() As Integer
        Dim iMemberAuthorIndex() As Integer, iAuthorListFreqIndex() As Integer
        For i = 1 To iBookListCount
            iBookListFreqIndex(i) = i
        Next i
        ' Only the index is reordered. iBookListFreqIndex(1) is the trie position of the most
        ' frequent book, and iBookListFreq stays in trie order.
        Call Sort.QuickSortNumbersDescendingViaIndex(iBookListFreq, iBookListFreqIndex, 1, iBookListCount)

        If sBooksNetworkFile <> "" Then
            frmForm.Text = "Making book network"
            Call System.Windows.Forms.Application.DoEvents()
            Call MakeTopBooksCoreadNetwork(sMemberID, sBookID, sTitle, sAuthor, iBookCount, sBookListID, iBookListFreq, iBookListLessPtr, iBookListMorePtr, iBookListFreqIndex, iBookListCount, iNodesToInclude, sBooksNetworkFile, frmForm)
        End If

        If sBookReadFreqFile <> "" Then
            frmForm.Text = "Saving ranked book list"
            Call System.Windows.Forms.Application.DoEvents()
            Call SaveBookFrequency(sBookListID, iBookListLessPtr, iBookListMorePtr, iBookListFreq, iBookListFreqIndex, iBookListCount, sBookID, sTitle, sAuthor, sAverageRating, iPublishedYear, iBookCount, sBookReadFreqFile)
        End If

        ' Distinct authors cannot outnumber rows, so these are sized to iBookCount.
        ReDim sAuthorListID(iBookCount)
        ReDim iAuthorListLessPtr(iBookCount)
        ReDim iAuthorListMorePtr(iBookCount)
        ReDim iAuthorListFreq(iBookCount)
        ReDim iMemberAuthorIndex(iBookCount)
        For i = 1 To iBookCount
            iMemberAuthorIndex(i) = i
        Next i

        ' The index is ordered by member, then author, so each member's rows for one author are
        ' adjacent. Author counting, the author network and the books-per-author table all depend
        ' on this order.
        Call Sort.QuickSort2StringsViaIndex(sMemberID, sAuthor, iMemberAuthorIndex, 1, iBookCount)
        ' Because of that order, an author's count is the number of members who read them, not the
        ' number of their books read.
        Call CountAuthorFrequency(sMemberID, sAuthor, iMemberAuthorIndex, iBookCount, sAuthorListID, iAuthorListLessPtr, iAuthorListMorePtr, iAuthorListFreq, iAuthorListCount)
        ReDim iAuthorListFreqIndex(iAuthorListCount)
        For i = 1 To iAuthorListCount
            iAuthorListFreqIndex(i) = i
        Next i
        Call Sort.QuickSortNumbersDescendingViaIndex(iAuthorListFreq, iAuthorListFreqIndex, 1, iAuthorListCount)

        If sAuthorReadFreqFile <> "" Then
            frmForm.Text = "Saving ranked author list"
            Call System.Windows.Forms.Application.DoEvents()
            Call SaveAuthorFrequency(sAuthorListID, iAuthorListFreq, iAuthorListFreqIndex, iAuthorListCount, sAuthorReadFreqFile)
        End If
        If sAuthorsNetworkFile <> "" Then
            frmForm.Text = "Making author network"
            Call System.Windows.Forms.Application.DoEvents()
            Call MakeTopAuthorsCoreadNetwork(sMemberID, sAuthor, iMemberAuthorIndex, iBookCount, sAuthorListID, iAuthorListFreq, iAuthorListLessPtr, iAuthorListMorePtr, iAuthorListFreqIndex, iAuthorListCount, iNodesToInclude, sAuthorsNetworkFile, frmForm)
        End If

        If sBooksPerAuthorByReaders <> "" Then
            frmForm.Text = "Counting books per author by reader"
            Call System.Windows.Forms.Application.DoEvents()
            Call SaveBooksPerAuthorByReaders(sMemberID, sAuthor, iMemberAuthorIndex, iBookCount, sAuthorListID, iAuthorListLessPtr, iAuthorListMorePtr, iAuthorListFreq, iAuthorListFreqIndex, iAuthorListCount, iMinReadersToIncludeAuthor, sBooksPerAuthorByReaders)
        End If
    End Sub

    Private Sub MakeTopBooksCoreadNetwork(ByRef sMemberID() As String, ByRef sBookID() As String, ByRef sBookTitle() As String, ByRef sAuthor() As String, ByRef iBookCount As Integer, ByRef sBookListID() As String, ByRef iBookListFreq() As Integer, ByRef iBookListLessPtr() As Integer, ByRef iBookListMorePtr() As Integer, ByRef iBookListFreqIndex() As Integer, ByRef iBookListCount As Integer, ByVal iMaxBooks As Integer, ByRef sNetworkSaveFile As String, ByRef frmForm As Search)
        ' Clamped so the top-N walk never reads past the last distinct book.
        If iMaxBooks > iBookListCount Then iMaxBooks = iBookListCount

        Dim sBookListIndex(iMaxBooks) As Integer, iBookListLessPtrIndex(iMaxBooks) As Integer, iBookListMorePtrIndex(iMaxBooks) As Integer, iBookListIndexCount As Integer
        Dim iAdjacencyMatrix(,) As Integer, iBooksPerMember() As Integer, iBooksPerMemberCount As Integer, i As Integer, j As Integer, iTriePosition As Integer, iPosition As Integer, n As Integer
        Dim sNetworkIDList() As String, iNetworkFreq() As Integer

        For i = 1 To iMaxBooks
            ' Builds a second trie over the top books' trie positions. The node number assigned
            ' here is the book's row and column in the matrix, and sBookListIndex(node) maps back
            ' to the book trie.
            Call Trie.i_GetTriePositionForInteger(iBookListFreqIndex(i), sBookListIndex, iBookListLessPtrIndex, iBookListMorePtrIndex, iBookListIndexCount, 0)
        Next i

        ReDim iAdjacencyMatrix(iMaxBooks, iMaxBooks)
        ReDim iBooksPerMember(iMaxBooks)
        ' This walks rows in file order, not through a sorted index. A member's rows must be
        ' contiguous in the file, or that member's books are split into separate groups.
        For i = 1 To iBookCount + 1

            ' The flush runs before the current row is added. The current row therefore starts the
            ' new member's list, and the pass after the last row flushes the last member's list.
            If i > iBookCount OrElse iBooksPerMemberCount > 0 AndAlso sMemberID(i) <> sMemberID(i - 1) Then
                'Save previous info:
                For j = 1 To iBooksPerMemberCount
                    ' Each unordered pair within a member's list is counted once, in both
                    ' directions, so the matrix stays symmetric. For example, top books A, B and C
                    ' add 1 to AB, AC and BC.
                    For n = j + 1 To iBooksPerMemberCount
                        iAdjacencyMatrix(iBooksPerMember(j), iBooksPerMember(n)) += 1
                        iAdjacencyMatrix(iBooksPerMember(n), iBooksPerMember(j)) += 1
                    Next n
                Next j
                iBooksPerMemberCount = 0
            End If
            If i > iBookCount Then Exit For

            iTriePosition = Trie.i_GetTriePositionForString(sBookID(i), sBookListID, iBookListLessPtr, iBookListMorePtr, iBookListCount, False)
            ' A book outside the top iMaxBooks gets no positive node, so it is left out of the
            ' member's list.
            iPosition = Trie.i_GetTriePositionForInteger(iTriePosition, sBookListIndex, iBookListLessPtrIndex, iBookListMorePtrIndex, iBookListIndexCount, -1)
            If iPosition > 0 Then
                iBooksPerMemberCount += 1
                iBooksPerMember(iBooksPerMemberCount) = iPosition
            End If
        Next i

        ReDim sNetworkIDList(iMaxBooks)
        ReDim iNetworkFreq(iMaxBooks)
        For i = 1 To iMaxBooks
            ' Labels use the text after the first ".", then after the first "-", and fall back to
            ' the whole ID.
            sNetworkIDList(i) = TextProcessing.s_StringAfterFirstMatch(sBookListID(sBookListIndex(i)), ".")
            iNetworkFreq(i) = iBookListFreq(sBookListIndex(i))
            If sNetworkIDList(i) = "" Then
                sNetworkIDList(i) = TextProcessing.s_StringAfterFirstMatch(sBookListID(sBookListIndex(i)), "-")
                If sNetworkIDList(i) = "" Then sNetworkIDList(i) = sBookListID(sBookListIndex(i))
            End If
        Next i
        Call Matrices.SaveMatrixToPajekFile2("coinlinks", sNetworkIDList, iNetworkFreq, iAdjacencyMatrix, iMaxBooks, sNetworkSaveFile, False, True, True, False, False)
    End Sub

    Private Sub MakeTopAuthorsCoreadNetwork(ByRef sMemberID() As String, ByRef sMemberAuthor() As String, ByRef iMemberAuthorIndex() As Integer, ByRef iMemberBookCount As Integer, ByRef sAuthorListID() As String, ByRef iAuthorListFreq() As Integer, ByRef iAuthorListLessPtr() As Integer, ByRef iAuthorListMorePtr() As Integer, ByRef iAuthorListFreqIndex() As Integer, ByRef iAuthorListCount As Integer, ByVal iMaxAuthors As Integer, ByRef sNetworkSaveFile As String, ByRef frmForm As Search)
        ' Clamped so the top-N walk never reads past the last distinct author.
        If iMaxAuthors > iAuthorListCount Then iMaxAuthors = iAuthorListCount

        Dim sAuthorListIndex(iMaxAuthors) As Integer, iAuthorListLessPtrIndex(iMaxAuthors) As Integer, iAuthorListMorePtrIndex(iMaxAuthors) As Integer, iAuthorListIndexCount As Integer
        Dim iAdjacencyMatrix(,) As Integer, iAuthorsPerMember() As Integer, iAuthorsPerMemberCount As Integer, i As Integer, j As Integer, iTriePosition As Integer, iPosition As Integer, n As Integer
        Dim sNetworkIDList() As String, iNetworkFreq() As Integer

        For i = 1 To iMaxAuthors
            Call Trie.i_GetTriePositionForInteger(iAuthorListFreqIndex(i), sAuthorListIndex, iAuthorListLessPtrIndex, iAuthorListMorePtrIndex, iAuthorListIndexCount, 0)
        Next i

        ReDim iAdjacencyMatrix(iMaxAuthors, iMaxAuthors)
        ReDim iAuthorsPerMember(iMaxAuthors)
        For i = 1 To iMemberBookCount + 1
            ' This relies on the member/author order of iMemberAuthorIndex, so a member's rows are
            ' contiguous here even if they are not in the file. The pass after the last row flushes.
            If i > iMemberBookCount OrElse iAuthorsPerMemberCount > 0 AndAlso sMemberID(iMemberAuthorIndex(i)) <> sMemberID(iMemberAuthorIndex(i - 1)) Then
                'Save previous info:
                For j = 1 To iAuthorsPerMemberCount
                    For n = j + 1 To iAuthorsPerMemberCount
                        iAdjacencyMatrix(iAuthorsPerMember(j), iAuthorsPerMember(n)) += 1
                        iAdjacencyMatrix(iAuthorsPerMember(n), iAuthorsPerMember(j)) += 1
                    Next n
                Next j
                iAuthorsPerMemberCount = 0
            End If
            If i > iMemberBookCount Then Exit For

            ' Only the first row of each member/author run is looked up. An author is added once
            ' per member however many of their books that member read, so pair counts are numbers
            ' of shared readers.
            If sMemberAuthor(iMemberAuthorIndex(i)) <> sMemberAuthor(iMemberAuthorIndex(i - 1)) OrElse sMemberID(iMemberAuthorIndex(i)) <> sMemberID(iMemberAuthorIndex(i - 1)) Then
                iTriePosition = Trie.i_GetTriePositionForString(sMemberAuthor(iMemberAuthorIndex(i)), sAuthorListID, iAuthorListLessPtr, iAuthorListMorePtr, iAuthorListCount, False)
                iPosition = Trie.i_GetTriePositionForInteger(iTriePosition, sAuthorListIndex, iAuthorListLessPtrIndex, iAuthorListMorePtrIndex, iAuthorListIndexCount, -1)
                If iPosition > 0 Then
                    iAuthorsPerMemberCount += 1
                    iAuthorsPerMember(iAuthorsPerMemberCount) = iPosition
                End If
            End If
        Next i

        ReDim sNetworkIDList(iMaxAuthors)
        ReDim iNetworkFreq(iMaxAuthors)
        For i = 1 To iMaxAuthors
            sNetworkIDList(i) = TextProcessing.s_StringAfterFirstMatch(sAuthorListID(sAuthorListIndex(i)), ".")
            iNetworkFreq(i) = iAuthorListFreq(sAuthorListIndex(i))
            If sNetworkIDList(i) = "" Then
                sNetworkIDList(i) = TextProcessing.s_StringAfterFirstMatch(sAuthorListID(sAuthorListIndex(i)), "-")
                If sNetworkIDList(i) = "" Then sNetworkIDList(i) = sAuthorListID(sAuthorListIndex(i))
            End If
        Next i
        Call Matrices.SaveMatrixToPajekFile2("coinlinks", sNetworkIDList, iNetworkFreq, iAdjacencyMatrix, iMaxAuthors, sNetworkSaveFile, False, True, True, False, False)
    End Sub

    ''' <summary>
    ''' Investigate the reading order of books: for each of the 50 books with the most readers,
    ''' list the books that its readers read next
    ''' </summary>
    ''' <param name="sBookInformationFile">Input (data from Goodreads forum spidering)</param>
    ''' <param name="sMainSaveFile">Input/Output</param>
    ''' <param name="frmForm">Input/Output</param>
    Sub GoodreadsInvestigateBookReadingOrder(ByRef sBookInformationFile As String, ByRef sMainSaveFile As String, ByRef frmForm As Search)
        Dim iLineCount As Integer = modBasicFileOperations.i_CountLinesInFile(sBookInformationFile, False)
        Dim sMemberID(iLineCount) As String, sBookID(iLineCount) As String, sTitle(iLineCount) As String, sAuthor(iLineCount) As String
        Dim sAverageRating(iLineCount) As String, sRating(iLineCount) As String
        Dim dDateRead(iLineCount) As Date, dDateAdded(iLineCount) As Date, iPublishedYear(iLineCount) As Integer
        Dim iBookCount As Integer, iBookListCount As Integer

        Call ReadGoodreadsForumMemberBooks(sBookInformationFile, sMemberID, sBookID, sTitle, sAuthor, dDateRead, dDateAdded, sAverageRating, sRating, iPublishedYear, iBookCount, False)
        ' Distinct books cannot outnumber rows, so iBookCount is enough room.
        Dim sBookListID(iBookCount) As String, iBookListLessPtr(iBookCount) As Integer, iBookListMorePtr(iBookCount) As Integer, iBookListFreq(iBookCount) As Integer

        Call CountBookFrequency(sBookID, iBookCount, sBookListID, iBookListLessPtr, iBookListMorePtr, iBookListFreq, iBookListCount)
        Dim iBookListFreqIndex(iBookListCount) As Integer, i As Integer
        For i = 1 To iBookListCount
            iBookListFreqIndex(i) = i
        Next i
        ' Sorting the index by frequency puts the most read books first for the top-50 loop.
        Call Sort.QuickSortNumbersDescendingViaIndex(iBookListFreq, iBookListFreqIndex, 1, iBookListCount)

        Call MakeNextBookReadFrequencyList(sMemberID, sBookID, sTitle, sAuthor, dDateRead, iBookCount, sBookListID, iBookListFreq, iBookListFreqIndex, iBookListCount, sMainSaveFile, frmForm)
    End Sub

    ''' <summary>
    ''' Produce lots of files with the name format [MainSaveFile]_Top(x)_[TopBookID].txt for each x = 1 to 50
    ''' These list the books read next by the readers of the x-th most read book (TopBookID)
    ''' </summary>
    ''' <param name="sMemberID">first order of sort</param>
    ''' <param name="sBookID">needed only for text dumping</param>
    ''' <param name="sBookTitle">needed only for text dumping</param>
    ''' <param name="sAuthor">(del) can be good to distinguish between reviewers or to see name coding errors, not used</param>
    ''' <param name="dDateRead">Second order of sort.</param>
    ''' <param name="iBookCount">Input</param>
    ''' <param name="sBookListID">Input</param>
    ''' <param name="iBookListFreq">Input</param>
    ''' <param name="iBookListFreqIndex">Sorted Input</param>
    ''' <param name="iBookListCount">Input</param>
    ''' <param name="sMainSaveFile">Input</param>
    ''' <param name="frmForm">Input/Output</param>
    Private Sub MakeNextBookReadFrequencyList(ByRef sMemberID() As String, ByRef sBookID() As String, ByRef sBookTitle() As String, ByRef sAuthor() As String, ByRef dDateRead() As Date, ByRef iBookCount As Integer, ByRef sBookListID() As String, ByRef iBookListFreq() As Integer, ByRef iBookListFreqIndex() As Integer, ByRef iBookListCount As Integer, ByRef sMainSaveFile As String, ByRef frmForm As Search)
        Dim i As Integer, iMemberDateIndex(iBookCount) As Integer, j As Integer
        Dim sSaveFile As String

        'Sort books (and date objects) by member ID, and write output to file
        For j = 1 To iBookCount
            iMemberDateIndex(j) = j
        Next j
        ' Orders rows by member, then date read. Each member's books then sit in reading order, so
        ' the row after a book is that member's next book.
        Call Sort.QuickSortStringWithDateViaIndex(sMemberID, dDateRead, iMemberDateIndex, 1, iBookCount)

        '(We then run 50 times, for each of the top books listed in the count array)
        For i = 1 To 50
            ' Stops early when there are fewer than 50 distinct books.
            If i > iBookListCount Then Exit For
            'Research progress report:
            frmForm.Text = CStr(i) & "/50 " & sBookListID(iBookListFreqIndex(i))
            Call System.Windows.Forms.Application.DoEvents()

            'Set save file name for this output:
            sSaveFile = modSiteNameExtractionAndSiteADMs.s_ChopFileNameExtension(sMainSaveFile) & "_Top" & CStr(i) & "_" & sBookListID(iBookListFreqIndex(i)) & ".txt"

            'Save the list of ID frequency, to indicate the most common subsequent books for each of the top (n) books:
            Call SaveListOfNextBooksRead(sBookListID(iBookListFreqIndex(i)), iBookListFreq(iBookListFreqIndex(i)), sMemberID, sBookID, sBookTitle, sAuthor, dDateRead, iMemberDateIndex, iBookCount, sSaveFile)
        Next i
    End Sub

    ''' <summary>
    ''' Make a file with a frequency list of the books read next by the readers of a given book
    ''' Called by MakeNextBookReadFrequencyList, to produce lots of files with the name format [MainSaveFile]_Top(x)_[TopBookID].txt for each x = 1 to 50
    ''' </summary>
    ''' <param name="sTopBookID">Book ID of top book read by n reviewers</param>
    ''' <param name="iTopBookIDFreq">Readers frequency of top book</param>
    ''' <param name="sMemberID">First order of sort</param>
    ''' <param name="sBookID">Needed only for text dumping</param>
    ''' <param name="sBookTitle">Needed only for text dumping</param>
    ''' <param name="sAuthor">(del) Can be good to distinguish between reviewers or to see name coding errors, not used</param>
    ''' <param name="dDateRead">Second order of sort.</param>
    ''' <param name="iMemberDateIndex">Sorted index on MemberID+DateRead.
    ''' The algorithm works through all books, taking the next book whenever the book is the top book.</param>
    ''' <param name="iBookCount">Input</param>
    ''' <param name="sSaveFile">Input</param>
    Private Sub SaveListOfNextBooksRead(ByRef sTopBookID As String, ByVal iTopBookIDFreq As Integer, ByRef sMemberID() As String, ByRef sBookID() As String, ByRef sBookTitle() As String, ByRef sAuthor() As String, ByRef dDateRead() As Date, ByRef iMemberDateIndex() As Integer, ByRef iBookCount As Integer, ByRef sSaveFile As String)
        ' Nothing can follow a book with no readers, and the arrays below are sized from this
        ' count.
        If iTopBookIDFreq = 0 Then Exit Sub

        ' Each occurrence of the top book adds at most one following book, so the count of
        ' distinct next books cannot exceed iTopBookIDFreq.
        Dim sNextBookIDList(iTopBookIDFreq) As String, iNextBookLessPtr(iTopBookIDFreq) As Integer, iNextBookMorePtr(iTopBookIDFreq) As Integer
        Dim iNextBookFreq(iTopBookIDFreq) As Integer, iNextBookCount As Integer, u As Integer, nullDate As Date
        Dim sFollowingBookID As String, sFollowingMemberID As String, dFollowingDateRead As Date, dPreviousDateRead As Date
        Dim iNextBooksReadFreqIndex() As Integer, sr As IO.StreamWriter

        ' Stops one short because u + 1 is read.
        For u = 1 To iBookCount - 1
            If sBookID(iMemberDateIndex(u)) = sTopBookID Then 'This is the top book, find the next book read
                sFollowingMemberID = sMemberID(iMemberDateIndex(u))
                sFollowingBookID = sBookID(iMemberDateIndex(u + 1))
                dPreviousDateRead = dDateRead(iMemberDateIndex(u))
                dFollowingDateRead = dDateRead(iMemberDateIndex(u + 1))

                'Check that the member ID for the book after is the same as for the book.
                If sMemberID(iMemberDateIndex(u)) = sMemberID(iMemberDateIndex(u + 1)) Then
                    'Check that the book has a date read:
                    If dDateRead(iMemberDateIndex(u)) > nullDate Then
                        'Check that the next book was read later:
                        If dDateRead(iMemberDateIndex(u + 1)) > dDateRead(iMemberDateIndex(u)) Then
                            Call Trie.i_GetTriePositionForStringAndRecordCount(sBookID(iMemberDateIndex(u + 1)), 1, sNextBookIDList, iNextBookFreq, iNextBookLessPtr, iNextBookMorePtr, iNextBookCount)
                        End If
                    End If
                End If
            End If
        Next u

        ' No file is written when no next book was found, so fewer output files than top books can
        ' exist.
        If iNextBookCount = 0 Then Exit Sub

        'Sort by count:
        ReDim iNextBooksReadFreqIndex(iNextBookCount)
        For u = 1 To iNextBookCount
            iNextBooksReadFreqIndex(u) = u
        Next u
        Call Sort.QuickSortNumbersDescendingViaIndex(iNextBookFreq, iNextBooksReadFreqIndex, 1, iNextBookCount)

        'Save list of books read after the top book by those who read the top book. With (at least one subsequent book).
        sr = New IO.StreamWriter(sSaveFile)
        sr.WriteLine("Book following " & sTopBookID & vbTab & "Freq")
        For u = 1 To iNextBookCount
            sr.WriteLine(sNextBookIDList(iNextBooksReadFreqIndex(u)) & vbTab & CStr(iNextBookFreq(iNextBooksReadFreqIndex(u))))
        Next u
        sr.Close()
    End Sub

    ''' <summary>
    ''' For a Goodreads review site, make a table with rows being authors, and columns being the number of books read.
    ''' Each cell represents the number of reviewers who have read that number of author's books.
    ''' </summary>
    ''' <param name="sMemberID">Input (needs pre-sort on MemberID)</param>
    ''' <param name="sMemberBookAuthor">Input</param>
    ''' <param name="iMemberAuthorIndex">Pre-sorted on MemberID</param>
    ''' <param name="iMemberBookCount">Input</param>
    ''' <param name="sAuthorListID">Input</param>
    ''' <param name="iAuthorListLessPtr">Input</param>
    ''' <param name="iAuthorListMorePtr">Input</param>
    ''' <param name="iAuthorListFreq">Input</param>
    ''' <param name="iAuthorListFreqIndex">Input</param>
    ''' <param name="iAuthorListCount">Input</param>
    ''' <param name="sSaveBooksPerAuthorByReadersFile">Input</param>
    Private Sub SaveBooksPerAuthorByReaders(ByRef sMemberID() As String, ByRef sMemberBookAuthor() As String, ByRef iMemberAuthorIndex() As Integer, ByVal iMemberBookCount As Integer, ByRef sAuthorListID() As String, ByRef iAuthorListLessPtr() As Integer, ByRef iAuthorListMorePtr() As Integer, ByRef iAuthorListFreq() As Integer, ByRef iAuthorListFreqIndex() As Integer, ByRef iAuthorListCount As Integer, ByVal iMinReadersToIncludeAuthor As Integer, ByRef sSaveBooksPerAuthorByReadersFile As String)
        ' Rows are author trie positions; columns 1 to 50 hold how many books were read. Column 0
        ' and row 0 stay unused.
        Dim iBooksPerAuthorByReaders(iAuthorListCount, 50) As Integer, j As Integer, k As Integer, m As Integer, iAuthorIndexPosition As Integer
        Dim iTriePos As Integer, i As Integer
        Dim iJIndex As Integer, sr As IO.StreamWriter

        ' m counts rows in the current run of one author through the member/author order; j marks
        ' the run's first row.
        m = 1
        j = iMemberAuthorIndex(1)
        For i = 2 To iMemberBookCount
            k = iMemberAuthorIndex(i)
            ' A run ends when the author or the reader changes.
            If sMemberBookAuthor(k) <> sMemberBookAuthor(j) OrElse sMemberID(k) <> sMemberID(j) Then 'Reached a new author, so must save latest stuff for author:
                iTriePos = Trie.i_GetTriePositionForString(sMemberBookAuthor(j), sAuthorListID, iAuthorListLessPtr, iAuthorListMorePtr, iAuthorListCount, False)
                ' Runs of 50 or more all fall in the last column, which the header labels 50+.
                If m > 50 Then m = 50
                iBooksPerAuthorByReaders(iTriePos, m) += 1
                m = 1
                j = k
            Else 'Just add to the review count for the author:
                m += 1
            End If
        Next i
        ' The loop saves a run only when the next run starts, so the final run is saved here.
        iTriePos = Trie.i_GetTriePositionForString(sMemberBookAuthor(j), sAuthorListID, iAuthorListLessPtr, iAuthorListMorePtr, iAuthorListCount, False)
        If m > 50 Then m = 50
        iBooksPerAuthorByReaders(iTriePos, m) += 1

        sr = New IO.StreamWriter(sSaveBooksPerAuthorByReadersFile)
        sr.Write("Author\Booksread")
        ' Headers 1 to 49 plus "50+" give exactly the 50 data columns written per row.
        For m = 1 To 49
            sr.Write(vbTab & CStr(m))
        Next m
        sr.WriteLine(vbTab & "50+")

        ' Walking the sorted index writes authors from most to fewest readers.
        For iAuthorIndexPosition = 1 To iAuthorListCount
            iJIndex = iAuthorListFreqIndex(iAuthorIndexPosition)
            ' The author must have strictly more readers than the threshold; a threshold of 0
            ' keeps every author.
            If iAuthorListFreq(iJIndex) > iMinReadersToIncludeAuthor Then
                sr.Write(sAuthorListID(iJIndex))
                For k = 1 To 50
                    sr.Write(vbTab & CStr(iBooksPerAuthorByReaders(iJIndex, k)))
                Next k
                sr.WriteLine()
            End If
        Next iAuthorIndexPosition
        sr.Close()
    End Sub

    Private Sub SaveAuthorFrequency(ByRef sAuthorListID() As String, ByRef iAuthorListFreq() As Integer, ByRef iAuthorListFreqIndex() As Integer, ByRef iAuthorListCount As Integer, ByRef sAuthorReadFreqFile As String)
        Dim iIndex As Integer, i As Integer, sr As IO.StreamWriter


        sr = New IO.StreamWriter(sAuthorReadFreqFile)
        sr.WriteLine("Author" & vbTab & "Readers (per book)")
        ' Output is in descending reader order because it follows the sorted index.
        For i = 1 To iAuthorListCount
            iIndex = iAuthorListFreqIndex(i)
            sr.WriteLine(sAuthorListID(iIndex) & vbTab & CStr(iAuthorListFreq(iIndex)))
        Next i
        sr.Close()
    End Sub

    Private Sub CountAuthorFrequency(ByRef sMemberID() As String, ByRef sAuthor() As String, ByRef iMemberAuthorIndex() As Integer, ByVal iBookCount As Integer, ByRef sAuthorListID() As String, ByRef iAuthorListLessPtr() As Integer, ByRef iAuthorListMorePtr() As Integer, ByRef iAuthorListFreq() As Integer, ByRef iAuthorListCount As Integer)
        Dim i As Integer

        For i = 1 To iBookCount
            ' Counts once per member/author run. Entry 0 of the index is 0, and element 0 was
            ' never filled, so the first row is treated as starting a run.
            If sAuthor(iMemberAuthorIndex(i)) <> sAuthor(iMemberAuthorIndex(i - 1)) OrElse sMemberID(iMemberAuthorIndex(i)) <> sMemberID(iMemberAuthorIndex(i - 1)) Then
                Call Trie.i_GetTriePositionForStringAndRecordCount(sAuthor(iMemberAuthorIndex(i)), 1, sAuthorListID, iAuthorListFreq, iAuthorListLessPtr, iAuthorListMorePtr, iAuthorListCount)
            End If
        Next i
    End Sub

    ''' <summary>
    ''' Adds all books (as string) as a trie-based sort structure, and count the readers frequency.
    ''' </summary>
    ''' <param name="sBookID">Input</param>
    ''' <param name="iBookCount">Input</param>
    ''' <param name="sBookListID">Output</param>
    ''' <param name="iBookListLessPtr">Output</param>
    ''' <param name="iBookListMorePtr">Output</param>
    ''' <param name="iBookListFreq">Output</param>
    ''' <param name="iBookListCount">Output</param>
    Private Sub CountBookFrequency(ByRef sBookID() As String, ByVal iBookCount As Integer, ByRef sBookListID() As String, ByRef iBookListLessPtr() As Integer, ByRef iBookListMorePtr() As Integer, ByRef iBookListFreq() As Integer, ByRef iBookListCount As Integer)
        Dim i As Integer

        For i = 1 To iBookCount
            Call Trie.i_GetTriePositionForStringAndRecordCount(sBookID(i), 1, sBookListID, iBookListFreq, iBookListLessPtr, iBookListMorePtr, iBookListCount)
        Next i
    End Sub

    Private Sub SaveBookFrequency(ByRef sBookListID() As String, ByRef iBookListLessPtr() As Integer, ByRef iBookListMorePtr() As Integer, ByRef iBookListFreq() As Integer, ByRef iBookListFreqIndex() As Integer, ByRef iBookListCount As Integer, ByRef sBookID() As String, ByRef sBookTitle() As String, ByRef sAuthor() As String, ByRef sAverageRating() As String, ByRef iPublishedYear() As Integer, ByRef iBookCount As Integer, ByRef sBookReadFreqFile As String)
        Dim iIndex As Integer, i As Integer, sr As IO.StreamWriter, iBookListIDPos As Integer, iSortIndexPosition As Integer, iBookIndex(iBookCount) As Integer

        For iIndex = 1 To iBookCount
            iBookIndex(iIndex) = iIndex
        Next iIndex
        ' Sorting row numbers by book ID allows a binary search from a distinct ID back to any one
        ' row. Title, author, rating and year are taken from that row.
        Call Sort.QuickSortStringsViaIndex(sBookID, iBookIndex, 1, iBookCount)

        sr = New IO.StreamWriter(sBookReadFreqFile)
        sr.WriteLine("BookID" & vbTab & "Readers" & vbTab & "Title" & vbTab & "Author" & vbTab & "AverageRating" & vbTab & "PublicationYear")
        For i = 1 To iBookListCount
            iIndex = iBookListFreqIndex(i)
            'Find the book in the lists: (Fast because both are sort arrays of book ID)
            iSortIndexPosition = Sort.i_FastFindStringInIndexSortedList(sBookListID(iIndex), sBookID, iBookIndex, 1, iBookCount)
            iBookListIDPos = iBookIndex(iSortIndexPosition)
            sr.WriteLine(sBookListID(iIndex) & vbTab & CStr(iBookListFreq(iIndex)) & vbTab & sBookTitle(iBookListIDPos) & vbTab & sAuthor(iBookListIDPos) & vbTab & sAverageRating(iBookListIDPos) & vbTab & CStr(iPublishedYear(iBookListIDPos)))
        Next i
        sr.Close()
    End Sub

    ''' <summary>
    ''' Read a book review file, filling the array with the book data.
    ''' </summary>
    ''' <param name="sBookInformationFile">Input</param>
    ''' <param name="sMemberID">Output</param>
    ''' <param name="sBookID">Output</param>
    ''' <param name="sBookTitle">Output</param>
    ''' <param name="sAuthor">Output</param>
    ''' <param name="dDateRead">Output</param>
    ''' <param name="dDateAdded">Output</param>
    ''' <param name="sAverageRating">Output</param>
    ''' <param name="sRating">Output</param>
    ''' <param name="iPublishedYear">Output</param>
    ''' <param name="iBookCount">Input/Output</param>
    ''' <param name="bSkipBooksWithNoDateRead">Input (Array size is not increased if the date is missing)</param>
    Private Sub ReadGoodreadsForumMemberBooks(ByRef sBookInformationFile As String, ByRef sMemberID() As String, ByRef sBookID() As String, ByRef sBookTitle() As String, ByRef sAuthor() As String, ByRef dDateRead() As Date, ByRef dDateAdded() As Date, ByRef sAverageRating() As String, ByRef sRating() As String, ByRef iPublishedYear() As Integer, ByRef iBookCount As Integer, ByVal bSkipBooksWithNoDateRead As Boolean)
        Dim sInputLine As String, sp() As String, nullDate As Date
        Dim sr As IO.StreamReader

        sr = New IO.StreamReader(sBookInformationFile)
        ' The first line is a header and is skipped.
        sInputLine = sr.ReadLine
        If Not sInputLine Is Nothing Then sInputLine = sr.ReadLine
        Do While Not sInputLine Is Nothing
            If sInputLine <> "" Then
                sp = sInputLine.Split(vbTab)
                ' Rows with fewer than 8 tab-separated fields are dropped. Field 8, the
                ' publication year, is optional and stays 0 when absent.
                If UBound(sp) >= 7 Then
                    iBookCount += 1
                    sMemberID(iBookCount) = sp(0)
                    sBookID(iBookCount) = sp(1)
                    sBookTitle(iBookCount) = sp(2)
                    sAuthor(iBookCount) = sp(3)

                    ' Dates of 10 characters or fewer, and dates that fail to parse, keep the
                    ' default Date. Later code treats the default Date as no date.
                    If sp(4).Length > 10 Then
                        Try
                            ' Date.Parse uses the current culture, so the same file can parse
                            ' differently on machines with other date settings.
                            dDateRead(iBookCount) = Date.Parse(sp(4))
                        Catch comError As Exception
                        End Try
                    End If
                    If sp(5).Length > 10 Then
                        If sp(5).Substring(0, 1) <> "G" Then 'Ignore the very occasional exception "Goodreads Author".
                            Try
                                dDateAdded(iBookCount) = Date.Parse(sp(5))
                            Catch comError As Exception
                            End Try
                        End If
                    End If
                    sAverageRating(iBookCount) = sp(6)
                    sRating(iBookCount) = sp(7)
                    If UBound(sp) >= 8 Then
                        Try
                            ' Val gives 0 for non-numeric text. Only a value too large for Integer
                            ' makes CInt throw, which gives -100000.
                            iPublishedYear(iBookCount) = CInt(Val(sp(8)))
                        Catch comError As Exception
                            iPublishedYear(iBookCount) = -100000
                        End Try
                    End If

                    ' Skipping decrements the count so the next row overwrites this slot.
                    If bSkipBooksWithNoDateRead AndAlso dDateRead(iBookCount) = nullDate Then
                        ' The next row assigns dDateAdded only when it parses one, so the slot is
                        ' reset to keep a stale value from carrying over.
                        dDateAdded(iBookCount) = nullDate
                        iBookCount -= 1
                    End If
                End If
            End If
            sInputLine = sr.ReadLine
        Loop
        sr.Close()
    End Sub

    Sub GoodreadsGetAuthorReaderBooks(ByRef sAuthorURLFile As String, ByRef sMainSaveFile As String, ByRef frmForm As Search)
        Dim sAuthorURL() As String, iAuthorURLCount As Integer, iAuthorURLMax As Integer
        Dim sBookListID() As String, iBookListLessPtr() As Integer, iBookListMorePtr() As Integer, iBookListCount As Integer, iBookListMax As Integer

        Call TextProcessing.ReadLinesInFile(sAuthorURLFile, sAuthorURL, iAuthorURLCount, iAuthorURLMax)
        ' The output name is the main save file without its extension, with "AuthorBooks.txt"
        ' appended directly.
        Call GetAllAuthorsBooks(sAuthorURL, iAuthorURLCount, sBookListID, iBookListLessPtr, iBookListMorePtr, iBookListCount, iBookListMax, modSiteNameExtractionAndSiteADMs.s_ChopFileNameExtension(sMainSaveFile) & "AuthorBooks.txt", frmForm)
    End Sub

End Module
