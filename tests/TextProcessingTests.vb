' Runs TextProcessing jobs and a few dialogs against tab-separated files. W writes inputs in which
' "|" marks a tab, and R reads outputs back the same way, so each expected line is one string.
' xUnit makes a new instance for each test, so every test gets its own GUID-named folder, Search
' form and DialogAnswers, and Dispose deletes the folder afterwards. Before a job that prompts, a
' test queues input-box texts, Yes/No replies and file names in the order the job asks, then reads
' shown messages from the same object. Column arguments count from 0 for some jobs and from 1 for
' others, as the test data show.
Imports PelneRel

''' <summary>
''' The TextProcessing jobs, each run through its module Sub with a real Search form on small files
''' written to a temporary folder, then the rules, branches and error paths that the jobs rest on.
''' Paths are handed over with backslashes, as the menu handlers hand them over.
''' </summary>
Public Class TextProcessingTests
    Implements IDisposable

    ''' <summary>
    ''' Forward slashes from GetTempPath become backslashes, so every path P builds has the
    ''' backslash form the jobs are handed.
    ''' </summary>
    Private ReadOnly sDir As String = (Path.GetTempPath() & "tp" & Guid.NewGuid.ToString("N")).Replace("/", "\")
    ''' <summary>
    ''' The same form is passed to jobs as their progress form and hosts the menu items the menu
    ''' tests click; AnswerFileDialogs points its open and save dialogs at the test folder.
    ''' </summary>
    Private ReadOnly frmSearch As New Search
    ''' <summary>
    ''' Texts, Replies and FileNames are queues taken in order, so the order of enqueued answers
    ''' must match the order in which a job raises its prompts; Messages is read afterwards to check
    ''' what was shown.
    ''' </summary>
    Private ReadOnly dlg As New DialogAnswers

    Public Sub New()
        ' Made before any test step, so jobs and Directory calls that write straight into sDir
        ' find it.
        Directory.CreateDirectory(sDir)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        dlg.Dispose()
        frmSearch.Dispose()
        ' The dialog queues and the form are disposed first; the recursive delete then removes
        ' every file and subfolder the test and its jobs wrote.
        Directory.Delete(sDir, True)
    End Sub

    ''' <summary>The path of a file in the test folder.</summary>
    Private Function P(ByVal sName As String) As String
        ' Joined with a backslash rather than Path.Combine, so nested names such as "t\s.txt" pass
        ' through unchanged in the form the menu handlers use.
        Return sDir & "\" & sName
    End Function

    ''' <summary>Writes a file of the test folder; "|" in a line stands for a tab.</summary>
    Private Function W(ByVal sName As String, ParamArray sLines() As String) As String
        ' GetDirectoryName gets the forward-slash form so it finds the parent folder on any
        ' platform, which lets names such as "REF run\b_record.txt" create their subfolder; the
        ' write itself uses the backslash path.
        Directory.CreateDirectory(Path.GetDirectoryName(P(sName).Replace("\", "/")))
        ' ChrW(1) holds each escaped "\|" aside while bare "|" becomes a tab, then turns back into
        ' a literal pipe: "1|cat\|dog" is written as 1, tab, cat|dog, a two-cell line whose second
        ' cell holds a pipe.
        File.WriteAllLines(P(sName), sLines.Select(Function(s) s.Replace("\|", ChrW(1)).Replace("|", vbTab).Replace(ChrW(1), "|")))
        ' The full path is returned for tests that hand it to a job or put it inside a data cell.
        Return P(sName)
    End Function

    ''' <summary>The lines of a file of the test folder, tabs shown as "|".</summary>
    Private Function R(ByVal sName As String) As String()
        ' Only tabs are mapped, so a literal pipe read back looks the same as a tab; expected
        ' arrays check the cell layout, not which separator the file held.
        Return File.ReadAllLines(P(sName)).Select(Function(s) s.Replace(vbTab, "|")).ToArray
    End Function

    <Fact>
    Public Sub ValueFrequenciesCountEachValueOfACellOnce()
        ' Column 2 counts from 1, and the row "4" without it adds nothing. y is in three cells,
        ' with "y;y" counted once. The fractional column splits each cell's weight of 1 over its
        ' values: y gets 0.5 + 1 + 1 = 2.5 and x gets 0.5, and the more frequent y comes first.
        W("a.txt", "1|x;y", "2|y", "3|y;y", "4")
        TextProcessing.CountFrequencyOfTextsInColumnNVariableSeparator(P("a.txt"), 2, P("f.txt"), ";", True)
        Assert.Equal({"Text|Frequency|Fractional frequency", "y|3|2.500", "x|1|0.500"}, R("f.txt"))
    End Sub

    <Fact>
    Public Sub ValueFrequenciesAddUpTheFrequencyColumn()
        ' Text column 1 and frequency column 2 count from 1. "Y" folds into "y", giving y two
        ' lines and a total of 2 + 3 = 5. The empty text cell adds no entry despite its 9, and the
        ' first line is data, not a header.
        W("a.txt", "x;Y|2", "y|3", "|9")
        TextProcessing.CountFrequencyOfTextsInColumnNVariableSeparatorAndFreq(P("a.txt"), 1, 2, True, P("f.txt"), ";")
        Assert.Equal({"Text|Lines|FrequencyTotal", "x|1|2", "y|2|5"}, R("f.txt"))
    End Sub

    <Fact>
    Public Sub ValueFrequenciesCountARowWithoutItsFrequencyCell()
        ' The row "x" lacks its frequency cell but still counts as a line for x, adding 0, so x
        ' has 2 lines and a total of 2.
        W("a.txt", "x|2", "x", "y|3")
        TextProcessing.CountFrequencyOfTextsInColumnNVariableSeparatorAndFreq(P("a.txt"), 1, 2, True, P("f.txt"), ";")
        Assert.Equal({"Text|Lines|FrequencyTotal", "x|2|2", "y|1|3"}, R("f.txt"))
    End Sub

    <Fact>
    Public Sub WordCountStatisticsSkipTheHeaderAndShortRows()
        ' Column 1 counts from 0 and True skips the header. The rows give 3, 2 and 1 words: "d  e"
        ' is two words despite the double space, and the short row "3" is left out, so there are 3
        ' rows and 6 words.
        W("a.txt", "id|text", "1|a b c", "2|d  e", "3", "4|f")
        Using swOut As New StreamWriter(P("s.txt"))
            TextProcessing.CountWordsInColumnN(P("a.txt"), 1, True, swOut)
        End Using
        ' After the path come the mean 2.000, then 1.884 = cube root of (3+1)(2+1)(1+1) = 24,
        ' minus 1 (exp of the mean of ln(1 + words), minus 1), then 1.000, the sample standard
        ' deviation of 3, 2 and 1.
        Assert.Equal(P("a.txt") & "|3|6|2.000|1.884|1.000", R("s.txt")(0))
        ' Leading and doubled spaces add no empty words, so "  g  h" is 2 words; with one row the
        ' log-based mean is also 2.000 and the deviation 0.000.
        W("b.txt", "1|  g  h")
        Using swOut As New StreamWriter(P("s.txt"))
            TextProcessing.CountWordsInColumnN(P("b.txt"), 1, False, swOut)
        End Using
        Assert.Equal(P("b.txt") & "|1|2|2.000|2.000|0.000", R("s.txt")(0))
    End Sub

    <Fact>
    Public Sub ColumnTotalsCountEmptyCellsAndShortRowsApart()
        ' Column 2 counts from 1. Of the four data rows, three have a second cell (valid), two of
        ' those are non-empty (non-null), and only they are added: 1.5 + 2 = 3.5.
        W("a.txt", "n|v", "a|1.5", "b|", "c", "d|2")
        Dim fTotal As Double, iValid, iNonNull, iLines As Integer
        TextProcessing.SumDoubleColumnOfFile(P("a.txt"), 2, True, fTotal, iValid, iNonNull, iLines)
        Assert.Equal({3.5, 3, 2, 4}, {fTotal, iValid, iNonNull, iLines})
    End Sub

    <Fact>
    Public Sub CellLengthsOfManyFilesAreCountedByLength()
        ' Column 0, with the first line taken as a header that is echoed into the output header.
        ' "ab" and "cd" give two cells of length 2 and "e" one of length 1. The output is named by
        ' adding "CharLen" before the extension.
        W("a.txt", "head", "ab", "cd", "e")
        TextProcessing.CountLengthOfColNAllfiles({P("a.txt")}, 0, frmSearch)
        Assert.Equal({"head|CharLenFreq", "2|2", "1|1"}, R("aCharLen.txt"))
    End Sub

    <Fact>
    Public Sub ColumnSetRecordsBecomeOneTable()
        ' The first line names each set where its columns start, so SetA spans columns 0-2 and
        ' SetB 3-5. Each record adds its v value under its set for its row key, and a key seen in
        ' only one set gets an empty cell in the other.
        W("t\s.txt", "SetA|||SetB", "Row|v|n|Row|v|n", "r1|5||r1|6", "r2|7||r3|8")
        ' Given the folder, the job writes s_Table.txt beside s.txt.
        TextProcessing.ConsolidateFileColumnSetsAllFiles(P("t"))
        Assert.Equal({"Row|SetA|SetB", "r1|5|6", "r2|7|", "r3||8"}, R("t\s_Table.txt"))
    End Sub

    <Fact>
    Public Sub QuotedTabDelimitedFilesAreUnquotedInPlaceWithABackup()
        ' The quoted second cell holds a tab. After conversion, each quote mark and the inner tab
        ' are spaces, giving " b c " as one cell; the file is rewritten in place with the input
        ' kept as a.bak.
        W("q\a.txt", "x|""b|c""|d")
        TextProcessing.ConvertTabDelimitedQuotedToStandardTabDelimitedAllFiles(P("q"))
        Assert.Equal({"x| b c |d"}, R("q\a.txt"))
        Assert.True(File.Exists(P("q\a.bak")))
    End Sub

    <Fact>
    Public Sub LiteralBackslashNBecomesALineBreak()
        ' VB string literals have no escapes, so "\n" here is a backslash and an n, which the job
        ' turns into a real line break.
        W("n\a.txt", "one\ntwo")
        TextProcessing.ReplaceNWithNewline(P("n"))
        Assert.Equal({"one", "two"}, R("n\a.txt"))
    End Sub

    <Fact>
    Public Sub MarkupIsRemovedAndEmptiedLinesDropped()
        ' "<i></i>" is all markup and leaves an empty line, which is dropped rather than written.
        W("a.txt", "a<b>c</b>", "<i></i>", "d")
        TextProcessing.RemoveMarkupFromTextFile(P("a.txt"), P("b.txt"))
        Assert.Equal({"ac", "d"}, R("b.txt"))
    End Sub

    <Fact>
    Public Sub RunsOfLinesAreJoinedAtBlankLines()
        ' Lines up to a blank line are joined, each led by a space, so "a" and "b" become " a b"
        ' and the lone "c" becomes " c".
        W("a.txt", "a", "b", "", "c")
        TextProcessing.ReplaceConsecutiveLineBreaksWithSingle(P("a.txt"), P("b.txt"))
        Assert.Equal({" a b", " c"}, R("b.txt"))
    End Sub

    <Fact>
    Public Sub QueryMatchesAreCountedOncePerLineWithSnippets()
        ' The query cell holds a literal pipe that separates alternative terms. Line a holds both
        ' terms but counts once, c matches dog and b matches nothing, so the count is 2.
        W("q.txt", "id|queries", "1|cat\|dog", "2|emu")
        W("s.txt", "id|text", "a|a cat and a dog", "b|no match", "c|one dog")
        Assert.Equal(2, TextProcessing.i_CountQueryMatchesInFile2(P("q.txt"), 1, 1, 1, P("s.txt"), P("m.txt"), frmSearch))
        Assert.True(File.Exists(P("m.txt")))
    End Sub

    <Fact>
    Public Sub QueryMatchesAreSavedForQueryLinesWithoutTerms()
        ' Query lines with an empty query cell, or none at all, still get a row of zeros. The row
        ' for "3" has one cell fewer because its own line has no query cell.
        W("q.txt", "id|queries", "1|cat", "2|", "3", "4|dog")
        W("s.txt", "id|text", "a|a cat", "b|one dog")
        Assert.Equal(2, TextProcessing.i_CountQueryMatchesInFile2(P("q.txt"), 1, 1, 1, P("s.txt"), P("m.txt"), frmSearch))
        ' Skip(2) passes the header and the cat row; the dog row carries the snippet "one dog"
        ' from search line b.
        Assert.Equal({"2||0|0|||0", "3|0|0|||0", "4|dog|1|1|2|one dog|1"}, R("m.txt").Skip(2))
    End Sub

    <Fact>
    Public Sub QueryMatchesSkipTheMissingColumnsOfShortLines()
        ' The search line "cat" has one column only, so the text column it lacks is not read. The
        ' job still returns 3, and the query row's snippet cell holds the text of lines a and b.
        W("q.txt", "id|queries", "1|cat")
        W("s.txt", "id|text|notes", "a|a cat|x", "cat", "b|one cat")
        Assert.Equal(3, TextProcessing.i_CountQueryMatchesInFile2(P("q.txt"), 1, 1, 2, P("s.txt"), P("m.txt"), frmSearch))
        Assert.Equal("1|cat|3|2|1|3|a cat  |  one cat|2|0", R("m.txt")(1))
    End Sub

    <Fact>
    Public Sub AColumnIsAnnotatedWithSnippetsAroundTheTerms()
        W("a.txt", "id|text", "1|The Cat sat", "2|nothing here", "3")
        ' The term list is a literal string with spaces around the pipe. "The Cat sat" matches
        ' regardless of case, so 1 line is annotated; "nothing here" and the short row are not.
        Assert.Equal(1, TextProcessing.i_AnnotateColumnWithExtractsMatchingTerms(P("a.txt"), "cat | dog", 1, P("b.txt"), frmSearch))
        ' The main output has three lines for four input lines. A second file, named by adding
        ' "Only" before the extension, holds the snippets under "Annotation" and keeps "Cat" as
        ' written.
        Assert.Equal(3, R("b.txt").Length)
        Assert.Equal("Annotation", R("bOnly.txt")(0))
        Assert.Contains("Cat", R("bOnly.txt")(1))
    End Sub

    <Fact>
    Public Sub TextBetweenMarkersIsExtractedPerLine()
        ' Only the first output line is checked, "hi" between the markers; the unmarked line and
        ' the line with only a start marker are the edge cases fed in.
        W("a.txt", "x<b>hi</b>y", "no marker", "<b>rest")
        TextProcessing.s_ExtractTextFromPatternsInFiles(P("a.txt"), "<b>", "</b>", P("b.txt"))
        Assert.Equal("hi", R("b.txt")(0))
    End Sub

    <Fact>
    Public Sub TextBetweenMarkersIsCopiedAlsoAtTheLineStart()
        ' Every START...END pair is copied, including one at position 0. Each copy keeps the start
        ' marker and the text up to but not including END; a START with no END after it is not
        ' copied.
        W("a.txt", "x START one END y START two END", "START at the line start END", "x START no end")
        TextProcessing.CopyTextBetweenStartAndEndStrings(P("a.txt"), "START", "END", P("b.txt"), frmSearch)
        Assert.Equal({"START one ", "START two ", "START at the line start "}, R("b.txt"))
    End Sub

    <Fact>
    Public Sub ColumnsAreCorrelatedPairwiseUnderTheirHeaders()
        ' y is exactly 2x, so the x - y value starts with 1, and z's last cell is empty. The
        ' header call names the pairs x - y, x - z, y - z plus Articles, and the data call writes
        ' the file's row under them, so both must share one writer in that order.
        W("a.txt", "x|y|z", "1|2|3", "2|4|1", "3|6|2", "4|8|")
        Using swOut As New StreamWriter(P("c.txt"))
            TextProcessing.CorrelateSetOfColumnsInFile_headers(P("a.txt"), {0, 1, 2}, swOut)
            TextProcessing.CorrelateSetOfColumnsInFile(P("a.txt"), {0, 1, 2}, False, False, swOut)
        End Using
        Assert.Equal("File|x - y|x - z|y - z|Articles", R("c.txt")(0))
        Assert.StartsWith(P("a.txt") & "|1", R("c.txt")(1))
    End Sub

    <Fact>
    Public Sub ANumberIsCorrelatedWithTheLengthOfAText()
        ' Number column 0 and text column 1 count from 0; only that some output exists is checked.
        W("a.txt", "n|text", "1|a", "2|abc", "3|abcdef")
        TextProcessing.CorrelateColNwithLengthM(P("a.txt"), 0, 1, False, P("c.txt"))
        Assert.NotEmpty(R("c.txt"))
    End Sub

    <Fact>
    Public Sub ApaReferencesAreConvertedToEmerald()
        ' The trailing blank line yields no output line, leaving one converted reference.
        W("a.txt", "Smith, J., & Jones, K. (2020). A title. Journal of Things, 12(3), 45-67.", "")
        TextProcessing.ApaToOtherFormat(P("a.txt"), P("b.txt"), "Emerald")
        Assert.Single(R("b.txt"))
    End Sub

    <Fact>
    Public Sub BlankCommentChannelsAndTitlesAreFilledFromTheVideoFile()
        W("v.txt", "video|channel|title", "v1|c1|T1", "v2|c2")
        W("c.txt", "channel|title|video", "||v1", "cx|tx|v2", "||v9")
        Dim iUpdated As Integer
        ' Video file: id 0, channel 1, title 2; comment file: video 2, channel 0, title 1. "||v1"
        ' is filled from v1's row and is the single update, while "cx|tx|v2" already has values
        ' and is copied unchanged despite v2's channel being c2.
        TextProcessing.FillBlanksInCommentFileFromVidInfoFile(P("v.txt"), 0, 1, 2, P("c.txt"), 2, 0, 1, P("ok.txt"), P("no.txt"), iUpdated, 0)
        Assert.Equal(1, iUpdated)
        Assert.Equal({"channel|title|video", "c1|T1|v1", "cx|tx|v2"}, R("ok.txt"))
        ' A comment whose video is not in the video file goes to the second output, which also
        ' gets the header.
        Assert.Equal({"channel|title|video", "||v9"}, R("no.txt"))
    End Sub

    <Fact>
    Public Sub CommentsAreKeptOncePerCommenterPerVideo()
        W("c.txt", "q|video|who", "s|v1|a", "s|v1|a", "s|v1|b", "|v2|a")
        ' Search 0, video 1, commenter 2. The second "a" on v1 is dropped, "b" on v1 is kept, and
        ' "a" on v2 is kept because the video differs, even with an empty search cell.
        TextProcessing.YouTubeFilterCommentsToOnePerCommenterPerVideo(P("c.txt"), 0, 1, 2, P("f.txt"), frmSearch)
        Assert.Equal({"q|video|who", "s|v1|s\|a", "s|v1|s\|b", "|v2|a"}.Select(Function(s) s.Replace("\|", "|")), R("f.txt"))
    End Sub

    <Fact>
    Public Sub CommentFrequencyTablesAreWrittenForSearchesAndVideos()
        W("c.txt", "q|video", "s1|v1", "s1|v2", "s2|v2")
        ' Search column 0 and video column 1: s1 heads two comments and v2 gets two, which the two
        ' frequency files report.
        TextProcessing.DescribeYouTubeCommentFile(P("c.txt"), 0, 1, P("q.txt"), P("v.txt"), frmSearch)
        Assert.Contains("s1|2", R("q.txt"))
        Assert.Contains("v2|2", R("v.txt"))
    End Sub

    <Fact>
    Public Sub RandomLinesAreTakenFromEachFileOfAFolder()
        W("r\a.txt", "h", "1", "2", "3")
        W("r\b.txt", "h", "4")
        ' Two sets are drawn, with True marking a header line. The outputs are named by adding "
        ' 1" and " 2" before the extension, each with a Filename column ahead of the input header.
        ' b's single data line appears in only one set, and the other set gets an empty entry for
        ' b.
        TextProcessing.RandomSelectLinesFromFilesInFolder(P("r"), "*.txt", 2, True, P("s.txt"), frmSearch)
        Dim sAll() As String = R("s 1.txt").Concat(R("s 2.txt")).ToArray
        Assert.Equal(2, sAll.Count(Function(s) s = "Filename|h"))
        Assert.Equal(2, sAll.Count(Function(s) s.Contains("a.txt|")))
        Assert.Single(sAll, Function(s) s.EndsWith("b.txt|4"))
        Assert.Single(sAll, Function(s) s.EndsWith("b.txt|"))
    End Sub

    <Fact>
    Public Sub RandomLinesOfFilesWithoutHeadersIncludeTheFirstLine()
        W("r\a.txt", "1", "2")
        TextProcessing.RandomSelectLinesFromFilesInFolder(P("r"), "*.txt", 2, False, P("s.txt"), frmSearch)
        Assert.Single(R("s 1.txt"), Function(s) s.EndsWith("a.txt|1"))
        Assert.Single(R("s 2.txt"), Function(s) s.EndsWith("a.txt|2"))
    End Sub

    <Fact>
    Public Sub RandomLinesAreTakenForChosenValuesOfAColumn()
        W("a.txt", "k|n", "x|1", "x|2", "x|3", "y|4", "z|5")
        ' The array pairs a value of column 0 with a line count: up to 2 random lines for x and 5
        ' for z. z has only one line, so it is copied alone, and y, not listed, gets none: 1 + 2 +
        ' 1 = 4 lines.
        TextProcessing.CopyRandomLinesForEachColValue(P("a.txt"), {"x", "2", "z", "5"}, 0, P("s.txt"), frmSearch)
        Assert.Equal("k|n", R("s.txt")(0))
        Assert.Equal(2, R("s.txt").Count(Function(s) s.StartsWith("x|")))
        Assert.Contains("z|5", R("s.txt"))
        Assert.Equal(4, R("s.txt").Length)
    End Sub

    <Fact>
    Public Sub ShuffledLinesKeepTheHeaderAndEveryLine()
        W("a.txt", "h", "1", "2", "3", "4")
        ' With True the header stays first and only the data lines are shuffled; sorting them
        ' shows none is lost or doubled.
        TextProcessing.CopyFileWithLinesInRandomOrder(P("a.txt"), True, P("s.txt"))
        Assert.Equal("h", R("s.txt")(0))
        Assert.Equal({"1", "2", "3", "4"}, R("s.txt").Skip(1).OrderBy(Function(s) s))
    End Sub

    <Fact>
    Public Sub AFileIsSplitInTwoRandomlyByCount()
        W("a.txt", "h", "1", "2", "3", "4", "5")
        ' With 0 and 2 the first output gets exactly two data lines and the second the other
        ' three. The header goes to neither, since the joined outputs sort to the five data lines
        ' only.
        TextProcessing.s_SplitFileInTwoRandomlyByProportionOfCount(P("a.txt"), 0, 2, True, P("x.txt"), P("y.txt"))
        Assert.Equal(2, R("x.txt").Length)
        Assert.Equal({"1", "2", "3", "4", "5"}, R("x.txt").Concat(R("y.txt")).OrderBy(Function(s) s))
        ' With 1 and 0 all five data lines go to the first output.
        TextProcessing.s_SplitFileInTwoRandomlyByProportionOfCount(P("a.txt"), 1, 0, True, P("x.txt"), P("y.txt"))
        Assert.Equal({"1", "2", "3", "4", "5"}, R("x.txt").OrderBy(Function(s) s))
    End Sub

    <Fact>
    Public Sub AFileIsSplitIntoPartsInOrderWithTheHeader()
        W("a.txt", "h", "1", "2", "3", "4", "5")
        ' The part count is passed as text. Five data lines in 2 parts give 2 and then 3, so the
        ' remainder goes to the last part; parts keep line order, repeat the header and add _1 and
        ' _2 to the name.
        TextProcessing.SplitFileIntoNFiles(P("a.txt"), True, "2")
        Assert.Equal({"h", "1", "2"}, R("a_1.txt"))
        Assert.Equal({"h", "3", "4", "5"}, R("a_2.txt"))
    End Sub

    <Fact>
    Public Sub EachLineOfEachFileInAFolderBecomesAFile()
        W("l\a.txt", "one", "", "two")
        ' The file path stands for its folder. Each non-blank line becomes a file numbered over
        ' non-blank lines only, so "two" goes to a2.txt although it is the third line.
        TextProcessing.SplitAllFilesInFolderIntoSeparateFilePerLine(P("l\a.txt"))
        Assert.Equal({"one"}, R("l\a1.txt"))
        Assert.Equal({"two"}, R("l\a2.txt"))
    End Sub

    <Fact>
    Public Sub EachCellIsWrittenOnItsOwnLine()
        W("a.txt", "a|b", "", "|c")
        ' Every non-empty cell gets its own line in row order. The blank line and the empty first
        ' cell of "|c" add nothing, and the return counts the 3 cells written.
        Assert.Equal(3, TextProcessing.i_WriteOneColPerLine(P("a.txt"), P("b.txt")))
        Assert.Equal({"a", "b", "c"}, R("b.txt"))
    End Sub

    <Fact>
    Public Sub AFileIsSplitByTheYearOfADateColumn()
        W("a.txt", "id|date", "1|2019", "2|2020", "3|2019", "4|1800", "5")
        Dim sMsg As String = ""
        ' Column 1 counts from 0. 2019 and 2020 each get a file named with "-" and the year,
        ' holding the header and their rows; the 1800 row and the short row "5" go to neither, so
        ' 2 splits are reported.
        TextProcessing.SplitFileByDate(P("a.txt"), 1, sMsg, frmSearch)
        Assert.Equal("2 splits created", sMsg)
        Assert.Equal({"id|date", "1|2019", "3|2019"}, R("a-2019.txt"))
        Assert.Equal({"id|date", "2|2020"}, R("a-2020.txt"))
    End Sub

    <Fact>
    Public Sub LinesWithTheMostCommonColumnCountAreSplitFromTheRest()
        W("a.txt", "h", "a|b", "c|d", "e|f", "g", "", "i|j|k")
        ' Two columns is the commonest count (three lines), so those lines go to the first file.
        ' "g" and "i|j|k" go to the second, the blank line to neither, and the header heads both
        ' whatever its own count.
        TextProcessing.SplitFileBasedOnColumnCount(P("a.txt"), True, P("m.txt"), P("o.txt"))
        Assert.Equal({"h", "a|b", "c|d", "e|f"}, R("m.txt"))
        Assert.Equal({"h", "g", "i|j|k"}, R("o.txt"))
    End Sub

    <Fact>
    Public Sub RowsAreSplitByTheTextInAColumn()
        W("a.txt", "h|t", "1|red car", "2|blue", "3|green", "4")
        ' The input boxes take the column, counted from 1, and then the texts, where "|" separates
        ' alternatives. The four replies answer the Yes/No option questions in the order asked,
        ' and the options come back through the ByRef arguments for the split call.
        dlg.Texts.Enqueue("2") : dlg.Texts.Enqueue("red|green")
        For Each sReply As String In {"No", "No", "Yes", "Yes"} : dlg.Replies.Enqueue(sReply) : Next
        Dim iCol As Integer, sMatch As String = "", bUTF8, bHeader, bLower, bWhole As Boolean
        TextProcessing.SetSplitFileBasedOnColNOptions(P("a.txt"), iCol, sMatch, bUTF8, bHeader, bLower, bWhole)
        TextProcessing.SplitFileBasedOnColSearch(P("a.txt"), sMatch, iCol, bUTF8, bHeader, bLower, bWhole, P("m.txt"), P("n.txt"), frmSearch)
        ' "red car" and "green" match; "blue" and the short row "4" go to the second file, and
        ' both files start with the header.
        Assert.Equal({"h|t", "1|red car", "3|green"}, R("m.txt"))
        Assert.Equal({"h|t", "2|blue", "4"}, R("n.txt"))
    End Sub

    <Fact>
    Public Sub CancellingTheColumnOfATextSplitStopsIt()
        W("a.txt", "h|t", "1|red")
        ' Only the file dialogs and one Yes reply are answered, and no column text is queued, so
        ' the job ends before writing output.
        AnswerFileDialogs("a.txt", "m.txt", "n.txt")
        dlg.Replies.Enqueue("Yes")
        frmSearch.mnuTpSplitByText.PerformClick()
        Assert.False(File.Exists(P("m.txt")))
    End Sub

    <Fact>
    Public Sub RowsMatchingASetOfTextsInSeveralColumnsAreCopied()
        W("a.txt", "h|x|y", "1|Ann|b", "2|c|ANN", "3|d|e")
        ' Columns 1 and 2 from 0 are searched for "ann" or "zed" ignoring case, so "Ann" in one
        ' column and "ANN" in the other both match. 2 of 3 data lines is 66.666667%, reported in
        ' one message.
        TextProcessing.CopyFileWhenColMatchesSetOfTexts(P("a.txt"), "ann|zed", {1, 2}, False, True, True, P("m.txt"))
        Assert.Equal("2 found out of 3 lines, which is 66.666667%", dlg.Messages.Single)
        Assert.Equal({"h|x|y", "1|Ann|b", "2|c|ANN"}, R("m.txt"))
    End Sub

    <Fact>
    Public Sub RowsAreKeptWhenAColumnLiesInARange()
        W("a.txt", "h|n", "a|5", "b|50", "c", "d|x")
        ' Column 2 counts from 1 and the range is 0 to 10: 5 is kept and 50 dropped. The short row
        ' "c" is dropped, while "d|x", whose cell is not a number, is kept.
        TextProcessing.CopyLinesWithColBetweenXandY(P("a.txt"), 2, 0, 10, P("b.txt"))
        Assert.Equal({"h|n", "a|5", "d|x"}, R("b.txt"))
    End Sub

    <Fact>
    Public Sub RowsAreSplitByWhetherAColumnIsEmpty()
        W("a.txt", "h|v", "a|1", "b|", "c", "", "d|2")
        ' Column 2 counts from 1: two rows are non-null and "b|" is null. The short row goes to
        ' neither file and the blank line is not counted, so the message counts 4 lines; its text
        ' is compared exactly, capitals included.
        Assert.Equal("1 null lines And " & vbCrLf & "2 non-null lines saved (excluding header line) out Of 4", TextProcessing.s_SplitLinesWhenColNotNull(P("a.txt"), 2, True, P("y.txt"), P("n.txt")))
        Assert.Equal({"h|v", "a|1", "d|2"}, R("y.txt"))
        Assert.Equal({"h|v", "b|"}, R("n.txt"))
    End Sub

    <Fact>
    Public Sub LongRunsOfARepeatedValueAreCut()
        W("a.txt", "x|1", "x|2", "x|3", "y|4", "x|5")
        ' With both numbers 1, the first two x rows are kept and the third consecutive x is
        ' dropped. The x after y starts a new run, so 4 of 5 lines are saved.
        Assert.Equal("4 lines saved out of 5", TextProcessing.s_CopyFileIgnoringLinesWithNConsecutiveColumnK(P("a.txt"), 1, 1, P("b.txt")))
        Assert.Equal({"x|1", "x|2", "y|4", "x|5"}, R("b.txt"))
    End Sub

    <Fact>
    Public Sub RowsAreCopiedFromAStartTextUntilAStopText()
        W("a.txt", "h|t", "1|a", "2|begin", "3|b", "4|end", "5|c")
        ' Column 2 counts from 1. Copying starts at the line holding "begin" and stops before the
        ' line holding "end", with the header kept; the return of 2 counts the copied data lines.
        Assert.Equal(2, TextProcessing.i_CopyLinesOfFileUntilTextInColN(P("a.txt"), 2, "begin", "end", True, P("b.txt")))
        Assert.Equal({"h|t", "2|begin", "3|b"}, R("b.txt"))
    End Sub

    <Fact>
    Public Sub RowsAreKeptByTheirNumberOfColumns()
        W("a.txt", "a", "b|c", "", "d|e|f")
        ' With 1 and 1 only the two-column line is saved; the one- and three-column lines and the
        ' blank line are not.
        TextProcessing.SaveLinesWithAtLeastNCols(P("a.txt"), 1, 1, P("b.txt"))
        Assert.Equal({"b|c"}, R("b.txt"))
    End Sub

    <Fact>
    Public Sub TheHighestValueRowOfEachIdIsKeptInDescendingOrder()
        W("a.txt", "id|v", "a|1", "b|5", "a|3", "c")
        ' ID column 0 and value column 1. Each ID keeps its highest row (a's 3 beats its 1), rows
        ' come out by falling value, b 5 then a 3, and the short row "c" is dropped.
        TextProcessing.CopyHighestValueByID(P("a.txt"), 0, 1, True, P("b.txt"))
        Assert.Equal({"id|v", "b|5", "a|3"}, R("b.txt"))
    End Sub

    <Fact>
    Public Sub EachRunOfADuplicateKeyKeepsTheLargestValues()
        W("a.txt", "k1|1|9|x", "k1|4|2|y", "k2|3|3|z", "k3|5", "k3|1")
        ' Key column 0. Columns 1 and 2 take the largest value of each run of equal keys, and
        ' other cells come from the run's first row, so k1 becomes 4, 9, x. The k3 rows lack
        ' column 2, which comes out as 0.
        TextProcessing.MaxColsInDuplicateRows(P("a.txt"), 0, 1, 2, P("b.txt"))
        Assert.Equal({"k1|4|9|x", "k2|3|3|z", "k3|5|0"}, R("b.txt"))
        W("c.txt", Enumerable.Range(1, 60).Select(Function(i) "k|" & i & "|1").ToArray)
        ' One run of 60 equal keys collapses to a single row holding the largest column 1 value,
        ' 60.
        TextProcessing.MaxColsInDuplicateRows(P("c.txt"), 0, 1, 2, P("d.txt"))
        Assert.Equal({"k|60|1"}, R("d.txt"))
        Assert.Empty(dlg.Messages) ' the whole-file column count reads to the end without an error
    End Sub

    <Fact>
    Public Sub DuplicateKeyRunsMayHaveManyColumns()
        ' 27 extra cells make 30 columns per row; the run still merges into one row, with the
        ' extra cells taken from the first row.
        Dim sRest As String = String.Join("|", Enumerable.Range(3, 27))
        W("a.txt", "k1|1|9|" & sRest, "k1|4|2|" & sRest)
        TextProcessing.MaxColsInDuplicateRows(P("a.txt"), 0, 1, 2, P("b.txt"))
        Assert.Equal({"k1|4|9|" & sRest}, R("b.txt"))
    End Sub

    <Fact>
    Public Sub RowsOfFile1AreKeptWhenTheirKeyIsInFile2()
        W("a.txt", "k|v", "x|1", "y|2", "z")
        W("b.txt", "key", "y", "k")
        ' Key column 0 in both files; only "y" is among file 2's lines, so with the header it is
        ' all that is copied, and the short row "z" is not.
        TextProcessing.CopyFileWhenColsMatch(P("a.txt"), P("b.txt"), 0, 0, P("m.txt"))
        Assert.Equal({"k|v", "y|2"}, R("m.txt"))
    End Sub

    <Fact>
    Public Sub RowsOfFile1ContainingAFile2KeyAreKeptAndTheRestSaved()
        W("a.txt", "k|v", "xyz|1", "abc|2", "y|3")
        W("b.txt", "y")
        ' A row goes to the first output when its key cell contains a file 2 key: "xyz" and "y"
        ' contain "y", and "abc" does not. With these flags only the first output gets the header.
        TextProcessing.CopyFile1WhenColsContainFile2(P("a.txt"), P("b.txt"), 0, 0, True, False, P("m.txt"), P("n.txt"))
        Assert.Equal({"k|v", "xyz|1", "y|3"}, R("m.txt"))
        Assert.Equal({"abc|2"}, R("n.txt"))
    End Sub

    <Fact>
    Public Sub RowsOfFile1AreKeptWhenTheirKeyIsNotInFile2IgnoringCase()
        W("a.txt", "k|v", "X|1", "y|2")
        W("b.txt", "x")
        ' "X" matches "x" ignoring case and is dropped. File 2 has no header here, and its single
        ' line is still read as a key.
        TextProcessing.CopyFileWhenColDoesntMatchFile2(P("a.txt"), P("b.txt"), 0, 0, True, P("m.txt"))
        Assert.Equal({"k|v", "y|2"}, R("m.txt"))
    End Sub

    <Fact>
    Public Sub TwoFilesAreJoinedOnTheirFirstColumnAndUnmatchedLinesListed()
        W("a.txt", "x|1", "y|2")
        W("b.txt", "y|b", "z|c")
        TextProcessing.Merge2TabSeparatedFiles(P("a.txt"), P("b.txt"), P("m.txt"))
        ' Lines are joined on the first column: y's rows sit side by side, x stands alone, and b's
        ' unmatched row follows after two blank lines with an empty leading cell. The Where drops
        ' lines that are a lone tab, so their number is left out of the check.
        Assert.Equal({"x|1", "y|2|y|b", "", "", "|z|c"}, R("m.txt").Where(Function(s) s <> "|").ToArray)
    End Sub

    <Fact>
    Public Sub TwoFilesAreJoinedLineByLineAskingWhenKeysDiffer()
        W("a.txt", "h1", "a", "b", "c")
        W("b.txt", "h2", "a", "x", "c")
        dlg.Texts.Enqueue("2") : dlg.Texts.Enqueue("1")
        TextProcessing.Match2FilesByColsWarn(P("a.txt"), 0, P("b.txt"), 0, P("m.txt"), frmSearch)
        Assert.Equal({"h1|h2", "a|a", "c|c"}, R("m.txt"))
    End Sub

    <Fact>
    Public Sub FilesAreMergedKeepingTheLargestValueOfEachKey()
        W("a.txt", "k|v", "x|1", "y|5")
        W("b.txt", "k|v", "x|3", "y|2")
        ' Key column 0 and value column 1. Each key keeps the row with its largest value across
        ' files, so x takes 3 from b and y takes 5 from a, under one header.
        TextProcessing.MergeTextFilesExceptColumnDuplicateSaveMaxM({P("a.txt"), P("b.txt")}, 0, 1, P("m.txt"), frmSearch)
        Assert.Equal({"k|v", "x|3", "y|5"}, R("m.txt"))
    End Sub

    <Fact>
    Public Sub FilesAreMergedDroppingRowsWhoseTwoColumnsRepeat()
        W("a.txt", "k|v", "x|1", "y|5")
        W("b.txt", "k|v", "x|1", "x|2")
        ' Element 0 of the file array is empty and 2 gives the file count, so the files sit at 1
        ' and 2. "x|1" in b repeats both columns and is dropped, while "x|2" stays. Row order is
        ' not fixed, so the check puts the header first and sorts the rest.
        TextProcessing.MergeTextFilesExceptTwoColumnsBothDuplicate({"", P("a.txt"), P("b.txt")}, 2, 0, 1, P("m.txt"), frmSearch)
        Assert.Equal({"k|v", "x|1", "x|2", "y|5"}, R("m.txt").OrderBy(Function(s) s <> "k|v").ThenBy(Function(s) s))
    End Sub

    <Fact>
    Public Sub TheFilesOfAFolderBecomeColumnsOfOneFile()
        W("c\a.txt", "1", "2")
        W("c\b.txt", "3")
        ' Folder listing order is not fixed, so both orders are accepted. The row count follows
        ' the first file: with b first, a's second line is not written, while with a first, b's
        ' missing second cell is empty.
        TextProcessing.ConvertFilesIntoSingleFileOfColumns(P("c"), P("m.txt"))
        If R("m.txt")(0) = "a|b" Then
            Assert.Equal({"a|b", "1|3", "2|"}, R("m.txt"))
        Else
            Assert.Equal({"b|a", "3|1"}, R("m.txt"))
        End If
    End Sub

    <Fact>
    Public Sub AColumnIsDeleted()
        W("a.txt", "a|b|c", "d", "e|f|g")
        ' Column 1 from 0 is removed; the short row "d" is dropped.
        TextProcessing.DeleteColumn(P("a.txt"), 1, P("b.txt"))
        Assert.Equal({"a|c", "e|g"}, R("b.txt"))
    End Sub

    <Fact>
    Public Sub IdentifiersAreReplacedByNumbersWithAKey()
        W("a.txt", "h|id", "1|ann", "2|bob", "3|ann", "4")
        ' Column 1 from 0 with a header. IDs are numbered by first appearance, so the repeat
        ' reuses 1; the short row "4" is dropped, and the key file lists number and ID without a
        ' header.
        TextProcessing.AnonymiseIdentifiersInColumn(P("a.txt"), 1, True, P("b.txt"), P("k.txt"))
        Assert.Equal({"h|id", "1|1", "2|2", "3|1"}, R("b.txt"))
        Assert.Equal({"1|ann", "2|bob"}, R("k.txt"))
    End Sub

    <Fact>
    Public Sub AColumnIsLowerCasedKeepingBlankLinesAndShortRows()
        W("a.txt", "a|B", "", "C")
        ' Column 2 from 1 is lower-cased. The blank line stays blank and the short row "C" is
        ' copied unchanged.
        TextProcessing.ConvertColumnCase(P("a.txt"), 2, True, P("b.txt"))
        Assert.Equal({"a|b", "", "C"}, R("b.txt"))
    End Sub

    <Fact>
    Public Sub ACellOfSeveralValuesBecomesARowForEachValue()
        W("a.txt", "h|k", "a|x;y|b", "c|z")
        ' The column is given as text and counts from 0. Each ";" value gets its own row with "t:"
        ' in front and the other cells repeated; the header is copied without the prefix.
        TextProcessing.SplitColNIntoRowsBySeparator(P("a.txt"), "1", ";", "t:", P("b.txt"))
        Assert.Equal({"h|k", "a|t:x|b", "a|t:y|b", "c|t:z"}, R("b.txt"))
    End Sub

    <Fact>
    Public Sub TextIsReplacedInAColumnIgnoringCase()
        W("a.txt", "h|t", "1|Big cat", "2|dog", "3")
        ' The nested folder is made from forward slashes so it works on any platform; making out\x
        ' also makes out.
        Directory.CreateDirectory(P("out\x").Replace("\", "/"))
        ' Column 1 from 0. "CAT|dog" splits into two search texts matched ignoring case, and a
        ' match replaces the whole cell with the text at the same place in "feline|canine", so
        ' "Big cat" becomes "feline". The output keeps the file name in the given folder, with the
        ' header and short row unchanged.
        TextProcessing.ReplaceTextInColNAllFiles(P("a.txt"), False, 1, "CAT|dog", "|", False, "feline|canine", True, P("out"), frmSearch)
        Assert.Equal({"h|t", "1|feline", "2|canine", "3"}, R("out\a.txt"))
        ' An empty search text with False replaces every data cell of the column with "none".
        TextProcessing.ReplaceTextInColNAllFiles(P("a.txt"), False, 1, "", "|", False, "none", False, P("out\x"), frmSearch)
        Assert.Equal({"h|t", "1|none", "2|none", "3"}, R("out\x\a.txt"))
    End Sub

    <Fact>
    Public Sub ColumnsWithGivenHeadersAreTakenFromManyFiles()
        W("a.txt", "x|y", "1|2", "3|4")
        W("b.txt", "y", "5")
        ' Header "y" is sought in each file and ".txt" is cut from names. Columns are named
        ' file_header, every line ends with a tab, and the shorter column is padded with an empty
        ' cell, as in "4||".
        TextProcessing.ExtractColsFomFileAllFilesInFolderToOneFile({P("a.txt"), P("b.txt")}, "y", ".txt", P("c.txt"), frmSearch)
        Assert.Equal({"a_y|b_y|", "2|5|", "4||"}, R("c.txt").Take(3))
        ' An empty file still gets its named column, with empty cells beside b's values.
        W("e.txt")
        TextProcessing.ExtractColsFomFileAllFilesInFolderToOneFile({P("e.txt"), P("b.txt")}, "y", ".txt", P("c.txt"), frmSearch)
        Assert.Equal({"e_y|b_y|", "|5|"}, R("c.txt").Take(2))
    End Sub

    <Fact>
    Public Sub ColumnsWithGivenHeadersAreNamedByFileNamesWithoutTheirExtension()
        W("a.txt", "x|y", "1|2")
        ' Headers are separated by ";". The text to remove is not in the name, yet the column
        ' names still lose the extension.
        TextProcessing.ExtractColsFomFileAllFilesInFolderToOneFile({P("a.txt")}, "x;y", "old ", P("c.txt"), frmSearch)
        Assert.Equal({"a_x|a_y|", "1|2|"}, R("c.txt").Take(2))
    End Sub

    <Fact>
    Public Sub ColumnsWithGivenHeadersAreTakenWithNoTextToRemoveFromFileNames()
        W("a.txt", "x|y", "1|2")
        ' An empty removal text still gives "a_y".
        TextProcessing.ExtractColsFomFileAllFilesInFolderToOneFile({P("a.txt")}, "y", "", P("c.txt"), frmSearch)
        Assert.Equal({"a_y|", "2|"}, R("c.txt").Take(2))
    End Sub

    <Fact>
    Public Sub RowsAreSortedWithinGroupsOfAConstantColumn()
        W("a.txt", "g|v", "1|5", "1|2", "2|9", "2|1", "x")
        ' Column 2 is sorted ascending within runs of equal column 1, both from 1. The short row
        ' "x" is dropped and the header kept.
        TextProcessing.SortFileOnColumnKeepingColConstant(P("a.txt"), 2, 1, True, True, P("b.txt"))
        Assert.Equal({"g|v", "1|2", "1|5", "2|1", "2|9"}, R("b.txt"))
    End Sub

    <Fact>
    Public Sub QueriesAreCopiedForEachNumberOfARange()
        W("a.txt", "site:X a", "", "b X")
        ' Each "X" becomes "p£" with "£" replaced by the number. The whole file is written once
        ' for 1 and again for 2, and the blank line is dropped.
        TextProcessing.DuplicateQueriesInRange(P("a.txt"), "X", "p£", 1, 2, P("b.txt"))
        Assert.Equal({"site:p1 a", "b p1", "site:p2 a", "b p2"}, R("b.txt"))
    End Sub

    <Fact>
    Public Sub TheFirstWordsOfEachFileAreListedAsPhrases()
        W("w\a.txt", "One, two.", "three (four)")
        W("w\b.txt", "too short")
        ' The first 3 words are taken across line breaks with punctuation stripped and written as
        ' one quoted phrase; b holds only two words and gives no line.
        TextProcessing.SaveFirstNWordsOfEachFileInFolder(P("w"), 3, P("f.txt"))
        Assert.Equal({"""One two three"""}, R("f.txt"))
    End Sub

    <Fact>
    Public Sub TagsBecomeCountsInAnIdByTagTable()
        W("a.txt", "id|tags", "p1|red|blue|red ", "p2|blue", "")
        ' Cells after the ID are tags, trimmed so "red " counts as red, giving p1 red twice and
        ' blue once. Tag columns follow first appearance, missing tags are 0, and the blank line
        ' is not counted.
        Assert.Equal("2 lines containing 2 different names/tags", TextProcessing.s_MakeVariableNameFromTags(P("a.txt"), P("b.txt")))
        Assert.Equal({"ID|red|blue", "p1|2|1", "p2|0|1"}, R("b.txt"))
    End Sub

    <Fact>
    Public Sub AColumnIsEscapedForJson()
        W("a.txt", "1|say ""hi"" \n now|x", "2")
        ' Column 1 from 0. Double quotes become single, and the backslash-n already in the text is
        ' left as it is. The short row "2" is not written, while the later cell x is kept.
        TextProcessing.ConvertColToJsonCompatibleText(P("a.txt"), 1, P("b.txt"))
        Assert.Equal({"1|say 'hi' \n now|x"}, R("b.txt"))
    End Sub

    <Fact>
    Public Sub LinesRepeatedThroughAPdfTextAreRemovedInPlace()
        W("p\a.txt", "Journal header", "first text", "Journal header", "second text", "Journal header", "x")
        dlg.Replies.Enqueue("Yes")
        ' The line recurring 3 times is removed and single lines stay; the file is rewritten in
        ' place after the Yes reply, and blank lines are filtered out of the check.
        TextProcessing.CleanConvertedPdfTextFilesFromHeaders(P("p"), 3, 5, frmSearch)
        Assert.Equal({"first text", "second text", "x"}, R("p\a.txt").Where(Function(s) s <> ""))
    End Sub

    <Fact>
    Public Sub GenderIsInferredFromFirstNamesFetchedWhenMissing()
        ' The name store sits under the folder named by PELNEREL_WEB_ROOT as a tab-separated list
        ' of names and genders. The two listed first names are found; "Xyz" is not, and "J" is
        ' only an initial, so both become U.
        Dim sStore As String = Environment.GetEnvironmentVariable("PELNEREL_WEB_ROOT") & "/firstnames.example"
        Directory.CreateDirectory(sStore)
        File.WriteAllLines(sStore & "/names.tsv", {"John" & vbTab & "M", "Mary" & vbTab & "F"})
        W("g\a.txt", "name", "John Smith", "Mary Jones", "Xyz Abc", "J Bloggs")
        dlg.Replies.Enqueue("Yes")
        ' Column 0 with a header; the output adds a Gender column in front. The final True lets
        ' names missing from the lists be looked up in the store, and the male name found is saved
        ' to the male list.
        TextProcessing.InferGenderFromNamesAllFiles(P("g"), "*.txt", 0, False, P("male.lst"), P("female.lst"), True)
        Assert.Equal({"Gender|name", "M|John Smith", "F|Mary Jones", "U|Xyz Abc", "U|J Bloggs"}, R("g\a_genders.txt"))
        Assert.Equal({"John"}, R("male.lst"))
    End Sub

    <Fact>
    Public Sub LlmReportsWithNoScoreAreConfirmedInTheWideInputBox()
        W("REF run\b_record.txt", "p1|The paper has no clear score at all.")
        dlg.Texts.Enqueue("2")
        ' The report has no score, so the job asks for one, and the queued "2" is written as 2.000
        ' in the file named by adding "_scores".
        TextProcessing.ChatGPTExtractRefScoresFromAllReports(P("REF run"), TextProcessing.i_ChatGptReportFormat(P("REF run")), False, frmSearch)
        Assert.Equal("p1|2.000", R("REF run\b_record_scores.txt")(1))
    End Sub

    <Fact>
    Public Sub LlmReportsAlreadyScoredAreSkippedOnARerun()
        W("REF run\b_record.txt", "p1|The paper has no clear score at all.")
        dlg.Texts.Enqueue("2")
        TextProcessing.ChatGPTExtractRefScoresFromAllReports(P("REF run"), TextProcessing.i_ChatGptReportFormat(P("REF run")), False, frmSearch)
        ' No answer is queued for the second run; the score stays 2.000 because reports already
        ' scored are skipped.
        TextProcessing.ChatGPTExtractRefScoresFromAllReports(P("REF run"), TextProcessing.i_ChatGptReportFormat(P("REF run")), False, frmSearch)
        Assert.Equal("p1|2.000", R("REF run\b_record_scores.txt")(1))
    End Sub

    <Fact>
    Public Sub LlmReportsAreListedByArticle()
        W("r\b_record.txt", "{""id"": ""x"", ""custom_id"": ""A1"", ""body"": {""choices"": [{""message"": {""role"": ""assistant"", ""content"": ""Great paper"", ""refusal"": null}}]}}")
        ' Each JSON line is filed under its custom_id, and the file holds the assistant message
        ' content.
        TextProcessing.ChatGPTListReportsByArticle(P("r"), frmSearch)
        Assert.Equal({"Great paper"}, R("r\A1.txt"))
    End Sub

    <Fact>
    Public Sub ReviewJsonIsSummarisedInAReviewRecord()
        W("v\x\reviews_raw\12.json", "{""id"": ""12"", ""pad"": 0, ""abstract"": ""We show x"", ""title"": ""a study of x"", ""reviews"": [{""RECOMMENDATION"": ""4"", ""comments"": ""ok""}, {""RECOMMENDATION"": ""2"", ""comments"": ""no""}], ""SCORE"": 3, ""end"": 1}")
        ' The record row gives score 3, the recommendations joined as "4,2", the title in title
        ' case and the abstract as written; its first cell is not checked.
        TextProcessing.ConvertJsonArticlesToPlainTextAndSubfolders(P("v"), frmSearch)
        Assert.Equal("ArticleFileNumber|Score|Recommendations|Title|Abstract", R("v\Review record.txt")(0))
        Assert.EndsWith("|3|4,2|A Study Of X|We show x", R("v\Review record.txt")(1))
    End Sub

    <Fact>
    Public Sub DataIsAddedToTheGivenLinesOfFiles()
        Dim sTarget As String = W("t.txt", "head", "one", "two")
        W("d.txt", "info|x|file|line", "A|B|" & sTarget & "|3")
        Dim sDataLine(3), sFileName(3) As String, sDummy As String = "", sHeader As String = ""
        Dim iFileLine(3), iCount As Integer
        Dim bUsed(3) As Boolean
        modBasicFileOperations.ReadFileWithDataFilenamesAndLines(P("d.txt"), sDataLine, sFileName, iFileLine, iCount, sDummy, sHeader)
        TextProcessing.AnnotateSpecifiedLinesOfFilesWithData(sTarget, sDummy, sHeader, sDataLine, sFileName, iFileLine, iCount, bUsed, P("o.txt"))
        ' Target lines with no data get one empty cell per data column, four here.
        Assert.Equal({"info|x|file|line|head", "||||one", "A|B|" & sTarget & "|3|two"}, R("o.txt"))
        Assert.True(bUsed(1))
    End Sub

    <Fact>
    Public Sub ApaReferencesAreConvertedLineByLineDroppingBlankLines()
        W("a.txt", "Smith, J. (2020). A title. Journal of Things, 12(3), 45-67.", "", "Jones, K. (2019). Another. Review, 1, 2-3.")
        TextProcessing.ApaToOtherFormat(P("a.txt"), P("b.txt"), "Emerald")
        Assert.Equal(2, R("b.txt").Length)
        Assert.Contains("Smith", R("b.txt")(0))
        TextProcessing.ApaToOtherFormat(P("a.txt"), P("c.txt"), "unknown style")
        Assert.Empty(R("c.txt"))
    End Sub

    <Fact>
    Public Sub ScopusJournalNamesGetTheJournalListInformation()
        W("list.txt", "Journal|Rank", """Nature""|A", "Cell|B")
        Dim sScopus As String = W("s.txt", "title|source", "t1|nature ", "t2|Unknown", "t3")
        ' Quotes are stripped from list names, and Scopus names match ignoring case and trailing
        ' spaces, so "nature " takes rank A. An unknown name gets an empty cell, the short row
        ' "t3" is dropped, and the output adds "_jInfo".
        TextProcessing.MatchJournalNmesInScopusListsWithJournalLists(P("list.txt"), {sScopus}, 1)
        Assert.Equal({"title|source|Rank", "t1|nature |A", "t2|Unknown|"}, R("s_jInfo.txt"))
    End Sub

    <Fact>
    Public Sub JsonlRecordsWhoseIdsAreListedAreCopied()
        W("j.txt", "12 abstract|{""a"": 1}", "13|{""a"": 2}", "no tab", "14|{""a"": 3}")
        W("ids.txt", "id", "12", "14")
        ' A record's ID is the number starting its first cell, so "12 abstract" matches 12. The
        ' line with no tab is skipped, and 2 records are returned.
        Assert.Equal(2, TextProcessing.i_ExtractSampleOfRecordsFromJsonFileByFilenumber(P("j.txt"), P("ids.txt"), P("s.txt")))
        Assert.Equal({"12 abstract|{""a"": 1}", "14|{""a"": 3}"}, R("s.txt"))
    End Sub

    <Fact>
    Public Sub CitationImpactOfPhrasesIsWrittenForEachFileAndPhrase()
        W("c.txt", "title|cites", "Deep learning now|9", "Deep learning again|3", "Other work|0")
        ' Titles are in column 0 and citations in column 1; 2 titles contain "learning". The info
        ' line gives the mean of ln(1 + citations) over all 3 articles: (ln 10 + ln 4 + ln 1) / 3,
        ' about 1.230.
        TextProcessing.CalculateAverageCitationImpactOfPhrases({P("c.txt")}, {"learning"}, {0}, {""}, 1, P("i.txt"))
        Assert.Equal("File|Phrase|Articles|MeanLogTransformedNormalised|SDLogTransformedNormalised|Lower95|Upper95|ErrorBar95", R("i.txt")(0))
        Assert.StartsWith(P("c.txt") & "|learning|2|", R("i.txt")(1))
        Assert.Equal({"File|Articles|Logmean", P("c.txt") & "|3|" & Format((Math.Log(10) + Math.Log(4)) / 3, "0.000")}, R("i_info.txt"))
    End Sub

    '''<summary>A REF results row: UoA in column 30, institution in column 33, score in column 76.</summary>
    Private Shared Function RefRow(ByVal sUoa As String, ByVal sInstitution As String, ByVal sScore As String) As String
        ' Indexes 0 to 76 make 77 cells; unset ones join as empty, so only the three set cells
        ' have text.
        Dim sCells(76) As String
        sCells(30) = sUoa : sCells(33) = sInstitution : sCells(76) = sScore
        Return String.Join("|", sCells)
    End Function

    <Fact>
    Public Sub InstitutionMeanScoresAreCorrelatedPerUoA()
        W("r.txt", "header", RefRow("1", "A", "4"), RefRow("1", "A", "2"), RefRow("1", "B", "1"), RefRow("2", "A", "3"), "short|row")
        ' In UoA 1, A has 4 and 2, a mean of 3.000000 over 2 articles, and B has 1. UoA 2's row
        ' and the short row stay out of UoA 1's file, which is named by adding "_UoA_1".
        TextProcessing.CalculateInstitutionalAverageScoresByUoA(P("r.txt"), P("c.txt"))
        Assert.StartsWith("1|2|3|", R("c.txt")(1))
        Assert.Equal({"Institution|Articles|Average Score", "A|2|3.000000", "B|1|1.000000"}, R("c_UoA_1.txt"))
    End Sub

    <Fact>
    Public Sub WordsWithRepeatedLettersAreGroupedUnderTheirShortForm()
        W("w.txt", "word|freq", "cool|5", "coool|2", "cooool|1", "dog|3")
        W("spell.txt", "cool", "dog")
        ' Word column 0, frequency column 1, header True. "coool" and "cooool" shrink to "cool",
        ' which is in the spelling list, and gather under it; dog has no repeats, so the output
        ' holds the header and one group row.
        TextProcessing.AnalyseLetterRepetitionInWords(P("w.txt"), True, 0, 1, P("spell.txt"), P("s.txt"))
        Assert.Equal(2, R("s.txt").Length)
        Assert.StartsWith("cool|cool|", R("s.txt")(1))
    End Sub

    <Fact>
    Public Sub AWordWithAShortFormOfItsOwnIsNotGroupedWithTheNext()
        W("w.txt", "word|freq", "ant|4", "cool|5", "coool|2")
        W("spell.txt", "ant", "cool")
        ' ant is a word of its own and is not joined to the cool group after it; that group totals
        ' 5 + 2 = 7.
        TextProcessing.AnalyseLetterRepetitionInWords(P("w.txt"), True, 0, 1, P("spell.txt"), P("s.txt"))
        Assert.Equal(2, R("s.txt").Length)
        Assert.StartsWith("cool|cool|5|7|", R("s.txt")(1))
    End Sub

    '''<summary>A rutra row: ID from the eleventh character of column 0, title 1, abstract 11, score 76.</summary>
    Private Shared Function RutraRow(ByVal sID As String, ByVal sTitle As String, ByVal sAbstract As String, ByVal sScore As String) As String
        Dim sCells(76) As String
        ' The prefix is 10 characters, so the ID starts at index 10, the eleventh character.
        sCells(0) = "2-s2.0-000" & sID : sCells(1) = sTitle : sCells(11) = sAbstract : sCells(76) = sScore
        Return String.Join("|", sCells)
    End Function

    <Fact>
    Public Sub ScopusResultsOfAUoAYearBecomeTitleAndAbstractTexts()
        ' File names give the UoA and the year: 12 and 2017 are used, and the 2013 file is left
        ' out. The row with an empty title gets no text file and an empty Filename in "ai
        ' index.txt", and the short row is skipped.
        W("s\r-12-2017-x_ScopusResults.txt", "header", RutraRow("85001", "A title", "An abstract.", "3"), RutraRow("85002", "", "No title", "2"), "short|row")
        W("s\r-12-2013-x_ScopusResults.txt", "header", RutraRow("85003", "Old", "Too early", "1"))
        TextProcessing.ConvertRutraToTitleAbstractInputs(P("s"), P("t"), frmSearch)
        Assert.Equal({"A title", "Abstract", "An abstract."}, R("t\12\85001.txt"))
        Assert.Equal({"Scopus_ID|Filename|Score", "85001|" & P("t\12\85001.txt") & "|3", "85002||2"}, R("s\ai index.txt"))
        ' A folder is made for every UoA from 1 to 34, whether or not it has data.
        Assert.Equal(34, Directory.GetDirectories(P("t")).Length)
    End Sub

    <Fact>
    Public Sub PaperTextsGetTitleOnlyAndAbstractOnlyVersions()
        W("p\a.txt", "A  title", "Abstract", "First.Second 2.5 at www.x.org", "", "Body")
        TextProcessing.MakeTitleOnlyAndAbstractOnlyVersionsOfPapers(P("p"), True, frmSearch)
        Assert.Equal({"A title"}, R("p\title\a.txt"))
        Assert.Equal({"A title", "Abstract", "First. Second 2.5 at www.x.org"}, R("p\abstract\a.txt"))
        Assert.Equal({"A title", "Abstract", "First. Second 2.5 at www.x.org", "Body"}, R("p\truncatedCleaned\a.txt"))
    End Sub

    <Fact>
    Public Sub TheTextProcessorPutsEachSentenceOnItsOwnLine()
        Using frmProcessor As New frmTextProcessor
            frmProcessor.Show()
            ' "Fig." is expanded, "e.g." gains a comma and does not end a sentence, and "?" ends
            ' one; the form title then reports the copy.
            frmProcessor.txtIn.Text = "See Fig. 2 here. Why? Because e.g. this."
            frmProcessor.cmdConvert.PerformClick()
            Assert.Equal("See Figure 2 here." & vbCrLf & "Why?" & vbCrLf & "Because e.g., this.", frmProcessor.txtOut.Text)
            Assert.Equal("Copied to clipboard", frmProcessor.Text)
        End Using
    End Sub

    <Fact>
    Public Sub ColumnTextBecomesANetworkFromTheDialog()
        W("n.txt", "from|to", "a|b", "a|c", "b|c", "c|x")
        Using frmConvert As New ConvertTextToNetwork
            frmConvert.Show()
            ' Mono's file dialogs stop answering when the folder they showed last is gone.
            frmConvert.ofdOpenFileDialog.InitialDirectory = sDir.Replace("\", "/")
            frmConvert.sfdSaveFileDialog.InitialDirectory = sDir.Replace("\", "/")
            ' The input file name is queued first and the save name second, both in forward-slash
            ' form.
            dlg.FileNames.Enqueue(P("n.txt").Replace("\", "/")) : dlg.FileNames.Enqueue(P("n.net").Replace("\", "/"))
            frmConvert.cmdMakeNetwork.PerformClick()
        End Using
        Assert.Equal("Finished!", dlg.Messages.Last)
        ' Vertices are numbered in first-seen order across both columns: four names from four
        ' rows.
        Assert.Equal({"*Vertices 4", " 1 ""a"" ellipse ic red", " 2 ""b"" ellipse ic red", " 3 ""c"" ellipse ic red", " 4 ""x"" ellipse ic red", "*Arcs"}, R("n.net").Take(6))
    End Sub

    <Fact>
    Public Sub ValueFrequenciesAreAddedUpOverTheFilesOfAFolder()
        W("f\a.txt", "x|1", "y|2", "", "z")
        W("f\b.txt", "x|3")
        ' Column 1 counts from 1, and each line adds 1 to its value, so x counts once in a and
        ' once in b. The blank line adds nothing and "z" alone still counts.
        TextProcessing.CountFrequencyOfTextsInColumnNForAllFilesInFolder(P("f"), 1, "*.txt", P("c.txt"), frmSearch)
        Assert.Equal({"Text|Frequency", "x|2", "y|1", "z|1"}, R("c.txt").OrderBy(Function(s) s <> "Text|Frequency").ThenBy(Function(s) s))
    End Sub

    <Fact>
    Public Sub WholeNumberColumnTotalsRoundEachCell()
        W("a.txt", "n|v", "a|1.6", "b|", "c", "d|2")
        Dim iTotal, iValid, iNonNull, iLines As Integer
        ' 1.6 rounds to 2, so the total is 2 + 2 = 4; the valid, non-null and line counts are as
        ' in the double job.
        TextProcessing.SumIntegerColumnOfFile(P("a.txt"), 2, True, iTotal, iValid, iNonNull, iLines)
        Assert.Equal({4, 3, 2, 4}, {iTotal, iValid, iNonNull, iLines})
    End Sub

    <Fact>
    Public Sub TotalsOfSeveralColumnsAreWrittenAsARowWithGoodAndBadRows()
        W("a.txt", "h|x|y", "a|1|2", "b|3", "", "c|x|4")
        Using swOut As New StreamWriter(P("s.txt"))
            ' Columns are passed tab-separated and count from 1. x sums 1 + 3 and y 2 + 4, the "x"
            ' cell not being a number; the three counts after the sums come from data rows a, b
            ' and c.
            TextProcessing.WriteSumColumnsOfFile(P("a.txt"), "2" & vbTab & "3", True, swOut)
        End Using
        Assert.Equal({P("a.txt") & "|4|6|2|1|3"}, R("s.txt"))
    End Sub

    <Fact>
    Public Sub EachRowGetsTheSumOfItsPositiveValues()
        W("a.txt", "h|x|y", "a|1|-2", "", "b|3|4")
        ' Negative values are left out, so row a sums to 1 rather than -1. The blank line is
        ' skipped, and the header line names the columns as given.
        Assert.Equal("2 lines saved out of 2", TextProcessing.s_SumSpecifiedColsInFile(P("a.txt"), "2 3", True, P("s.txt")))
        Assert.Equal({"Sum Of cols: 2 3", "1", "7"}, R("s.txt"))
    End Sub

    <Fact>
    Public Sub ARowSumCountsMissingColumnsAsZero()
        W("a.txt", "h|x|y", "a|5", "b|3|4")
        ' The missing third cell counts as 0, giving 5.
        Assert.Equal("2 lines saved out of 2", TextProcessing.s_SumSpecifiedColsInFile(P("a.txt"), "2 3", False, P("s.txt")))
        Assert.Equal({"Sum Of cols: 2 3", "5", "7"}, R("s.txt"))
    End Sub

    <Fact>
    Public Sub RowSumColumnsMayBeSeparatedByTwoSpaces()
        W("a.txt", "h|x|y", "a|1|2")
        ' Two spaces between the numbers still select columns 2 and 3, and the header keeps the
        ' text unchanged.
        Assert.Equal("1 lines saved out of 1", TextProcessing.s_SumSpecifiedColsInFile(P("a.txt"), "2  3", False, P("s.txt")))
        Assert.Equal({"Sum Of cols: 2  3", "3"}, R("s.txt"))
    End Sub

    <Fact>
    Public Sub TwoColumnsAreSubtractedFromAMainColumnInEachBlock()
        W("a.txt", "m|s1|s2", "10|3|x", "|1|1", "-1|0|0")
        ' Main column 1 and columns 2 and 3 count from 1: 10 - 3 gives 7, with "x" taking nothing
        ' off. An empty main cell and a main cell of -1 both give an empty result, and every line
        ' gets the new column plus a trailing tab.
        TextProcessing.SubtractCols(P("a.txt"), 1, {2, 3}, 3, P("d.txt"))
        Assert.Equal({"m|s1|s2|m_sub|", "10|3|x|7|", "|1|1||", "-1|0|0||"}, R("d.txt"))
    End Sub

    <Fact>
    Public Sub CharacterCountsOfAColumnAreTabulated()
        W("a.txt", "url", "a.b.c", "a.b", "x.y", "z")
        ' Column 0: "." is counted in each cell, so two cells have 1, one has 2 and "z" has 0. The
        ' commonest count comes first, and the order of the ties is not fixed.
        TextProcessing.CountCharsInColNAllfiles({P("a.txt")}, 0, ".", frmSearch)
        Assert.Equal({"url|Char.Freq", "1|2"}, R("aChar.Count.txt").Take(2))
        Assert.Equal({"0|1", "2|1"}, R("aChar.Count.txt").Skip(2).OrderBy(Function(s) s))
    End Sub

    <Fact>
    Public Sub ANumberIsCorrelatedWithTextLengthForEachGroup()
        W("a.txt", "n|text|g", "1|a|x", "2|abc|x", "3|abcdef|x", "5|ab|y", "1|abcd|y")
        ' Number 0, text 1, group 2, all from 0. For x, numbers 1, 2, 3 against lengths 1, 3, 6
        ' give means 2.0000 and 3.3333 and a Pearson r starting 0.9. For y, 5 and 1 against
        ' lengths 2 and 4 give means 3 and 3 and r = -1.
        TextProcessing.CorrelateColNwithLengthMbyColP(P("a.txt"), 0, 1, False, 2, P("c.txt"))
        Assert.Equal("Text|SampleSize|mean1|mean2|Pearson|Spearman", R("c.txt")(0))
        Assert.StartsWith("x|3|2.0000|3.3333|0.9", R("c.txt")(1))
        Assert.StartsWith("y|2|3.0000|3.0000|-1.0000", R("c.txt")(2))
    End Sub

    <Fact>
    Public Sub RandomLinesAreTakenForEachValueWithEnoughLines()
        W("a.txt", "k|n", "x|1", "x|2", "x|3", "y|4", "z|5", "z|6")
        ' A column 0 value is used only when it has at least 2 lines: x gives 2 of its 3, z both
        ' of its 2, and y none, so 1 + 2 + 2 = 5 lines.
        TextProcessing.RandomlyCopyNLinesFromColumns(P("a.txt"), 0, 2, P("s.txt"), frmSearch)
        Assert.Equal("k|n", R("s.txt")(0))
        Assert.Equal(2, R("s.txt").Count(Function(s) s.StartsWith("x|")))
        Assert.Equal({"z|5", "z|6"}, R("s.txt").Where(Function(s) s.StartsWith("z|")).OrderBy(Function(s) s))
        Assert.Equal(5, R("s.txt").Length)
    End Sub

    <Fact>
    Public Sub AFileIsSplitIntoNRandomPartsLeavingOutTheHeader()
        W("a.txt", "h", "1", "", "2", "3")
        ' The blank line and the header are left out of both parts, which are named by adding
        ' _out1 and _out2.
        TextProcessing.SplitFileInNRandomly(P("a.txt"), True, 2)
        Assert.Equal({"1", "2", "3"}, R("a_out1.txt").Concat(R("a_out2.txt")).OrderBy(Function(s) s))
    End Sub

    <Fact>
    Public Sub EachFileOfAFolderIsSplitInTwoRandomly()
        W("r\a.txt", "h", "1", "2", "3")
        ' The file path stands for its folder. Each file gets two halves named by adding "a" and
        ' "b", and new files are not split again, so there is no aaa.txt. The header may appear in
        ' the halves and is filtered out before the check.
        TextProcessing.SplitAllFilesInFolderInTwoRandomly(P("r\a.txt"), True, 1)
        Assert.Equal({"1", "2", "3"}, R("r\aa.txt").Concat(R("r\ab.txt")).Where(Function(s) s <> "h").OrderBy(Function(s) s))
        Assert.False(File.Exists(P("r\aaa.txt")))
    End Sub

    <Fact>
    Public Sub ARandomSplitInTwoGivesEachFileHalfTheLines()
        W("a.txt", "h", "1", "2")
        W("b.txt", "1", "2")
        ' Each of 30 rounds puts exactly one of the two data lines in the first output, both with
        ' a header line and without one.
        For i As Integer = 1 To 30
            TextProcessing.s_SplitFileInTwoRandomly(P("a.txt"), True, P("x.txt"), P("y.txt"))
            Assert.Equal(1, R("x.txt").Length)
            Assert.Equal({"1", "2"}, R("x.txt").Concat(R("y.txt")).OrderBy(Function(s) s))
            TextProcessing.s_SplitFileInTwoRandomly(P("b.txt"), False, P("x.txt"), P("y.txt"))
            Assert.Equal(1, R("x.txt").Length)
        Next
    End Sub

    <Fact>
    Public Sub RowsAreKeptWhenSomeColumnsAddUpToAMinimum()
        W("a.txt", "h|x|y", "a|1|2", "b|0|1", "c|5", "d|x|3")
        ' Columns 1 and 2 from 0 must add up to at least 3: a gives 3, b gives 1, and d gives 3
        ' with "x" read as 0. The short row "c" is dropped although its 5 alone would pass.
        TextProcessing.CopyLinesOfFileWhenColumnSumExceedsMinimum(P("a.txt"), 1, 2, 3, P("b.txt"))
        Assert.Equal({"h|x|y", "a|1|2", "d|x|3"}, R("b.txt"))
    End Sub

    <Fact>
    Public Sub RowsAreKeptByTheLengthOfAColumn()
        W("a.txt", "h|t", "a|long text", "b|ab", "c")
        ' Column 1 from 0 with at least 3 characters. True keeps the longer cells and False the
        ' shorter ones; the short row "c" reaches neither file.
        TextProcessing.CopyLinesOfFileWhenColNHasAtLeastMChars(P("a.txt"), 1, 3, True, P("l.txt"))
        TextProcessing.CopyLinesOfFileWhenColNHasAtLeastMChars(P("a.txt"), 1, 3, False, P("s.txt"))
        Assert.Equal({"h|t", "a|long text"}, R("l.txt"))
        Assert.Equal({"h|t", "b|ab"}, R("s.txt"))
    End Sub

    <Fact>
    Public Sub RowsAreKeptUnlessAColumnHoldsTheEmptyValue()
        W("a.txt", "h|v", "a|-", "b|1", "", "c")
        ' "-" marks an empty cell in column 1 from 0, and the blank line and short row are
        ' dropped. The message counts the header and b as saved out of the 4 non-blank lines.
        Assert.Equal("2 lines saved out Of 4", TextProcessing.s_CopyLinesWhenColNotNull(P("a.txt"), 1, "-", P("b.txt")))
        Assert.Equal({"h|v", "b|1"}, R("b.txt"))
    End Sub

    <Fact>
    Public Sub RowsOfSeveralFilesAreKeptWhenFrequentAndMatching()
        W("a.txt", "t|f", "Big cat|5", "cat|1", "dog|9")
        W("b.txt", "t|f", "wildcat|3", "x")
        ' Text column 0 must contain "cat" and frequency column 1 must be at least 2: "Big cat"
        ' (5) and "wildcat" (3) pass, "cat" (1) fails. The header is written once, and 2 of the 5
        ' data lines over both files is 40.00%.
        TextProcessing.CopyFileWhenColFreqHighEnough({P("a.txt"), P("b.txt")}, 0, "cat", 1, 2, True, P("m.txt"))
        Assert.Equal({"t|f", "Big cat|5", "wildcat|3"}, R("m.txt"))
        Assert.Equal("2 copied out of 5 lines, which is 40.00%", dlg.Messages.Single)
    End Sub

    <Fact>
    Public Sub File1IsSplitByWhetherAnyKeyOfACellIsInFile2()
        W("a.txt", "k|v", "p; q|1", "r|2", " q |3", "|4")
        W("b.txt", "key", "q", "")
        ' Cells are split on ";" and trimmed, so "p; q" and " q " match "q"; the empty cell of
        ' "|4" does not match file 2's blank line.
        TextProcessing.SplitFileWhenColsMatch(P("a.txt"), P("b.txt"), 0, 0, ";", True, True, P("m.txt"), P("n.txt"))
        Assert.Equal({"k|v", "p; q|1", " q |3"}, R("m.txt"))
        Assert.Equal({"k|v", "r|2", "|4"}, R("n.txt"))
    End Sub

    <Fact>
    Public Sub FilesAreMergedOnAKeyKeepingAllTheirColumns()
        W("a.txt", "k|v", "x|1", "y|2")
        W("b.txt", "k|w", "y|3", "z|4")
        ' Key column 0. A File row puts each file's name over its columns and a Match row repeats
        ' the headers; each key gets one row, with empty cells for files lacking it.
        TextProcessing.MergeTextFileMatchColSaveAllCols({P("a.txt"), P("b.txt")}, 0, P("m.txt"))
        Assert.Equal({"File|a|a|b|b", "Match|k|v|k|w", "x|x|1||", "y|y|2|y|3", "z|||z|4"}, R("m.txt"))
    End Sub

    <Fact>
    Public Sub FilesAreMergedDroppingRowsWhoseThreeColumnsRepeat()
        W("a.txt", "a|b|c|1", "a|b|d|2")
        W("b.txt", "a|b|c|3", "short")
        ' Files sit at array positions 1 and 2. "a|b|c|3" repeats the first three columns of a row
        ' in a and is dropped, and "short" is dropped too.
        TextProcessing.MergeTextFilesExceptThreeColumnsAllDuplicate({"", P("a.txt"), P("b.txt")}, 2, 0, 1, 2, P("m.txt"), frmSearch)
        Assert.Equal({"a|b|c|1", "a|b|d|2"}, R("m.txt"))
    End Sub

    <Fact>
    Public Sub FilesOfTwoFoldersArePastedSideBySideByNameStart()
        W("f1\ab1.txt", "h1", "x", "y")
        W("f2\ab-other.txt", "head", "1", "2")
        Directory.CreateDirectory(P("out"))
        ' The first 2 characters of a name pick its partner, so ab1.txt pairs with ab-other.txt.
        ' Lines are joined side by side into the output folder, passed with a trailing backslash,
        ' under the name plus "_plus".
        TextProcessing.MergeAllFilesInFolder1WithFilesInFolder2LineByLine(P("f1"), 2, P("f2"), True, P("out") & "\", frmSearch)
        Assert.Equal({"h1|head", "x|1", "y|2"}, R("out\ab1_plus.txt"))
    End Sub

    <Fact>
    Public Sub AColumnIsBlankedKeepingTheHeader()
        W("a.txt", "h|v|w", "a|1|2", "", "b")
        ' Column 1 from 0 is emptied everywhere but the header; the blank line and the short row
        ' "b" are dropped.
        TextProcessing.BlankAllEntriesInColumn(P("a.txt"), 1, True, P("b.txt"))
        Assert.Equal({"h|v|w", "a||2"}, R("b.txt"))
    End Sub

    <Fact>
    Public Sub OnlyTheFirstTwoColumnsAreKept()
        W("a.txt", "a|b|c", "d", "", "e|f")
        ' The third column is cut; the one-cell row and the blank line are dropped.
        TextProcessing.ExtractFirst2ColsOfText(P("a.txt"), P("b.txt"))
        Assert.Equal({"a|b", "e|f"}, R("b.txt"))
    End Sub

    <Fact>
    Public Sub TextIsAddedToTheStartsAndEndsOfLines()
        W("a.txt", "a", "", "b")
        ' The prefix job drops the blank line, while the suffix job keeps it as ";" and returns 3
        ' lines.
        TextProcessing.CopyFileAddTextToLineStarts(P("a.txt"), "x:", P("s.txt"))
        Assert.Equal({"x:a", "x:b"}, R("s.txt"))
        Assert.Equal(3, TextProcessing.i_AddStringToLineEnds(P("a.txt"), ";", P("e.txt")))
        Assert.Equal({"a;", ";", "b;"}, R("e.txt"))
    End Sub

    <Fact>
    Public Sub TextsInAColumnAreReplacedFromALookupFile()
        W("a.txt", "h|t", "1|<italic>Cat</italic>", "2|""dog""", "3|emu", "4")
        W("l.txt", "find|replace", "cat|feline")
        Directory.CreateDirectory(P("out"))
        Dim iChecks, iChanges As Integer
        ' Lookup columns 0 and 1. Markup is stripped and case ignored, so the first cell becomes
        ' "feline"; the quote character passed is removed, so the quoted dog becomes plain dog. 3
        ' data rows are checked and 2 changed, and the short row "4" is copied as it is.
        TextProcessing.ReplaceTextInColNAllFilesWithFileLookup(P("a.txt"), False, 1, P("l.txt"), 0, 1, True, True, """", iChecks, iChanges, P("out"))
        Assert.Equal({"h|t", "1|feline", "2|dog", "3|emu", "4"}, R("out\a.txt"))
        Assert.Equal({3, 2}, {iChecks, iChanges})
    End Sub

    <Fact>
    Public Sub RowsWithoutTheColumnAreKeptWhenReplacingFromALookupFile()
        W("a.txt", "h|t", "1", "2|cat")
        W("l.txt", "find|replace", "cat|feline")
        Directory.CreateDirectory(P("out"))
        Dim iChecks, iChanges As Integer
        ' With both flags False, the short row still goes through unchanged.
        TextProcessing.ReplaceTextInColNAllFilesWithFileLookup(P("a.txt"), False, 1, P("l.txt"), 0, 1, False, False, """", iChecks, iChanges, P("out"))
        Assert.Equal({"h|t", "1", "2|feline"}, R("out\a.txt"))
    End Sub

    <Fact>
    Public Sub TextsAreReplacedFromTheChosenColumnsOfALookupFileWithNoCharacterToRemove()
        W("a.txt", "h|t", "1|cat", "2|dog")
        W("l.txt", "find|replace", "cat|feline")
        Directory.CreateDirectory(P("out"))
        Dim iChecks, iChanges As Integer
        ' With no character to remove, 2 cells are checked and 1 changed.
        TextProcessing.ReplaceTextInColNAllFilesWithFileLookup(P("a.txt"), False, 1, P("l.txt"), 0, 1, False, False, "", iChecks, iChanges, P("out"))
        Assert.Equal({"h|t", "1|feline", "2|dog"}, R("out\a.txt"))
        Assert.Equal({2, 1}, {iChecks, iChanges})
        ' The find and replace columns are the ones chosen, here 2 and 1.
        W("l2.txt", "id|replace|find", "1|feline|cat")
        Directory.CreateDirectory(P("out2"))
        TextProcessing.ReplaceTextInColNAllFilesWithFileLookup(P("a.txt"), False, 1, P("l2.txt"), 2, 1, False, False, "", iChecks, iChanges, P("out2"))
        Assert.Equal({"h|t", "1|feline", "2|dog"}, R("out2\a.txt"))
    End Sub

    <Fact>
    Public Sub NumbersOutsideARangeAreReplacedInAllFilesOfTheFolder()
        W("y\a.txt", "h|year", "1|1999", "2|2050", "3|x", "4")
        W("y\b.txt", "h|year", "5|1800")
        Directory.CreateDirectory(P("out"))
        ' The range "1900|2020" is split on its pipe. 2050 and the non-number "x" become NA and
        ' the short row is copied; b.txt in the same folder is written too, with 1800 becoming NA.
        TextProcessing.ReplaceNumbersInColOutisideRangeWithNumber(P("y\a.txt"), True, 1, "1900|2020", "NA", P("out"))
        Assert.Equal({"h|year", "1|1999", "2|NA", "3|NA", "4"}, R("out\a.txt"))
        Assert.Equal({"h|year", "5|NA"}, R("out\b.txt"))
    End Sub

    <Fact>
    Public Sub ValueAIsReplacedByValueBInAFolderAndItsSubfolders()
        W("v\a.txt", "1|A", "2|B")
        W("v\s\b.txt", "3|A")
        W("v\s\c.txt", "4|C")
        ' Column 1 from 0, in the folder and its subfolder. The return counts the 2 replaced
        ' cells, and c.txt, which has no A, is left unchanged.
        Assert.Equal(2, TextProcessing.i_ReplaceValueAWithValueBFolder(P("v"), "*.txt", 1, "A", "Z", frmSearch))
        Assert.Equal({"1|Z", "2|B"}, R("v\a.txt"))
        Assert.Equal({"3|Z"}, R("v\s\b.txt"))
        Assert.Equal({"4|C"}, R("v\s\c.txt"))
    End Sub

    <Fact>
    Public Sub AColumnOfEachFileOfAFolderIsSavedBesideIt()
        W("e\a.txt", "x|1", "y|2", "z")
        ' Column 2 from 1 of each file is saved beside it, named by adding ".col2"; the short row
        ' is skipped.
        TextProcessing.ExtractColFomAllFilesInFolder(P("e\a.txt"), 2)
        Assert.Equal({"1", "2"}, R("e\a.col2.txt"))
    End Sub

    <Fact>
    Public Sub ColumnsWithGivenHeadersAreTakenFromRowsContainingAText()
        W("a.txt", "k|y", "cat|1", "dog|2", "wildcat|3")
        ' Column "k" must contain "cat", so the cat and wildcat rows are used; the headers "y; k"
        ' are trimmed and written in that order.
        TextProcessing.ExtractColsFomFileAllFilesInFolderToOneFileTextMatch({P("a.txt")}, "k", "cat", "y; k", ".txt", P("c.txt"), frmSearch)
        Assert.Equal({"a_y|a_k|", "1|cat|", "3|wildcat|"}, R("c.txt").Take(3))
        W("e.txt")
        ' An empty match header and text take every row.
        TextProcessing.ExtractColsFomFileAllFilesInFolderToOneFileTextMatch({P("e.txt"), P("a.txt")}, "", "", "y", ".txt", P("c.txt"), frmSearch)
        Assert.Equal({"e_y|a_y|", "|1|", "|2|"}, R("c.txt").Take(3))
    End Sub

    <Fact>
    Public Sub ColumnsFromRowsContainingATextAreNamedByFileNamesWithoutTheirExtension()
        W("a.txt", "k|y", "cat|1")
        TextProcessing.ExtractColsFomFileAllFilesInFolderToOneFileTextMatch({P("a.txt")}, "k", "cat", "y; k", "old ", P("c.txt"), frmSearch)
        Assert.Equal({"a_y|a_k|", "1|cat|"}, R("c.txt").Take(2))
    End Sub

    <Fact>
    Public Sub ColumnsFromRowsContainingATextAreTakenWithNoTextToRemoveFromFileNames()
        W("a.txt", "k|y", "cat|1")
        TextProcessing.ExtractColsFomFileAllFilesInFolderToOneFileTextMatch({P("a.txt")}, "k", "cat", "y", "", P("c.txt"), frmSearch)
        Assert.Equal({"a_y|", "1|"}, R("c.txt").Take(2))
    End Sub

    <Fact>
    Public Sub TheLastRowsOfColumnsWithGivenHeadersAreCopied()
        W("a.txt", "X|Y|Z", "1|2|3", "4|5|6", "7")
        Using swOut As New StreamWriter(P("c.txt"))
            ' "z|w|x" is a literal list of headers matched ignoring case, and the absent w gives
            ' an empty column. The last 2 rows are copied, the short row giving only x, and each
            ' line starts with the file name without its extension.
            TextProcessing.CopyLastFewRowsOfSpecifiedColsOfAllFilesInFolder(P("a.txt"), 2, "z|w|x", swOut)
        End Using
        Assert.Equal({"a|z||x", "a|6||4", "a|||7"}, R("c.txt"))
    End Sub

    <Fact>
    Public Sub AllLinesAreCopiedForEachNumberOfARange()
        W("a.txt", "q N", "plain")
        ' Each "N" becomes the number followed by "x". The whole file is repeated for 1 and for 2,
        ' and lines without N are copied each time.
        TextProcessing.ReplicateLinesOfFile1toN(P("a.txt"), 1, 2, "N", "x", P("b.txt"))
        Assert.Equal({"q 1x", "plain", "q 2x", "plain"}, R("b.txt"))
    End Sub

    <Fact>
    Public Sub AllLinesOfAFileOfOverAThousandLinesAreCopied()
        W("a.txt", Enumerable.Range(1, 1200).Select(Function(i) "N " & i).ToArray)
        ' All 1200 lines get through, the last reading "1x 1200".
        TextProcessing.ReplicateLinesOfFile1toN(P("a.txt"), 1, 1, "N", "x", P("b.txt"))
        Assert.Equal(1200, R("b.txt").Length)
        Assert.Equal("1x 1200", R("b.txt").Last)
    End Sub

    <Fact>
    Public Sub PlaysAreSplitIntoLongAndShortSentences()
        W("s\play.txt", "Who goes there? A friend", "of mine; I say!", "<Exit>", "Done")
        ' Lines are joined and "<Exit>" is dropped. Long sentences end at "?" and "!", and short
        ' ones also at ";"; the outputs add " long sentences.txt" and " short sentences.txt" to
        ' the full name.
        TextProcessing.CreateShakespeareSentencesAllFilesInFolder(P("s"))
        Assert.Equal({"Who goes there?", "A friend of mine; I say!", "Done"}, R("s\play.txt long sentences.txt"))
        Assert.Equal({"Who goes there?", "A friend of mine;", "I say!", "Done"}, R("s\play.txt short sentences.txt"))
    End Sub

    <Fact>
    Public Sub AvsBColumnMeansBecomeASymmetricMatrix()
        W("a.txt", "id|x vs. y|y vs. z", "1|2.5|4", "", "2|4|0")
        ' Each "A vs. B" column's mean fills both cells for A and B: x-y is (2.5 + 4) / 2 = 3.25
        ' and y-z is (4 + 0) / 2 = 2.00. The blank line is skipped and all other cells are 0.00.
        TextProcessing.ConvertAvsBColumnsIntoMatrix(P("a.txt"), True, P("m.txt"))
        Assert.Equal({"|x|y|z", "x|0.00|3.25|0.00", "y|3.25|0.00|2.00", "z|0.00|2.00|0.00"}, R("m.txt"))
    End Sub

    <Fact>
    Public Sub RankedWordColumnsBecomeRankLists()
        W("a.txt", "A|B", "cat|dog", "dog|emu")
        ' Words are numbered in first-seen order, and the last two columns give each word's rank
        ' in columns A and B, 0 when absent: cat 1 and 0, emu 0 and 2.
        TextProcessing.MakeRankListsForOverlappingColumnsOfText(P("a.txt"), P("r.txt"))
        Assert.Equal({"ID|Word|Word at Rank A|Word at Rank B|Word Rank A|Word Rank B", "1|cat|1|2|1|0", "2|dog|2|3|2|1", "3|emu|0|0|0|2"}, R("r.txt"))
    End Sub

    <Fact>
    Public Sub CitationImpactOfEveryTermIsWrittenByTermFrequency()
        W("c.txt", "title|cites", "Deep learning now|9", "Deep learning again|3", "Other work|0")
        TextProcessing.CalculateAverageCitationImpactOfTerms({P("c.txt")}, {0}, {""}, 1, P("i.txt"))
        ' Only the first 16 characters of each row, and the list rows after the fifth, are
        ' checked; "deep" and "learning" each occur in 2 titles.
        Assert.Equal({"1|4|0.750|0.795|", "2|4|1.500|0.373|"}, R("i.txt").Skip(1).Select(Function(s) s.Substring(0, 16)))
        Assert.Equal({"deep|2", "learning|2"}, R("i_list.txt").Skip(5).OrderBy(Function(s) s))
    End Sub

    <Fact>
    Public Sub SeveralColumnsAreEscapedForJsonAfterAnId()
        W("a.txt", "1|say ""hi""|b\c|x")
        ' The ID column counts from 0, while "2,3" count from 1. The two cells are joined by "\n",
        ' the backslash is doubled and quotes become single, and the cell x is left out.
        TextProcessing.ConvertColsToJsonCompatibleText(P("a.txt"), 0, "2,3", P("b.txt"))
        Assert.Equal({"1|say 'hi'\nb\\c"}, R("b.txt"))
    End Sub

    <Fact>
    Public Sub SentimentScoresBecomeFineTuningChats()
        W("a.txt", "id|text|pos|neg", "7|Nice ""day""|4|1", "8|short")
        ' Scores 4 and 1 read as strong positive and no negative, and the header and short row "8"
        ' are skipped. The same text goes to the tab file and into a system, user and assistant
        ' chat line whose user text follows the given prefix.
        TextProcessing.ReadIdTextPosNegWriteJson(P("a.txt"), "Rate.", "Text: ", P("j.txt"), P("f.jsonl"))
        Assert.Equal({"7|Nice 'day'|strong positive sentiment; no negative sentiment"}, R("j.txt"))
        Assert.Equal({"{""messages"": [{""role"": ""system"", ""content"": ""Rate.""}, {""role"": ""user"", ""content"": ""Text: Nice 'day'""}, {""role"": ""assistant"", ""content"": ""strong positive sentiment; no negative sentiment""}]}"}, R("f.jsonl"))
    End Sub

    <Fact>
    Public Sub JournalListsAreMergedByNameOrIssn()
        W("a.txt", "Name|ISSN|Rank", "Nature|1234|A", "Cell|5678|B")
        W("b.txt", "Title|ISSN|Field", "NATURE|1234|Science", "Other|9999|Art")
        ' Position 0 of each array is empty; in both files the name is column 1, ISSN 2 and data
        ' 3. Names are lower-cased in first-seen order, the shared journal merges into one row,
        ' and each file adds one data column.
        TextProcessing.MergeJournalLists({"", P("a.txt"), P("b.txt")}, {"", "1", "1"}, {"", "2", "2"}, {"", "3", "3"}, 2, P("m.txt"), frmSearch)
        Assert.Equal({"Journal name|Rank|Field", "nature|A|Science", "cell|B|", "other||Art"}, R("m.txt"))
    End Sub

    <Fact>
    Public Sub JournalListOfKnownJournalsWithAShortRowIsMerged()
        W("a.txt", "Name|ISSN|Rank", "Nature|1234|A", "Cell|5678|B")
        W("b.txt", "Title|ISSN|Field", "NATURE|1234|Science", "nature")
        ' The short "nature" row adds no new journal.
        TextProcessing.MergeJournalLists({"", P("a.txt"), P("b.txt")}, {"", "1", "1"}, {"", "2", "2"}, {"", "3", "3"}, 2, P("m.txt"), frmSearch)
        Assert.Equal({"Journal name|Rank|Field", "nature|A|Science", "cell|B|"}, R("m.txt"))
    End Sub

    <Fact>
    Public Sub OneColumnOfDatedSnapshotsIsMergedIntoATable()
        W("b.txt", "k|n", "y|5", "z|7")
        W("a.txt", "k|n", "x|1", "y|2", "short")
        ' Files are taken in last-write order, not array order, so a, made a day older, gives the
        ' first data column. Key column 1 and value column 2 count from 1; the short row is
        ' dropped and a blank line ends the file.
        File.SetLastWriteTime(P("a.txt"), Date.Now.AddDays(-1))
        TextProcessing.MergeTextFileColumns({P("b.txt"), P("a.txt")}, 1, 2, False, False, P("m.txt"))
        Assert.Equal({"n|a|b", "x|1|", "y|2|5", "z||7", ""}, R("m.txt"))
    End Sub

    <Fact>
    Public Sub ColumnsMergeWhenAnEarlierFileHasMoreKeysThanTheLast()
        W("b.txt", "k|n", "p|1", "q|2", "r|3", "s|4", "t|5", "u|6", "v|7", "w|8")
        W("a.txt", "k|n", "p|9")
        ' The earlier file's 8 keys against the later file's 1 still give every key a row.
        File.SetLastWriteTime(P("b.txt"), Date.Now.AddDays(-1))
        TextProcessing.MergeTextFileColumns({P("b.txt"), P("a.txt")}, 1, 2, False, False, P("m.txt"))
        Assert.Equal({"n|b|a", "p|1|9", "q|2|", "r|3|", "s|4|", "t|5|", "u|6|", "v|7|", "w|8|", ""}, R("m.txt"))
    End Sub

    <Fact>
    Public Sub CommentSearchesAreReplacedByTheVideosChannelIds()
        W("v.txt", "video|channel|name", "v1|c1|Cat TV", "v2|c1|Cats", "v3|c2|Dogs")
        W("c.txt", "q|video|text", "s|v2|nice", "s|v9|odd", "s|v1|ok", "short")
        ' Comments use search 0 and video 1; the video file uses video 0, channel 1, name 2. Each
        ' matched search is replaced by channel ID and name, and the unmatched v9 line goes to the
        ' second file under the header; the short row is not counted.
        Assert.Equal("2 matches and 1 non-matches. Example non-match: v9", TextProcessing.s_ReplaceSearchWithChannelIDs(P("c.txt"), 0, 1, P("v.txt"), 0, 1, 2, True, True, P("s.txt"), P("i.txt"), frmSearch))
        ' The videos of one channel all get the same channel name, "c1|Cat TV" or "c1|Cats".
        Assert.Equal({"q|video|text", "c1|Cat|v2|nice", "c1|Cat|v1|ok"}, R("s.txt").Select(Function(s) s.Replace("|Cat TV|", "|Cat|").Replace("|Cats|", "|Cat|")))
        ' Both rows show the same channel name in their second cell.
        Assert.Equal(R("s.txt")(1).Split("|"c)(1), R("s.txt")(2).Split("|"c)(1))
        Assert.Equal({"q|video|text", "s|v9|odd"}, R("i.txt"))
    End Sub

    <Fact>
    Public Sub HeadersRepeatedAtThePageStartsOfFitzTextAreRemoved()
        Dim sLines As New List(Of String)
        For i As Integer = 1 To 4
            ' Each page opens with a "$$$pageE No:" marker and the repeated journal line; after
            ' cleaning, "_clean.txt" holds only the body lines, without markers, journal lines or
            ' blank lines.
            sLines.AddRange({"$$$pageE No:" & i, "Journal of Things", "", "Body text " & i & " is here.", ""})
        Next
        W("f\a.text", sLines.ToArray)
        TextProcessing.CleanFitzConvertedPdfTextFilesFromHeaders(P("f"), 3, 3, frmSearch)
        Assert.Equal({"Body text 1 is here.", "Body text 2 is here.", "Body text 3 is here.", "Body text 4 is here."}, R("f\a_clean.txt"))
    End Sub

    <Fact>
    Public Sub TheTitleAndAbstractFoldersOfEachUoABecomeJsonl()
        For i As Integer = 1 To 34
            ' Every UoA folder from 1 to 34 is made with abstract and title subfolders; outputs
            ' land in u, two levels above the given file's folder.
            Directory.CreateDirectory(P("u\" & i & "\abstract").Replace("\", "/"))
            Directory.CreateDirectory(P("u\" & i & "\title").Replace("\", "/"))
        Next
        W("u\1\abstract\85001.txt", "A ""title""", "Abstract", "Text")
        W("u\1\title\85001.txt", "A title")
        W("u\2\truncatedCleaned\85002.txt", "x")
        ' The No reply leaves the truncatedCleaned file in place, as checked last.
        dlg.Replies.Enqueue("No")
        TextProcessing.ConvertRefFoldersToJsonl(P("u\1\abstract\85001.txt"), False, frmSearch)
        ' Lines are joined by "\n" and quotes become single. UoA 34 has no files, so its output
        ' exists but is empty.
        Assert.Equal({"85001|A 'title'\nAbstract\nText"}, R("u\UoA1_abstract_jsonl.txt"))
        Assert.Equal({"85001|A title"}, R("u\UoA1_title_jsonl.txt"))
        Assert.Empty(R("u\UoA34_title_jsonl.txt"))
        Assert.True(File.Exists(P("u\2\truncatedCleaned\85002.txt")))
    End Sub

    <Fact>
    Public Sub JsonlSamplesTakeHalfFromTheTopAndHalfFromTheBottomInstitutions()
        For i As Integer = 1 To 34
            ' Each UoA file has id, institution, institution average and score; p1 of A (3.5) is
            ' the top and p2 of B (1.5) the bottom.
            W("UoA_" & i & ".txt", "id|hei|avg|score", "p1|A|3.5|4", "p2|B|1.5|1", "p3|C|2.5|3")
            W("UoA" & i & "_abstract.txt", "p1|{1}", "p2|{2}", "p3|{3}")
            W("UoA" & i & "_title.txt", "p1|{t1}", "p3|{t3}")
        Next
        ' A sample of 2 takes one row from each end, and every UoA is sampled. p2 has no title
        ' line, so the title sample holds p1 and p3, and the key file gives averages and scores to
        ' 3 places.
        TextProcessing.DraneliaCreateJsonSamples(P("UoA_1.txt"), 2, P("UoA1_abstract.txt"), frmSearch)
        Assert.Equal({"p1|{1}", "p2|{2}"}, R("UoA7_abstract_sample3.txt").OrderBy(Function(s) s))
        Assert.Equal({"Scopus_Id|Hei|HeiAverage|My Score", "p1|A|3.500|4.000", "p2|B|1.500|1.000"}, R("UoA7_abstract_sample_full_key3.txt").OrderBy(Function(s) s.StartsWith("p")).ThenBy(Function(s) s))
        Assert.Equal({"p1|{t1}", "p3|{t3}"}, R("UoA34_title_sample3.txt").OrderBy(Function(s) s))
    End Sub

    <Fact>
    Public Sub AJsonlFileIsSampledByTheIdsOfAUoAFileWithAnErrorLog()
        W("UoA_2.txt", "id|hei|avg|score", "p1|A|3.5|4", "p2|B|1.5|1", "p4|C|2|2")
        W("j.txt", "header", "p1|{1}", "p1|{1b}", "p3|{3}", "p2|{2}")
        ' The JSON header line is kept, the first p1 line is taken and the second ignored, and p3
        ' is not in the UoA file. p4 has no JSON line, so it follows "Missing ID" in the error
        ' log.
        TextProcessing.DraneliaCreateJsonSample_old(P("UoA_2.txt"), P("j.txt"))
        Assert.Equal({"header", "p1|{1}", "p2|{2}"}, R("j_sample.txt"))
        Assert.Equal({"Missing ID", "p4", ","}, R("j_1_errorlog.txt"))
    End Sub

    <Fact>
    Public Sub GenderIsInferredFromListsOnDiskForNamesWrittenLastNameFirst()
        W("male.lst", "John", " ann ")
        W("female.lst", "Ann", "Mary")
        W("g\b.txt", "x|Smith, John", "y|Lee, Ann", "z|Bloggs, J.", "short")
        ' With True, names are written last name first. The male list's " ann " is trimmed and
        ' matched ignoring case, so that row is M even though the female list has the name too;
        ' "J." gives U, the short row is dropped and no message is shown.
        TextProcessing.InferGenderFromNamesAllFiles(P("g"), "*.txt", 1, True, P("male.lst"), P("female.lst"))
        Assert.Equal({"M|x|Smith, John", "M|y|Lee, Ann", "U|z|Bloggs, J."}, R("g\b_genders.txt"))
        Assert.Empty(dlg.Messages)
    End Sub

    <Fact>
    Public Sub NoCorrelationFileIsWrittenForAFileWithoutData()
        W("a.txt", "n|text|g")
        ' A header with no data lines gives one message and no output file.
        TextProcessing.CorrelateColNwithLengthMbyColP(P("a.txt"), 0, 1, False, 2, P("c.txt"))
        Assert.Equal("No data in " & P("a.txt"), dlg.Messages.Single)
        Assert.False(File.Exists(P("c.txt")))
    End Sub

    <Fact>
    Public Sub TheJournalListMenuMergesTheChosenListsFromTheirFirstColumns()
        W("a.txt", "Name|ISSN|Rank", "Nature|1234|A", "Cell||B")
        ' The dialogs take a.txt and m.txt, then the Yes reply and texts 1, 2 and 3. Cell's empty
        ' ISSN does not stop it, and names come out lower-cased.
        AnswerFileDialogs("a.txt", "m.txt")
        dlg.Replies.Enqueue("Yes")
        For Each sText As String In {"1", "2", "3"} : dlg.Texts.Enqueue(sText) : Next
        frmSearch.mnuTpJournalLists.PerformClick()
        Assert.Equal({"Journal name|Rank", "nature|A", "cell|B"}, R("m.txt"))
    End Sub

    ''' <summary>Starts the file dialogs of the classic interface in the test folder and answers them with these files.</summary>
    Private Sub AnswerFileDialogs(ParamArray sNames() As String)
        ' InitialDirectory and the queued names use forward slashes, like the network tests.
        frmSearch.ofdOpenFileDialog.InitialDirectory = sDir.Replace("\", "/")
        frmSearch.sfdSaveFileDialog.InitialDirectory = sDir.Replace("\", "/")
        For Each sName As String In sNames : dlg.FileNames.Enqueue(P(sName).Replace("\", "/")) : Next
    End Sub

    <Fact>
    Public Sub TheMergeMenuDropsRowsWhoseTwoColumnsRepeat()
        W("a.txt", "k|v", "x|1", "x|1", "y|2")
        AnswerFileDialogs("a.txt", "m.txt")
        ' The texts give 2 and then "0,1", and the second "x|1" is dropped.
        dlg.Texts.Enqueue("2") : dlg.Texts.Enqueue("0,1")
        frmSearch.mnuTpMergeNoDuplicates.PerformClick()
        Assert.Equal({"k|v", "x|1", "y|2"}, R("m.txt"))
    End Sub

    <Fact>
    Public Sub TheAnnotateMenuAddsDataToTheLinesOfEachNamedFile()
        W("t1.txt", "h", "a", "b")
        W("t2.txt", "h", "c")
        AnswerFileDialogs("d.txt")
        W("d.txt", "info|n|file|line", "X|1|" & P("t1.txt") & "|2", "Y|2|" & P("t2.txt") & "|2", "Z|3|" & P("t1.txt") & "|9")
        frmSearch.mnuTpAnnotateLines.PerformClick()
        Assert.Equal({"info|n|file|line|h", "X|1|" & P("t1.txt") & "|2|a", "||||b"}, R("t1_annotated.txt"))
        Assert.Equal({"info|n|file|line|h", "Y|2|" & P("t2.txt") & "|2|c"}, R("t2_annotated.txt"))
        Assert.EndsWith("; 1 data lines matched no line", dlg.Messages.Last)
    End Sub

    <Fact>
    Public Sub PhrasesAfterTheDelimiterOfATextColumnAreIgnored()
        W("c.txt", "title|cites", "Deep learning. References: learning|9", "Intro. References: learning|3", "Other work|0")
        ' With "references:" as delimiter, text after it is ignored regardless of case, so only
        ' the first title counts.
        TextProcessing.CalculateAverageCitationImpactOfPhrases({P("c.txt")}, {"learning"}, {0}, {"references:"}, 1, P("i.txt"))
        Assert.StartsWith(P("c.txt") & "|learning|1|", R("i.txt")(1))
    End Sub

    <Fact>
    Public Sub TheRefMenuWritesTheUoAFoldersIntoAnEmptyFolder()
        W("s\r-3-2019-x_ScopusResults.txt", "header", RutraRow("85001", "A title", "An abstract.", "3"))
        Directory.CreateDirectory(P("t").Replace("\", "/"))
        ' The save name "t\results" places the UoA folders under t, which must exist first.
        AnswerFileDialogs("s\r-3-2019-x_ScopusResults.txt", "t\results")
        dlg.Replies.Enqueue("Yes")
        frmSearch.mnuTpRefTitleAbstract.PerformClick()
        Assert.Equal({"A title", "Abstract", "An abstract."}, R("t\3\85001.txt"))
    End Sub

    <Fact>
    Public Sub TheNetworkDialogMakesCosineSimilaritiesWhenAsked()
        W("n.txt", "node|word", "a|x", "a|y", "b|x", "b|y", "c|z")
        Using frmConvert As New ConvertTextToNetwork
            frmConvert.Show()
            frmConvert.ofdOpenFileDialog.InitialDirectory = sDir.Replace("\", "/")
            frmConvert.sfdSaveFileDialog.InitialDirectory = sDir.Replace("\", "/")
            ' With cosine similarity on, a and b share x and y and get 1.000, while c shares
            ' nothing. The files are named from the input plus "_" and "_vectors".
            frmConvert.chkCalculateCosineSimilarityNetworks.Checked = True
            dlg.FileNames.Enqueue(P("n.txt").Replace("\", "/")) : dlg.FileNames.Enqueue(P("n.net").Replace("\", "/"))
            frmConvert.cmdMakeNetwork.PerformClick()
        End Using
        Assert.Equal({"|a|b|c", "a|1.000|1.000|0.000", "b|1.000|1.000|0.000", "c|0.000|0.000|1.000"}, R("n_.txt"))
        Assert.Equal({"Term|a|b|c", "x|1|1|0", "y|1|1|0", "z|0|0|1"}, R("n_vectors.txt"))
    End Sub

End Class
