' Runs the file jobs of modBasicFileOperations and ResultsFilesProcessing on small tab-separated
' files in a folder of the test's own, then checks the files they write, the counts they return
' and the message texts dlg records. W writes files with "|" for tabs and R reads them back the
' same way, so expected lines are written with pipes. P builds paths with the platform's
' separator, while PW gives the backslash paths some jobs take apart by hand. The later tests pin
' down rules and error paths: case handling, header lines, short lines, missing files and jobs
' that must write nothing.
Imports PelneRel

''' <summary>
''' The jobs of modBasicFileOperations and ResultsFilesProcessing, each run through its own Sub with
''' a real Search form on small files written here; then the rules and error paths they rest on.
''' </summary>
Public Class FilesAndResultsTests
    Implements IDisposable

    ''' <summary>
    ''' Named "fr" plus a Guid in N format, so each test instance, which xUnit makes for every test,
    ''' has its own folder. The constructor creates it.
    ''' </summary>
    Private ReadOnly sDir As String = Path.Combine(Path.GetTempPath(), "fr" & Guid.NewGuid().ToString("N"))
    Private ReadOnly dlg As New DialogAnswers
    Private ReadOnly frm As New Search

    Public Sub New()
        Directory.CreateDirectory(sDir)
    End Sub

    ''' <summary>
    ''' Deletes the folder with its contents. An IOException, such as one from a file still held
    ''' open, is swallowed so that cleanup does not fail the test.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        dlg.Dispose()
        frm.Dispose()
        Try
            Directory.Delete(sDir, True)
        Catch ex As IOException
        End Try
    End Sub

    ''' <summary>Writes a file of lines (tabs as "|" when bTabs) in the test folder.</summary>
    Private Function W(ByVal sName As String, ByVal ParamArray sLines() As String) As String
        ' Every "|" in a line becomes a tab, with no way to write a literal "|". The parent folder
        ' is created, so names such as "f/a.txt" work. Returns the full path.
        Dim sPath As String = P(sName)
        Directory.CreateDirectory(Path.GetDirectoryName(sPath))
        File.WriteAllLines(sPath, sLines.Select(Function(s) s.Replace("|", vbTab)))
        Return sPath
    End Function

    ''' <summary>A path as the program's Windows-style code builds and parses it (backslashes).</summary>
    Private Function PW(ByVal sName As String) As String
        ' Always joins with backslashes, whatever the platform, and keeps a trailing one: PW("c\")
        ' gives sDir & "\c\".
        Return sDir & "\" & sName.Replace("/", "\")
    End Function

    Private Function P(ByVal sName As String) As String
        ' Uses the platform's separator; this is for the files the test itself writes or reads.
        Return Path.Combine(sDir, sName)
    End Function

    ''' <summary>The lines of a written file, tabs shown as "|".</summary>
    Private Function R(ByVal sPath As String) As String()
        ' Tabs become "|" so expectations match W's notation. A field holding a real "|" would
        ' look like two fields.
        Return File.ReadAllLines(sPath).Select(Function(s) s.Replace(vbTab, "|")).ToArray()
    End Function

    ' ---- modBasicFileOperations ----

    <Fact>
    Public Sub SaveFileCopyPutsLinesWithControlCharactersAside()
        ' The line with Chr(1) leaves out.txt and goes to out.bad.txt, whose name puts .bad before
        ' the output's extension.
        modBasicFileOperations.SaveFileCopy(W("in.txt", "good line", "bad" & Chr(1) & "line"), P("out.txt"))
        Assert.Equal({"good line"}, R(P("out.txt")))
        Assert.Equal({"bad" & Chr(1) & "line"}, R(P("out.bad.txt")))
    End Sub

    <Fact>
    Public Sub FindTextInFileCopiesMatchAndFollowingLinesUntilEnd()
        modBasicFileOperations.FindTextInFile(W("in.txt", "a", "find me", "b", "stop", "c"), "find", 5, "stop", P("out.txt"), frm)
        Dim sOut() As String = R(P("out.txt"))
        Assert.Contains("Found match at line 2", sOut)
        Assert.Equal({"find me", "b", "stop"}, sOut.Skip(3).Take(3).ToArray())
    End Sub

    <Fact>
    Public Sub KeepOrDropLinesContainingText()
        Dim sIn As String = W("in.txt", "head", "apple pie", "Apple tart", "pear")
        ' With all three flags True, the header "head" is kept and matching ignores case, so both
        ' apple lines count and 2 is returned. LineFiltersFollowTheirCaseRules covers the other
        ' settings.
        Assert.Equal(2, modBasicFileOperations.i_MakeNewFileFromAllLinesMatching({sIn}, "apple", True, True, True, P("keep.txt"), frm))
        Assert.Equal({"head", "apple pie", "Apple tart"}, R(P("keep.txt")))
        ' Removal is case-sensitive: only "apple pie" goes, and "Apple tart" stays.
        modBasicFileOperations.RemoveLinesMatchingTextFromFile(sIn, "apple", P("drop.txt"))
        Assert.Equal({"head", "Apple tart", "pear"}, R(P("drop.txt")))
    End Sub

    <Fact>
    Public Sub SplitTextFileInTwoByTextByStartsAndAlternately()
        Dim sIn As String = W("in.txt", "ab", "cd", "ae", "xa")
        ' A line goes to m.txt when it contains "a" anywhere, so "xa" joins "ab" and "ae".
        modBasicFileOperations.SplitTextFileInTwo(sIn, "a", P("m.txt"), P("n.txt"))
        Assert.Equal({"ab", "ae", "xa"}, R(P("m.txt")))
        ' The term array is read from index 1 with 2 terms. Lines holding "b" or "c" (ab and cd)
        ' go to m2.txt and the rest to n2.txt.
        modBasicFileOperations.SplitTextFileInTwo(sIn, {"", "b", "c"}, 2, P("m2.txt"), P("n2.txt"))
        Assert.Equal({"ae", "xa"}, R(P("n2.txt")))
        modBasicFileOperations.s_SplitFileIntoTwoAlternateLines(sIn, P("odd.txt"), P("even.txt"))
        Assert.Equal({"ab", "ae"}, R(P("odd.txt")))
        Assert.Equal({"cd", "xa"}, R(P("even.txt")))
    End Sub

    <Fact>
    Public Sub AddTextToLineEndsAndChopAtText()
        Dim sIn As String = W("in.txt", "one=1", "two")
        modBasicFileOperations.FileAddTextToLineEnds(sIn, "!", P("add.txt"))
        Assert.Equal({"one=1!", "two!"}, R(P("add.txt")))
        ' Each line is cut before "=", and "two", which has none, is kept whole.
        modBasicFileOperations.ChopTextFileLines(sIn, "=", P("chop.txt"))
        Assert.Equal({"one", "two"}, R(P("chop.txt")))
    End Sub

    <Fact>
    Public Sub KeepRowsWithValues()
        Dim sIn As String = W("in.txt", "h|n", "a|0", "b|2", "c|", "b|5")
        ' Column 1 is the second field and the header is kept. The row with "0" and the row with
        ' an empty value are both dropped.
        modBasicFileOperations.RemoveRowsWithZeroEntriesInColZ(sIn, 1, True, P("nz.txt"))
        Assert.Equal({"h|n", "b|2", "b|5"}, R(P("nz.txt")))
        Directory.CreateDirectory(P("new"))
        ' Only the first row for each value of column 0 is copied, so b|5 is left out. The folder
        ' argument ends in a backslash.
        modBasicFileOperations.CopyLinesWithColnValueNewAllFilesToNewFolder(sDir & "\", "in.txt", 0, P("new"))
        Assert.Equal({"h|n", "a|0", "b|2", "c|"}, R(P("new/in.txt")))
        Dim bKeep() As Boolean = {True, False, True}
        modBasicFileOperations.CopySpecifiedRowsOfFile(sIn, bKeep, P("rows.txt"))
        Assert.Equal({"h|n", "b|2"}, R(P("rows.txt")))
    End Sub

    <Fact>
    Public Sub WoSHeaderOneTabShortIsExtended()
        Dim sIn As String = W("wos/a.txt", "PT|AU", "J|Smith|")
        ' The header has one tab and the first data line two, the last field empty, so the header
        ' gains a Blank column. The file is rewritten in place.
        modBasicFileOperations.HeaderLineWoSExtendToMatchFirstDataLineIfOneTabShorter_AllFiles(P("wos"))
        Assert.Equal("PT|AU|Blank", R(sIn)(0))
    End Sub

    <Fact>
    Public Sub TransposeFileSwapsRowsAndColumns()
        modBasicFileOperations.TransposeFile(W("in.txt", "a|b|c", "1|2|3"), P("out.txt"), frm)
        Assert.Equal({"a|1", "b|2", "c|3"}, R(P("out.txt")))
    End Sub

    <Fact>
    Public Sub MergeConsecutiveColumnsJoinsTwoColumns()
        ' Field 1 and the field after it become one, joined by the space given.
        modBasicFileOperations.MergeConsecutiveColumns(W("in.txt", "x|John|Smith|y"), 1, " ", P("out.txt"))
        Assert.Equal({"x|John Smith|y"}, R(P("out.txt")))
    End Sub

    <Fact>
    Public Sub ReplaceTabSeparatedListItemsAddsIDs()
        ' A tab-separated ids line pairs a name with its ID, and the matching field of in.txt
        ' takes the ID.
        modBasicFileOperations.ReplaceTabSeparatedListItems(W("ids.txt", "Smith|Smith[17]"), W("in.txt", "Smith|Jones"), False, P("out.txt"), P("log.txt"))
        Assert.Equal({"Smith[17]|Jones"}, R(P("out.txt")))
    End Sub

    <Fact>
    Public Sub ReplaceTabSeparatedListItemsDropsOnlyNamesPairedTwice()
        ' Here the ids file has one item per line, each name followed by its IDs. Lee has two IDs,
        ' and Smith one under each spelling, smith counting as the same name, so both stay as they
        ' are. Only Jones, with one ID, is replaced.
        modBasicFileOperations.ReplaceTabSeparatedListItems(W("ids.txt", "Smith", "Smith[1]", "Jones", "Jones[2]", "Lee", "Lee[5]", "Lee[6]", "smith", "smith[3]"),
                                                            W("in.txt", "Smith|Jones|Lee"), False, P("out.txt"), P("log.txt"))
        Assert.Equal({"Smith|Jones[2]|Lee"}, R(P("out.txt")))
    End Sub

    <Fact>
    Public Sub MergeFolderStackedByKeyAndSideBySide()
        W("f/a.txt", "key|va", "k1|x", "k2|y")
        W("f/b.txt", "key|vb", "k2|z")
        ' Every row is prefixed with its file's name, so the two k2 rows stay apart.
        modBasicFileOperations.MergeFolderAddingFilenameToCol1(P("f"), P("stack.txt"))
        Assert.Contains("a.txt|k2|y", String.Join(vbLf, R(P("stack.txt"))))
        Assert.Contains("b.txt|k2|z", String.Join(vbLf, R(P("stack.txt"))))
        ' The files are joined on column 0, so k2's row holds y from a.txt and z from b.txt.
        modBasicFileOperations.MergeAllFilesInFolderByCol(P("f"), "*.txt", 0, "", False, P("bycol.txt"))
        Assert.Contains(R(P("bycol.txt")), Function(s) s.StartsWith("k2|") AndAlso s.Contains("y") AndAlso s.Contains("z"))
        modBasicFileOperations.MergeAllFilesInFolderLineByLine(P("f"), P("side.txt"))
        Assert.True(R(P("side.txt"))(1).Contains("k1|x") AndAlso R(P("side.txt"))(1).Contains("k2|z"))
    End Sub

    <Fact>
    Public Sub MergeByKeyPassesOverAnEmptyFile()
        W("f/a.txt", "key|va", "k1|x")
        ' A zero-byte file in the folder must not stop the merge of a.txt's rows.
        File.WriteAllText(P("f/b.txt"), "")
        modBasicFileOperations.MergeAllFilesInFolderByCol(P("f"), "*.txt", 0, "", False, P("bycol.txt"))
        Assert.Contains(R(P("bycol.txt")), Function(s) s.StartsWith("k1|") AndAlso s.Contains("x"))
    End Sub

    <Fact>
    Public Sub MergeFilesIgnoringDuplicatesAndHtmlBodies()
        Dim sFiles() As String = {W("a.txt", "h", "x", "y"), W("b.txt", "h", "y", "z")}
        ' The files are taken from index 0 to 1. The header "h" is written once, and y, found in
        ' both files, once.
        modBasicFileOperations.i_MergeTextFilesIgnoringDuplicates(sFiles, 0, 1, True, P("m.txt"), frm)
        Assert.Equal({"h", "x", "y", "z"}, R(P("m.txt")))
        Dim sHtml() As String = {W("a.htm", "<html><body>", "one", "</body></html>"), W("b.htm", "<html><body>", "two", "</body></html>")}
        ' The bodies of both files come between the first file's opening lines and the closing
        ' lines.
        modBasicFileOperations.i_MergeHTMLFiles(sHtml, 0, 1, P("m.htm"), frm)
        Assert.Equal({"<html><body>", "one", "two", "</body></html>"}, R(P("m.htm")))
    End Sub

    <Fact>
    Public Sub MakeOneFileFromMultipleTextFilesOneRowEach()
        W("t/first.txt", "hello", "world")
        ' Writes one row per file: the name without extension, a tab, then the file's lines joined
        ' by spaces.
        modBasicFileOperations.MakeOneFileFromMultipleTextFiles(P("t"), P("out.txt"))
        Assert.Equal({"first|hello world"}, R(P("out.txt")))
    End Sub

    <Fact>
    Public Sub UniqueValuesOfAColumn()
        Dim sIn As String = W("in.txt", "a|1", "b|2", "a|3")
        modBasicFileOperations.s_ExtractColOfTextWithoutDuplicates(sIn, 0, P("u.txt"), frm)
        ' Blank lines are filtered out before comparing, so the job may write some.
        Assert.Equal({"a", "b"}, R(P("u.txt")).Where(Function(s) s <> "").ToArray())
        modBasicFileOperations.ExtractUniqueColNWithColMFromAllFiles({sIn}, 0, 1, P("u2.txt"), frm)
        ' Exactly two lines start with a or b, one for each column-0 value.
        Assert.Equal(2, R(P("u2.txt")).Count(Function(s) s.StartsWith("a") Or s.StartsWith("b")))
    End Sub

    <Fact>
    Public Sub RepairCharacters()
        Dim sIn As String = W("in.txt", "caf" & ChrW(&HC3) & ChrW(&HA9) & " ""two" , "lines"" x")
        modBasicFileOperations.FixFunnyCharactersInUtf8SavedAsAscii(sIn, P("fix.txt"))
        ' The pair becomes the single character é, ChrW(&HE9).
        Assert.StartsWith("caf" & ChrW(&HE9), R(P("fix.txt"))(0))
        modBasicFileOperations.FilterNonAsciiOutOfFile(sIn, P("ascii.txt"), False)
        ' Non-ASCII characters are removed, not replaced, leaving "caf ".
        Assert.StartsWith("caf ", R(P("ascii.txt"))(0))
        modBasicFileOperations.ReplaceCrLfWithSpaceInsideDoubleQuotes(sIn, P("q.txt"))
        ' The line break inside the quotes becomes a space, so the two lines become one.
        Assert.Single(R(P("q.txt")))
    End Sub

    <Fact>
    Public Sub RefEcrStatusColumnAddedToScopusFiles()
        Dim sKey As String = W("key.txt", "ref|ecr", "r1|Yes", "r2|No")
        Dim sData As String = W("s/a.txt", "id|title", "r2|t2", "r1|t1")
        ' Key file columns 0 and 1 give key and value. Data files are matched on their column 0
        ' and rewritten in place with the value appended.
        modBasicFileOperations.RutraAddEcrStatusToScopusRutraFiles(sKey, 0, 1, P("s"), "*.txt", 0, True, frm)
        Dim sOut() As String = R(sData)
        Assert.Contains("r2|t2|No", sOut)
        Assert.Contains("r1|t1|Yes", sOut)
    End Sub

    <Fact>
    Public Sub EcrStatusColumnGoesOnPastRowsWithoutTheKeyColumn()
        Dim sKey As String = W("key.txt", "ref|ecr", "r1|Yes")
        Dim sData As String = W("s/a.txt", "title|id", "t3", "t1|r1")
        modBasicFileOperations.RutraAddEcrStatusToScopusRutraFiles(sKey, 0, 1, P("s"), "*.txt", 1, True, frm)
        ' Keys are in data column 1. The row "t3", lacking that column, gets an empty field, the
        ' row after it is still matched, and the header gains IsEcr.
        Assert.Equal({"title|id|IsEcr", "t3|", "t1|r1|Yes"}, R(sData))
    End Sub

    <Fact>
    Public Sub ColumnTransformsMedianForZerosAndLogColumns()
        W("c/a.txt", "h|v", "a|0", "b|4", "c|6")
        Directory.CreateDirectory(P("m"))
        ' The median is taken over the non-zero values 4 and 6, so the zero becomes 5. Copies go
        ' to m, and the source keeps its 0.
        modBasicFileOperations.CopyFilesFromFolder1To2ReplacingZerosWithMedianInCol(PW("c\"), 1, PW("m"), frm)
        Assert.Contains("a|5", R(P("m/a.txt")))
        ' Rewrites in place with ln(1 + x), so b's 4 becomes ln 5, 1.6094379124341.
        modBasicFileOperations.ColumnLogTransformFolderAndSubfolders(P("c"), "*.txt", {1}, {"v"}, True, frm)
        Assert.Contains("b|1.6094379124341", R(P("c/a.txt")))
    End Sub

    <Fact>
    Public Sub ExtractColumnsFromFolderTree()
        W("t/sub/a.txt", "A|B|C", "a|b|c")
        ' Columns are written in the order given, 2 then 0. The output sits beside the file in its
        ' subfolder, with _x in its name.
        modBasicFileOperations.i_ExtractColumnsFomFileAllFilesInFolderAndSubfolders(P("t"), "*.txt", "_x", {2, 0})
        Assert.Equal({"C|A", "c|a"}, R(Directory.GetFiles(P("t/sub"), "*_x*")(0)))
    End Sub

    <Fact>
    Public Sub DeleteFilesByPatternAndShiftDates()
        W("d/a.bak", "x")
        Dim sKeep As String = W("d/b.txt", "y")
        File.SetCreationTime(sKeep, New Date(2020, 1, 15))
        ' Only the *.bak file goes; b.txt stays for the next step.
        modBasicFileOperations.DeleteFilesMatchingPattern(P("d"), "*.bak", frm)
        Assert.False(File.Exists(P("d/a.bak")))
        modBasicFileOperations.FileChangeDates(P("d"), 2)
        ' With argument 2, the last write time is expected to end up more than 50 days after now.
        Assert.True(File.GetLastWriteTime(sKeep) > Now.AddDays(50))
    End Sub

    <Fact>
    Public Sub RenameFilesNumberedNumberFirstAndFindReplace()
        W("r/a.txt", "x")
        ' Files are numbered from 7, the number and a space going first.
        modBasicFileOperations.RenameFilesByNumberingThem({PW("r\a.txt")}, 7)
        Assert.True(File.Exists(P("r/7 a.txt")))
        W("r/b12c.txt", "x")
        ' The digits move to the front followed by a space, so b12c becomes 12 bc.
        modBasicFileOperations.RenameFilesByMovingNumberToFilenameStart({PW("r\b12c.txt")})
        Assert.True(File.Exists(P("r/12 bc.txt")))
        W("old_r/s_old/old_name.txt", "x")
        ' Only file names change: old_name.txt becomes new_name.txt, while the folders s_old and
        ' old_r keep their names.
        modBasicFileOperations.RenameAllFilesInFolderAndSubfolders(PW("old_r"), "old", "new", False, frm)
        Assert.True(File.Exists(P("old_r/s_old/new_name.txt")))
        Directory.CreateDirectory(P("old_r/s_old/old_2"))
        ' The subfolders s_old and old_2 are renamed, but the folder given, old_r, is not. The
        ' failure text lists any messages shown.
        modBasicFileOperations.RenameAllSubfoldersInFolderAndSubfolders(PW("old_r"), "old", "new", False, frm)
        Assert.True(File.Exists(P("old_r/s_new/new_name.txt")) AndAlso Directory.Exists(P("old_r/s_new/new_2")), String.Join(";", dlg.Messages))
    End Sub

    <Fact>
    Public Sub MoveOrCopyFilesToAnotherFolder()
        W("from/a.txt", "x")
        Directory.CreateDirectory(P("to"))
        ' With these flags the file is copied rather than moved, so it is counted and found in
        ' both folders.
        Dim iMoved As Integer = modBasicFileOperations.i_MoveFilesInFolderToNewFolder(PW("from\"), "*.txt", PW("to"), False, True, frm)
        Assert.True(iMoved = 1, String.Join(";", dlg.Messages))
        Assert.True(File.Exists(P("to/a.txt")) AndAlso File.Exists(P("from/a.txt")))
        ' Both subfolders' files are already in the target: giving up at the first one asks no more.
        W("mv/s1/a.txt", "x") : W("mv/s2/a.txt", "x") : W("mvto/s1/a.txt", "o") : W("mvto/s2/a.txt", "o")
        Dim iAsked As Integer = dlg.Messages.Count
        ' iAsked holds the earlier message count, so only this call's messages are counted.
        modBasicFileOperations.i_MoveFilesInFolderToNewFolder(PW("mv"), "*.txt", PW("mvto"), True, False, frm)
        Assert.True(dlg.Messages.Count = iAsked + 1, String.Join(";", dlg.Messages))
        W("fl/s1/b.txt", "x")
        W("fl/s2/c.txt", "y")
        W("fl/s2/d.txt", "z")
        ' With limit 1, s1, holding one file, is emptied and deleted. s2, holding two, is left as
        ' it is, so 1 is returned.
        Dim iExtracted As Integer = modBasicFileOperations.i_ExtractFilesFromSubfoldersAndDeleteSubfolders(PW("fl"), "*.txt", 1)
        Assert.True(iExtracted = 1, String.Join(";", dlg.Messages))
        Assert.True(File.Exists(P("fl/b.txt")) AndAlso Not Directory.Exists(P("fl/s1")) AndAlso File.Exists(P("fl/s2/d.txt")))
    End Sub

    <Fact>
    Public Sub FindFilesContainingTexts()
        W("f/a.txt", "nothing")
        W("f/b.txt", "has needle")
        ' Answers the Yes/No box, if one appears, during the search.
        dlg.Replies.Enqueue("No")
        Assert.Contains("b.txt", modBasicFileOperations.s_FindFileInFolderContainingText(P("f"), "*.txt", "needle"))
        ' No tab replacement happens here, so "needle|pin" reaches the job as written.
        modBasicFileOperations.FindFileMatchingText(P("f"), "*.txt", "needle|pin", False)
        Assert.Contains(dlg.Messages, Function(s) s.Contains("b.txt") AndAlso s.Contains("contains text"))
    End Sub

    <Fact>
    Public Sub MergeCopyFolderSkipsKeyRepeats()
        W("src/a.txt", "k|v", "1|new", "2|new")
        W("dst/a.txt", "k|v", "1|old")
        ' Keyed on column 0: key 1, already in dst, keeps its old row, and key 2 is appended.
        modBasicFileOperations.MergeCopyFilesFromFolder1IntoFolder1IgnoringColNDuplicates(PW("src\"), 0, PW("dst"), frm)
        Assert.Equal({"k|v", "1|old", "2|new"}, R(P("dst/a.txt")))
    End Sub

    <Fact>
    Public Sub RandomRowsOfValuesLinesAndOnePerValue()
        Dim sIn As String = W("in.txt", "a|1", "a|2", "b|3", "c|4")
        modBasicFileOperations.RandomlySelectNofColMEntriesAndCopyLines(sIn, 0, 1, P("v.txt"))
        Dim sOut() As String = R(P("v.txt"))
        ' The pick is random, so only membership in the input is checked.
        Assert.True(sOut.Length > 0 AndAlso sOut.All(Function(s) R(sIn).Contains(s)))
        modBasicFileOperations.ExtractRandomLinesOfFile(sIn, 2, False, P("n.txt"))
        Assert.Equal(2, R(P("n.txt")).Length)
        modBasicFileOperations.s_CopyLinesWithColnValueRandomSelectLine(sIn, 0, P("one.txt"))
        ' Expects one line per column-0 value, a, b and c, whichever line is picked.
        Assert.Equal({"a", "b", "c"}, R(P("one.txt")).Select(Function(s) s.Substring(0, 1)).OrderBy(Function(s) s).ToArray())
    End Sub

    <Fact>
    Public Sub LineDiagnostics()
        Dim sIn As String = P("in.txt")
        ' Written raw: ab, CR LF, cde, tab, f, CR LF.
        File.WriteAllText(sIn, "ab" & vbCrLf & "cde|f".Replace("|", vbTab) & vbCrLf)
        modBasicFileOperations.i_ListCRInFile(sIn, P("cr.txt"), frm)
        ' Pos is the 1-based place of each CR, and Len is its distance from the previous CR, or
        ' from 0. The CR at 3 gives 3; the next, at 10, gives 7.
        Assert.Equal({"Pos|Len", "3|3", "10|7"}, R(P("cr.txt")).Take(3).ToArray())
        modBasicFileOperations.CountTabsPerLine(sIn)
        ' The message pairs tab counts with line counts: one line with 0 tabs and one with 1.
        Assert.Contains(dlg.Messages, Function(s) s.Contains("0 1") AndAlso s.Contains("1 1"))
        Dim iTotal As Integer
        Using swOut As New StreamWriter(P("lines.log"))
            ' The count is written through swOut, which the Using closes before reading. lines.log
            ' itself is not matched by *.txt.
            modBasicFileOperations.CountLinesInTextFilesInFolder(sDir, "*.txt", False, P("lines.log"), iTotal, swOut, frm)
        End Using
        ' in.txt has 2 lines.
        Assert.Contains(R(P("lines.log")), Function(s) s.StartsWith("2|"))
    End Sub

    <Fact>
    Public Sub CopyColumnOfFile1IntoFile2()
        Dim sOut As String = W("b.txt", "x|y", "p|q")
        ' Columns are 1-based here: column 2 of a.txt replaces column 1 of b.txt, line by line.
        modBasicFileOperations.CopyFile1ColumnToFile2(W("a.txt", "1|A", "2|B"), 2, False, sOut, 1, False)
        Assert.Equal({"A|y", "B|q"}, R(sOut))
    End Sub

    <Fact>
    Public Sub CopyColumnKeepsLinesInStepPastShortLines()
        Dim sOut As String = W("b.txt", "x|y", "p|q", "r")
        modBasicFileOperations.CopyFile1ColumnToFile2(W("a.txt", "1|A", "2", "3|C"), 2, False, sOut, 2, False)
        Assert.Equal({"x|A", "p|q", "r"}, R(sOut))
    End Sub

    <Fact>
    Public Sub ListFilesOfAFolder()
        W("l/a.txt", "x")
        W("l/s/b.txt", "y")
        Dim iFiles, iFolders As Integer
        ' With subfolders on, both a.txt and s/b.txt count.
        modBasicFileOperations.ListFilesInFolder(P("l"), "*.txt", P("list.txt"), True, iFiles, iFolders)
        Assert.Equal(2, iFiles)
        modBasicFileOperations.ListFilesInFolderAndSubfolder1(P("l"), P("list1.txt"))
        Assert.Single(R(P("list1.txt")))
    End Sub

    <Fact>
    Public Sub AddColumnCountingAText()
        modBasicFileOperations.AddColumnCountingCharsInColN(W("in.txt", "h|t", "x|a-b-c"), 1, "-", False, False, P("out.txt"))
        ' "a-b-c" gives 3, the number of parts "-" splits it into, not its 2 dashes.
        Assert.Equal("x|a-b-c|3", R(P("out.txt"))(1))
    End Sub

    <Fact>
    Public Sub CrossTabAndConsecutiveRepeats()
        Dim sIn As String = W("in.txt", "g1|x", "g1|x", "g2|y", "g2|x")
        modBasicFileOperations.CountFrequencyOfTextsInColumnNbyColM(sIn, 1, 2, "", P("ct.txt"))
        ' The first line counts as a header and is skipped, so g1 has one x. Columns are 1-based:
        ' group is 1 and text is 2.
        Assert.Equal({"Text|g1|g2", "x|1|1", "y|0|1"}, R(P("ct.txt")))
        modBasicFileOperations.CountFrequencyOfTextsInColumnNWhere2ConsecutiveTextsTheSame(sIn, 2, P("rep.txt"))
        ' No header is skipped here, so x then x is the one pair of equal consecutive texts.
        Assert.Equal({"Text|Frequency", "x|1"}, R(P("rep.txt")))
    End Sub

    <Fact>
    Public Sub ListOfIntegersTabledPastABlankLine()
        modBasicFileOperations.SaveListOfIntegersAsTable(W("in.txt", "r|h|n", "a|x|3", "a|y|5", ""), 0, 1, 2, P("out.txt"))
        ' Row label is column 0, column header column 1 and value column 2. The corner joins the
        ' header names as r\h, and the trailing blank line adds nothing.
        Assert.Equal({"r\h|x|y", "a|3|5"}, R(P("out.txt")))
    End Sub

    <Fact>
    Public Sub RemoveStopwordsFromAColumn()
        modBasicFileOperations.RemoveStopwordsFromCol(W("in.txt", "1|The cat and the hat"), 2, True, W("stop.txt", "the", "and"), P("out.txt"))
        ' Stopwords match ignoring case, so "The" goes too; the leading space it leaves stays.
        Assert.Equal({"1| cat hat"}, R(P("out.txt")))
    End Sub

    <Fact>
    Public Sub FindReplaceInAllFilesOfAFolder()
        W("fr/a.txt", "red apple")
        modBasicFileOperations.FindReplaceAllTextInAllFiles(P("fr"), "red", "green", "_new")
        ' The suffix goes before the extension, and the original file is left.
        Assert.Equal({"green apple"}, R(P("fr/a_new.txt")))
    End Sub

    <Fact>
    Public Sub FindReplaceInAFolderHoldingAFileWithoutExtension()
        W("f.r/notes", "red apple")
        modBasicFileOperations.FindReplaceAllTextInAllFiles(P("f.r"), "red", "green", "")
        ' With no extension and an empty suffix, the replacement text is appended to the name.
        Assert.Equal({"green apple"}, R(P("f.r/notesgreen")))
    End Sub

    <Fact>
    Public Sub FindReplaceInAFolderDeletingTextWithNoNameGiven()
        W("fd/a.txt", "red apple")
        modBasicFileOperations.FindReplaceAllTextInAllFiles(P("fd"), "red ", "", "")
        ' With both replacement and suffix empty, _new is used as the suffix and the original
        ' stays unchanged.
        Assert.Equal({"red apple"}, R(P("fd/a.txt")))
        Assert.Equal({"apple"}, R(P("fd/a_new.txt")))
    End Sub

    <Fact>
    Public Sub SortAndMergeQueriesOfALongFile()
        Dim sIn As String = W("in.txt", "u1|t|zeta", "u2|t|alpha|s")
        modBasicFileOperations.SortLongFile(sIn, P("sorted.txt"))
        ' Sorted by the third field, the query, so alpha comes before zeta.
        Assert.Equal({"u2|t|alpha|s", "u1|t|zeta"}, R(P("sorted.txt")))
        modBasicFileOperations.MergeQueriesInLongFile(sIn, "all", P("merged.txt"))
        ' The query field becomes "all"; the other fields, the fourth included, stay.
        Assert.Equal({"u1|t|all", "u2|t|all|s"}, R(P("merged.txt")))
    End Sub

    <Fact>
    Public Sub JoinOneFileWithSeveralOnAKey()
        Dim sOther As String = W("b.txt", "id|x", "k2|bee", "k1|ay")
        modBasicFileOperations.i_Match2FilesByColsAllFiles(W("a.txt", "id|name", "k1|one", "k2|two"), {sOther}, 0, 0, False, True, frm, True)
        ' The output is named from b.txt with "merged" in it. Rows follow b.txt's order, each
        ' being a.txt's matching row and then b.txt's row.
        Assert.Equal({"id|name|id|x", "k2|two|k2|bee", "k1|one|k1|ay"}, R(Directory.GetFiles(sDir, "b*merged*")(0)))
    End Sub

    <Fact>
    Public Sub File1RowsWhoseColumnHoldsFile2ValuesAndCounts()
        Dim sIn1 As String = W("a.txt", "h|x", "1|apple", "2|pear")
        Dim sIn2 As String = W("b.txt", "h|x", "9|apple")
        ' Rows of a.txt whose second field appears in b.txt's second field get b.txt's row
        ' appended.
        modBasicFileOperations.i_MatchFile1WithFile2Col(sIn1, sIn2, 1, 1, True, 1, P("m.txt"))
        Assert.Contains("1|apple|9|apple", R(P("m.txt")))
        Dim sTerms As String = W("t.txt", "term|kind", "app-le|fruit", "pear|fruit")
        ' Terms come from the first column of t.txt with "-" removed and match ignoring case.
        ' app-le therefore counts "Apple pie" and "apple jam", 2.
        modBasicFileOperations.CountContentOfColInFile1With2ColsInFile2(W("c.txt", "Apple pie", "pear tart", "apple jam"), 1, sTerms, 1, "-", 0, "", -1, "", True, False, P("n.txt"))
        Assert.Equal({"term|kind|Matches", "app-le|fruit|2", "pear|fruit|1"}, R(P("n.txt")))
    End Sub

    <Fact>
    Public Sub CocitationCountsFromUsersAndResources()
        ' Users u1 and u2 both hold A and B, so that pair's count is 2.
        modBasicFileOperations.MakeCocitationCountFromUsersAndResources(W("in.txt", "u|r", "u1|A", "u1|B", "u2|A", "u2|B", "u2|C"), 1, 2, vbTab, P("out.txt"), frm)
        Assert.Contains(R(P("out.txt")), Function(s) s.StartsWith("A|B|2"))
    End Sub

    <Fact>
    Public Sub FirstLinesAndLastLineAppended()
        Dim sIn As String = W("in.txt", "l1", "l2", "l3")
        modBasicFileOperations.ExtractFirstLinesOfFile(sIn, 2, 1, P("out.txt"))
        ' Appends l3 to the file the previous call wrote.
        modBasicFileOperations.ExtractLastLineOfFile(sIn, P("out.txt"))
        Assert.Equal("l2", R(P("out.txt")).First())
        Assert.Equal("l3", R(P("out.txt")).Last())
    End Sub

    <Fact>
    Public Sub MaxRowPerNameAndIDDomainMatch()
        modBasicFileOperations.ExtractRowsWithMaxCol2ForEachSameCol1(W("in.txt", "n|v", "a|3", "a|9", "b|1"), 1, 2, P("max.txt"))
        Assert.Equal({"n|v", "a|3", "a|9", "a|3", "a|9", "b|1", "b|1", "b|1", "b|1"}, R(P("max.txt")))
        ' The ID row is matched through its domain, so 7 reaches the output.
        modBasicFileOperations.DetroitIDMatch(W("ids.txt", "id|name|domain", "7|Acme|acme.example"), W("dom.txt", "acme.example Acme Inc"), P("match.txt"))
        Assert.Contains(R(P("match.txt")), Function(s) s.Contains("7"))
    End Sub

    <Fact>
    Public Sub DoiColumnCleanedAndFirstOccurrencesSplit()
        Dim sIn As String = W("in.txt", "id|doi", "1|https://doi.org/10.1/ABC", "2|10.1/abc")
        ' The doi.org prefix is removed, and the case of the DOI is kept.
        modBasicFileOperations.s_DOIColumnClean(sIn, 1, True, P("doi.txt"))
        Assert.Equal("1|10.1/ABC", R(P("doi.txt"))(1))
        modBasicFileOperations.s_SplitLinesWithColnValueNew(W("k.txt", "h", "a", "b", "a"), 0, True, P("first.txt"), P("later.txt"))
        ' Only the second a is a later occurrence; the header line may appear in both outputs.
        Assert.Equal({"a"}, R(P("later.txt")).Where(Function(s) s <> "h").ToArray())
    End Sub

    <Fact>
    Public Sub WordAndNgramFrequenciesAndLongestNgrams()
        Dim sIn As String = W("in.txt", {"t"}.Concat(Enumerable.Repeat("big red dog", 10)).ToArray())
        ' Ten equal lines follow the header t, so big counts 10.
        modBasicFileOperations.CountFreqOfWordsInColN(sIn, 0, True, True, P("w.txt"), frm)
        Assert.Contains(R(P("w.txt")), Function(s) s.StartsWith("big|10") OrElse s.StartsWith("10|big"))
        modBasicFileOperations.CountFreqOfNgramsInColN(sIn, 0, 2, True, True, P("n.txt"), frm)
        Assert.Contains(R(P("n.txt")), Function(s) s.Contains("big red") AndAlso s.Contains("10"))
        ' The outputs are named from l.txt: l2grams.txt and lLongestNgrams.txt. big red grows to
        ' big red dog, which keeps frequency 10, so N is 3.
        modBasicFileOperations.FindLongestNGramsInColN(sIn, 0, 2, 2, True, True, P("l.txt"), frm)
        Assert.Contains(R(P("l2grams.txt")), Function(s) s.StartsWith("big red|"))
        Assert.Equal({"Ngram|Freq|N", "big red dog|10|3"}, R(P("lLongestNgrams.txt")))
        W("ng/a.txt", "t", "big red dog")
        W("ng/b.txt", "t", "big red cat")
        ' Across the two files only big red reaches 2. red dog and red cat occur once each and are
        ' left out.
        modBasicFileOperations.CountFreqOfNgramsInColNFolder(PW("ng"), 0, 2, True, True, 2, P("nf.txt"), frm)
        Assert.Equal({"Term|Freq", "big red|2"}, R(P("nf.txt")))
        ' The menu asks for an input file, then a save name, then four input boxes, answered from
        ' the queues in that order. InitialDirectory sets where each file dialog opens.
        dlg.FileNames.Enqueue(P("ng/a.txt")) : dlg.FileNames.Enqueue(P("lf.txt"))
        frm.ofdOpenFileDialog.InitialDirectory = P("ng") : frm.sfdSaveFileDialog.InitialDirectory = sDir
        For Each sText As String In {"3", "1", "2", "2"} : dlg.Texts.Enqueue(sText) : Next
        frm.mnuFrNgrams.PerformClick()
        Assert.Contains(R(P("lf2grams.txt")), Function(s) s.StartsWith("big red|2"))
        ' The last message ends with the longest-n-grams file named from lf.txt.
        Assert.EndsWith("lfLongestNgrams.txt", dlg.Messages.Last())
    End Sub

    <Fact>
    Public Sub ScopusRecordsMatchingNgrams()
        ' The title matches the n-gram ignoring case, and the row gains an Ngram field holding it.
        modBasicFileOperations.CopyScopusApiRecordsMatchingNgrams({W("s.txt", "id|title", "1|Deep learning now", "2|Other")}, {"deep learning"}, 1, True, True, P("out.txt"), frm)
        Assert.Equal({"id|title|Ngram", "1|Deep learning now|deep learning"}, R(P("out.txt")))
    End Sub

    <Fact>
    Public Sub DoisOrderedToSpreadPublishers()
        ' The two DOIs of each prefix are interleaved, so no prefix sits next to itself.
        modBasicFileOperations.i_OrderDoisToWidelySpacePublishers(W("in.txt", "10.1/a", "10.1/b", "10.2/c", "10.2/d"), P("out.txt"))
        Dim sOut() As String = R(P("out.txt")).Select(Function(s) s.Substring(0, 4)).ToArray()
        Assert.Equal({"10.1", "10.2", "10.1", "10.2"}, sOut)
    End Sub

    ' ---- ResultsFilesProcessing ----

    ''' <summary>A long results file as GenericSearch writes it: URL, title, query, snippet.</summary>
    Private Function LR(ByVal sName As String) As String
        ' Four results over three URLs (p1 twice, under cats and dogs) and three hosts; each query
        ' has two results.
        Return W(sName, "http://www.a.example/p1|Page one|cats|Snippet one", "http://www.b.example/p2|Page two|cats|Snippet two",
                 "http://www.a.example/p1|Page one|dogs|Snippet one", "http://c.example/p3|Page three|dogs|Snippet three")
    End Function

    <Fact>
    Public Sub SummariseLongResultsSearchesCountsAndUrls()
        ' Counts are per query. The URL list keeps one line per result, 4 in all, with p1's repeat
        ' included.
        ResultsFilesProcessing.SummariseLongResultsSearches(LR("lr.txt"), 1, P("counts.txt"), P("urls.txt"), True, False)
        Assert.Equal({"2|cats", "2|dogs"}, R(P("counts.txt")))
        Assert.Equal(4, R(P("urls.txt")).Count(Function(s) s.StartsWith("http://")))
    End Sub

    <Fact>
    Public Sub SummariseLongResultsSearchesWithSnippetsButNoTitles()
        ' Without titles, each URL line is URL, query, snippet.
        ResultsFilesProcessing.SummariseLongResultsSearches(LR("lr.txt"), 1, P("counts.txt"), P("urls.txt"), False, True)
        Assert.Contains("http://www.a.example/p1|cats|Snippet one", R(P("urls.txt")))
    End Sub

    <Fact>
    Public Sub MergeTwoLongResultsFilesKeepsQueriesTogether()
        ' The d.example cats result goes in after the two cats lines of a.txt, at index 2, not at
        ' the end.
        ResultsFilesProcessing.MergeTwoLongResultsFiles(LR("a.txt"), W("b.txt", "http://d.example/|D|cats|s"), 1, P("m.txt"))
        Dim sOut() As String = R(P("m.txt"))
        Assert.Equal(5, sOut.Length)
        Assert.Equal("cats", sOut(2).Split("|"c)(2))
    End Sub

    <Fact>
    Public Sub MergeMultipleQueriesIntoOne()
        ' The terms are read from index 1, 2 of them.
        ResultsFilesProcessing.MergeMultipleQueriesInLongFile(LR("lr.txt"), {"", "cats", "dogs"}, 2, P("m.txt"))
        Assert.Contains(R(P("m.txt")), Function(s) s.Contains("Merged queries matching: cats"))
    End Sub

    <Fact>
    Public Sub MergeMultipleQueriesCopiesLinesAfterABlankLine()
        ' A blank line does not end the copying.
        ResultsFilesProcessing.MergeMultipleQueriesInLongFile(W("lr.txt", "http://a.example/|A|cats|s", "", "http://b.example/|B|dogs|s"), {"", "cats"}, 1, P("m.txt"))
        Assert.Contains("http://b.example/|B|dogs|s", R(P("m.txt")))
    End Sub

    <Fact>
    Public Sub HtmlReportOfDomainsAndUrls()
        LR("rep/lr.txt")
        ' A data file with a space in its name must still be there after the report.
        W("rep/other data.txt", "kept")
        ResultsFilesProcessing.PrintADMSummaryOfURLList(PW("rep/lr.txt"), SEARCH_TYPE_UNIQUE, True, True, True, False, BingV5_SEARCH, frm)
        Assert.True(File.Exists(P("rep/index.html")), String.Join(",", Directory.GetFiles(P("rep"))))
        Assert.True(File.Exists(P("rep/other data.txt")), String.Join(",", Directory.GetFiles(P("rep"))))
        Assert.Contains("overview", File.ReadAllText(P("rep/index.html")))
    End Sub

    <Fact>
    Public Sub RandomUrlPerDomainWebPage()
        Dim sIn As String = LR("lr.txt")
        ' The page is expected to hold exactly 2 linked table rows.
        ResultsFilesProcessing.SelectRandomURLsFromFileByDomain(sIn, 2, 1, P("r.htm"), True, True)
        Dim sPage As String = File.ReadAllText(P("r.htm"))
        Assert.Equal(2, Text.RegularExpressions.Regex.Matches(sPage, "<td><a href=").Count)
        ' p1 is counted once, giving 3 distinct URLs.
        Assert.Equal(3, ResultsFilesProcessing.i_ListUniqueURLsinLongResultsFile(sIn, P("u.txt"), frm))
    End Sub

    <Fact>
    Public Sub QueriesForEachDomain()
        Dim sIn As String = W("d.txt", "a.example", "b.example")
        ResultsFilesProcessing.MakeSearchesForEachDomainName(sIn, "jobs", P("s.txt"))
        Assert.Equal({"jobs site:a.example", "jobs site:b.example"}, R(P("s.txt")))
        ResultsFilesProcessing.MakeDomainOutlinkSearches(sIn, P("o.txt"))
        ' An outlink search takes the domain as source and excludes its own pages.
        Assert.Equal("linkfromdomain:a.example -site:a.example", R(P("o.txt"))(0))
    End Sub

    <Fact>
    Public Sub CompareTwoSortedUrlLists()
        Dim i1, i2, iBoth As Integer
        ResultsFilesProcessing.CompareOverlapsInTwoFiles(W("1.txt", "http://a/", "http://b/"), W("2.txt", "http://b/", "http://c/"), P("u1.txt"), P("u2.txt"), P("both.txt"), P("all.txt"), i1, i2, iBoth)
        ' a is only in the first file, c only in the second, and b in both.
        Assert.Equal({1, 1, 1}, {i1, i2, iBoth})
        Assert.Equal({"http://b/"}, R(P("both.txt")))
    End Sub

    <Fact>
    Public Sub PajekMatrixFromLinkSearches()
        Dim sInitial As String = W("init.txt", "linkdomain:a.example", "linkdomain:b.example")
        Dim sIn As String = W("links.txt", "http://www.a.example/x|T|linkdomain:b.example -site:b.example|s", "http://b.example/y|T|linkdomain:a.example|s")
        ResultsFilesProcessing.MakePajekMatrixFromLongResultsFile(sIn, sInitial, P("m.net"))
        Dim sNet As String = File.ReadAllText(P("m.net"))
        Assert.True(sNet.StartsWith("*Vertices 2") AndAlso sNet.Contains("*Arcs"), sNet)
        ' links.used.txt, named from the input, lists the 2 lines used.
        Assert.Equal(2, R(P("links.used.txt")).Length)
    End Sub

    <Fact>
    Public Sub SplitLongResultsByUrlClassAndPattern()
        Dim sIn As String = W("lr.txt", "http://www.un.org/x|T|q|s", "http://www.ox.ac.uk/y|T|q|s", "http://shop.example/z|T|q|s")
        ' Only the un.org URL goes to the UN file.
        ResultsFilesProcessing.SplitLongResultsFileIntoUNAndOtherURLs(sIn, P("un.txt"), P("notun.txt"))
        Assert.Equal({"http://www.un.org/x|T|q|s"}, R(P("un.txt")))
        ResultsFilesProcessing.SplitLongResultsFileIntoAcademicAndOtherURLs(sIn, P("ac.txt"), P("notac.txt"))
        Assert.Equal({"http://www.ox.ac.uk/y|T|q|s"}, R(P("ac.txt")))
        ResultsFilesProcessing.FilterLongResultsFileByStringMatchOfURLs(sIn, P("m.txt"), P("n.txt"), {"shop."})
        Assert.Equal({"http://shop.example/z|T|q|s"}, R(P("m.txt")))
    End Sub

    <Fact>
    Public Sub SplitLinkStructureFileByTargetPattern()
        ' Target lines start with "|" and come before the page line they belong to, and each block
        ' goes with its page. The pattern matches ignoring case: B.example finds b.example.
        ResultsFilesProcessing.SplitLinkStructureFileByURLTargetPattern(W("lsf.txt", "|http://b.example/pdf", "http://a.example/|1", "|http://c.example/", "http://d.example/|1"), "B.example", P("m.txt"), P("n.txt"))
        Assert.Equal({"|http://b.example/pdf", "http://a.example/|1"}, R(P("m.txt")))
        Assert.Equal({"|http://c.example/", "http://d.example/|1"}, R(P("n.txt")))
    End Sub

    <Fact>
    Public Sub WebListFromTabSeparatedFile()
        ResultsFilesProcessing.CreateWebListFromCSV(W("in.txt", "http://a.example/|Site A"), P("out.htm"))
        Assert.Contains("href=""http://a.example/""", File.ReadAllText(P("out.htm")))
    End Sub

    <Fact>
    Public Sub UniqueUrlsAndDomainsOfALongResultsFile()
        Dim sIn As String = LR("lr.txt")
        Assert.Equal(3, ResultsFilesProcessing.i_ListUniqueURLsinLongResultsFile(sIn, P("u.txt"), frm))
        ResultsFilesProcessing.i_ConsolidateURLsInLongResultsFile(sIn, P("c.txt"))
        Assert.Contains(R(P("c.txt")), Function(s) s.StartsWith("http://www.a.example/p1"))
        ResultsFilesProcessing.i_ExtractUniqueDomainNamesFromLongResultsFile(sIn, P("d.txt"), False, True)
        Assert.Contains("2|www.a.example", R(P("d.txt")))
    End Sub

    <Fact>
    Public Sub DuplicateResultsRemoved()
        Dim sIn As String = W("lr.txt", "http://a.example/1|Same|q1|Same text", "http://a.example/2|Same|q1|Same text", "http://a.example/1|Other|q1 more|x")
        ' Only identical lines count as duplicates, so p1's two lines collapse to one.
        ResultsFilesProcessing.FilterOutDuplicateURLsInLongResults(W("d.txt", "http://a.example/1|T|q|s", "http://a.example/1|T|q|s", "http://a.example/2|T|q|s"), P("u.txt"))
        Assert.Equal({"http://a.example/1|T|q|s", "http://a.example/2|T|q|s"}, R(P("u.txt")))
        ResultsFilesProcessing.FilterOutDuplicateTitlesAndDescriptionsInLongResults(sIn, P("t.txt"), P("tr.txt"))
        ' The second result, with the same title and description as the first, goes to the removed
        ' file.
        Assert.Single(R(P("tr.txt")))
        ResultsFilesProcessing.AssignDuplicateLongResultsToLongestMatchingQuery(sIn, P("q.txt"), P("qr.txt"))
        ' URL 1 is found by q1 and by q1 more, and is kept only under the longer query. Each kept
        ' line gains the chosen query.
        Assert.Equal({"http://a.example/2|Same|q1|Same text|q1", "http://a.example/1|Other|q1 more|x|q1 more"}, R(P("q.txt")))
    End Sub

    <Fact>
    Public Sub CopyOfFile2IgnoringFile1Lines()
        ResultsFilesProcessing.MakeCopyOfFile2IgnoringFile1(W("1.txt", "a", "b"), W("2.txt", "b", "c"), P("out.txt"))
        ' Lines of 2.txt also found in 1.txt are left out.
        Assert.Equal({"c"}, R(P("out.txt")))
    End Sub

    <Fact>
    Public Sub BatchFileForAllFilesOfAFolder()
        W("b/x.txt", "1")
        ResultsFilesProcessing.MakeBatchFileToProcessAllFilesInFolder(P("b"), "*.txt", "sort", "C:\out", ".s.txt", P("run.bat"))
        Assert.Contains(R(P("run.bat")), Function(s) s.StartsWith("sort") AndAlso s.Contains("x.txt"))
    End Sub

    <Fact>
    Public Sub TableOfSearchesForEachUrl()
        ResultsFilesProcessing.MakeTableOfSearchesForEachURL({Nothing, LR("lr.txt")}, 1, P("t.txt"))
        ' Index 0 of the array is not read. p1 is found by both queries, so its row holds 1|1.
        Assert.Contains(R(P("t.txt")), Function(s) s.StartsWith("http://www.a.example/p1|") AndAlso s.Contains("1|1"))
    End Sub

    <Fact>
    Public Sub TableOfSearchesDropsASiteTermBetweenWords()
        ResultsFilesProcessing.MakeTableOfSearchesForEachURL({Nothing, W("lr.txt", "http://a.example/p|A|cats site:a.example dogs|s")}, 1, P("t.txt"))
        ' The site: term is taken out of the query before it heads the column.
        Assert.Equal("URL|Title|Snippet|cats dogs", R(P("t.txt"))(0))
    End Sub

    <Fact>
    Public Sub OverviewTableBySite()
        ' Two tables come from the one row: URL counts from the urls link (3) and domain counts
        ' from the domains link (5), split by a blank line. The site: term gives the row's Site.
        ResultsFilesProcessing.SummariseOverviewTableBySite(W("overview.html", "<tr><td>-</td><td>cats site:a.example</td><td><a href=""urls1.htm"">3</a></td><td><a href=""domains1.htm"">5</a></td><td>x</td></tr>"), P("out.txt"))
        Assert.Equal({"Site|cats", "a.example|3", "", "Site|cats", "a.example|5"}, R(P("out.txt")))
    End Sub

    <Fact>
    Public Sub ShortResultsCountsAddedUpByDomain()
        ResultsFilesProcessing.ConsolidateShortResultsWithMultipleSearches(W("sr.txt", "2|a.example|10", "3|a.example|20", "1|b.example|5"), P("out.txt"))
        ' a.example's two rows add up to 5 and 30.
        Assert.Contains(R(P("out.txt")), Function(s) s.Contains("a.example") AndAlso s.Contains("5") AndAlso s.Contains("30"))
    End Sub

    <Fact>
    Public Sub LinkTargetsMatchingTextsAndExtensions()
        Dim sIn As String = W("lsf.txt", "|http://b.example/a.pdf", "http://a.example/|1", "|http://c.example/x.htm", "http://d.example/|1")
        ' The page line follows its targets. One target matches *b.example* and one ends in pdf,
        ' so both fields are 1.
        ResultsFilesProcessing.CountLinkTargetsMatchingStrings(W("t.txt", "|b.example/a.pdf", "|c.example/x.htm", "http://a.example/|1"), {"*b.example*"}, {"pdf"}, P("c.txt"))
        Assert.Equal({"Page URL|*b.example*|pdf", "http://a.example/|1|1"}, R(P("c.txt")))
        ResultsFilesProcessing.SummariseLSFTargetFileExtensions(sIn, P("e.txt"))
        Assert.Contains(R(P("e.txt")), Function(s) s.Contains("pdf") AndAlso s.Contains("1"))
    End Sub

    <Fact>
    Public Sub SearchEngineOverlapsAndOrders()
        W("e/one. Bing long results.txt", "http://a.example/|A|cats|s", "http://b.example/|B|cats|s")
        W("e/two. Bing long results.txt", "http://b.example/|B|cats|s", "http://c.example/|C|cats|s")
        ResultsFilesProcessing.LongResultsCompareOverlapsAndOrder(P("e"), P("main.txt"), P("top10.txt"), P("all.txt"))
        ' The all-URLs file is named from main.txt, and b.example, found in both files, is listed
        ' under cats.
        Assert.Contains(R(P("mainAllUrls.txt")), Function(s) s.StartsWith("cats|http://b.example/"))
        Assert.Contains(R(P("all.txt")), Function(s) s.StartsWith("cats|"))
    End Sub

    <Fact>
    Public Sub SyllabusFilterKeepsAndRemoves()
        Dim sIn As String = W("lr.txt", "http://u.example/c1|Course syllabus|q|The syllabus for", "http://shop.example/|Buy|q|cheap syllabus", "http://n.example/|News|q|nothing")
        ' Only the u.example result is kept; the shop.example and n.example lines both go to the
        ' removed file.
        ResultsFilesProcessing.CheckSearchResultsForSyllabusMentions(sIn, "syllabus", "course", "buy", "u.example", "shop", P("k.txt"), P("r.txt"), frm)
        Assert.Equal({"http://u.example/c1|Course syllabus|q|The syllabus for"}, R(P("k.txt")))
        Assert.Equal(2, R(P("r.txt")).Length)
    End Sub

    <Fact>
    Public Sub ShortResultsFromLongResultsAndQueries()
        ResultsFilesProcessing.MakeShortResultsFromLongResultsAndQueries(LR("lr.txt"), W("q.txt", "cats", "birds", "dogs"), P("sr.txt"))
        ' Writes one line per query in the query file's order, birds with 0 included; the first
        ' field is empty.
        Assert.Equal({"|cats|2", "|birds|0", "|dogs|2"}, R(P("sr.txt")))
    End Sub

    <Fact>
    Public Sub CompareTwoResultsReports()
        W("r1/lr.txt", "http://a.example/1|A|q|s", "http://b.example/2|B|q|s")
        W("r2/lr.txt", "http://b.example/2|B|q|s")
        ResultsFilesProcessing.PrintADMSummaryOfURLList(PW("r1/lr.txt"), SEARCH_TYPE_UNIQUE, True, False, False, False, BingV5_SEARCH, frm)
        ResultsFilesProcessing.PrintADMSummaryOfURLList(PW("r2/lr.txt"), SEARCH_TYPE_UNIQUE, True, False, False, False, BingV5_SEARCH, frm)
        ' Each report run writes urls1.htm beside its input, which the comparison reads.
        ResultsFilesProcessing.CompareAndContrastTwoResultsPages(PW("r1/urls1.htm"), PW("r2/urls1.htm"), P("c.htm"))
        Assert.Contains("There were 1 elements in both reports, 1 just in the first and 0", File.ReadAllText(P("c.htm")))
    End Sub

    <Fact>
    Public Sub LinesMatchingAnyOfSeveralTexts()
        Dim sIn As String = W("in.txt", "head", "red fox", "blue jay", "green frog")
        ResultsFilesProcessing.MakeNewFileFromAllLinesMatchingSearch({"", "fox", "frog"}, 2, False, True, sIn)
        ' The output in.matching.txt is named from the input. The header gains "Matching text",
        ' each kept line names the term it matched, and blue jay is dropped.
        Assert.Equal({"head|Matching text", "red fox|fox", "green frog|frog"}, R(P("in.matching.txt")))
    End Sub

    <Fact>
    Public Sub WebSearchIndicatorsForAFileAFolderAndStructuredNames()
        Dim sQueries As String = W("w/set-world.txt", "cats", "dogs")
        W("w/set-world. Bing long results.txt", "http://www.a.example/p1|A|cats|s", "http://b.example/p2|B|cats|s", "http://c.example/|C|dogs|s")
        W("w/set-g1.txt", "cats")
        W("w/set-g1. Bing long results.txt", "http://www.a.example/p9|A|cats|s")
        ' The file name splits at "-" into set and world, which lead each data row.
        ResultsFilesProcessing.CalculategMNCSForWebSearchesInFile(sQueries, P("w/set-world. Bing long results.txt"), P("d1.txt"), P("r1.txt"))
        Assert.Contains(R(P("d1.txt")), Function(s) s.Contains("set|world|cats|2|2|2|"))
        ResultsFilesProcessing.CalculategMNCSForWebSearchesInFolder(P("w"), P("d2.txt"), P("r2.txt"))
        ' The folder run pairs each long results file with its query file by name.
        Assert.Contains("Total number of world files (e.g., one per field and year): 2", R(P("r2.txt")))
        ResultsFilesProcessing.CalculategMnlcsNpcForWebSearchesInStructuredFilenames(P("w"), P("d3.txt"), P("r3.txt"))
        ' set-g1 is a group of set, measured against set-world.
        Assert.Contains(R(P("r3.txt")), Function(s) s.StartsWith("Group file: g1. In set: "))
        Assert.Contains(R(P("d3.txt")), Function(s) s.Contains("set|g1|cats|1|"))
    End Sub

    <Fact>
    Public Sub FieldNormalisedIndicatorOfAColumn()
        ResultsFilesProcessing.CalculategMNCSForColumnInFile(W("c/f-world.txt", "id|cites", "a|0", "b|3", "c|8"), 2, P("d1.txt"), P("r1.txt"), frm)
        ' The row from f-world carries f, world and the raw value 8.
        Assert.Contains(R(P("d1.txt")), Function(s) s.Contains("f|world|8|"))
        W("g/f-world.txt", "id|cites", "a|0", "b|3", "c|8")
        W("g/f-g1.txt", "id|cites", "b|3")
        ResultsFilesProcessing.CalculategMNCSForColumnInFilesInFolderStructuredFilenames(PW("g"), 2, "*-world.txt", "*.txt", P("d2.txt"), P("r2.txt"), frm)
        Assert.True(File.Exists(P("d2.txt")), String.Join(";", dlg.Messages))
        Assert.Contains(R(P("d2.txt")), Function(s) s.Contains("f|g1|3|"))
    End Sub

    <Fact>
    Public Sub WikipediaMobileUrlsMadeStandard()
        Dim sIn As String = W("wiki.txt", "http://en.m.wikipedia.org/wiki/A|T|q|s", "http://en.wikipedia.org/wiki/B|T|q|s")
        ' Mobile en.m links become en. The file is rewritten in place, and its original is kept in
        ' a log beside it.
        ResultsFilesProcessing.WikipediaCitationFiltering({sIn}, True, False)
        Assert.Equal({"http://en.wikipedia.org/wiki/A|T|q|s", "http://en.wikipedia.org/wiki/B|T|q|s"}, R(sIn))
        Assert.True(File.Exists(P("wikioriginalwiki.log")))
        W("wk/q.txt", "cats")
        W("wk/a. Bing long results.txt", "http://en.wikipedia.org/wiki/A|T|cats|s", "http://de.wikipedia.org/wiki/B|T|cats|s", "http://en.wikipedia.org/wiki/C|T|cats|s")
        ' Splits the results by language into en and de folders beside the input; the query file
        ' is copied into de as well.
        ResultsFilesProcessing.WikipediaCitationFiltering({PW("wk/a. Bing long results.txt")}, False, True)
        Assert.Equal({"http://en.wikipedia.org/wiki/A|T|cats|s", "http://en.wikipedia.org/wiki/C|T|cats|s"}, R(P("wk/en/a. Bing long results.txt")))
        Assert.Equal({"cats"}, R(P("wk/de/q.txt")))
        ' From its first "|" on, the second summary line reads |2|1.
        Assert.Equal("|2|1", R(P("wk/domainsummary.log"))(1).Substring(R(P("wk/domainsummary.log"))(1).IndexOf("|")))
    End Sub

    <Fact>
    Public Sub PassageQueriesMatchedToShortestUrl()
        ResultsFilesProcessing.MatchQueryFileWithLongResultsSaveShortestURL(W("q.txt", "a passage"), W("lr.txt", "http://a.example/long/path|T|a passage|s", "http://a.example/|T|a passage|s"), P("m.txt"))
        ' Of two URLs for the same passage, the shorter is kept.
        Assert.Contains(R(P("m.txt")), Function(s) s.Contains("a passage") AndAlso s.Contains("http://a.example/") AndAlso Not s.Contains("long/path"))
    End Sub

    <Fact>
    Public Sub TedCitationYearShares()
        ResultsFilesProcessing.AnalyseTEDCitationsTimeSeries(W("ted.txt", "id|label|year|total|1980", "t1|Talk|1980|4|2"), P("out.txt"))
        Dim sRow() As String = R(P("out.txt"))(1).Split("|"c)
        ' A total of 4 with 2 citations in 1980 gives 2/4, written as 0.500 in field 44.
        Assert.Equal("0.500", sRow(4 + 40))
    End Sub

    <Fact>
    Public Sub LinkTypesMarkedInALinkStructureFile()
        ResultsFilesProcessing.ModifyLSFToHelpIdentifyLinkTypes(W("lsf.txt", "|http://twitter.com/a/status/1", "|http://twitter.com/b", "http://a.example/|1"), "twitter.com|status|x", P("out.txt"))
        ' The twitter.com target containing status gets .pdf appended. The target without status
        ' and the page line are unchanged.
        Assert.Equal({"|http://twitter.com/a/status/1.pdf", "|http://twitter.com/b", "http://a.example/|1"}, R(P("out.txt")))
    End Sub

    <Fact>
    Public Sub AllUrlsInAllColumns()
        ResultsFilesProcessing.ExtractAllUrlsFromAllColsOfFile(W("in.txt", "see http://a.example/x now|and https://b.example/"), 1, P("out.txt"))
        Dim sOut As String = String.Join(vbLf, R(P("out.txt")))
        ' URLs are found mid-text in either column, http or https.
        Assert.True(sOut.Contains("http://a.example/x") AndAlso sOut.Contains("https://b.example/"), sOut)
    End Sub

    <Fact>
    Public Sub NumberedSentimentRecordsRejoined()
        ResultsFilesProcessing.VelbenoProcessSentimentFormat(W("s.txt", "id|text", "1|first part", "more text", "2|second"))
        ' The line without an ID joins the record before it after a space. The output is sOut.txt,
        ' with a blank line after the header.
        Assert.Equal({"id|text", "", "1|first part more text", "2|second"}, R(P("sOut.txt")))
    End Sub


    <Fact>
    Public Sub ShortResultsToPajekDialogWritesTheNetwork()
        Dim sIn As String = W("links short results.txt", "3|linkdomain:b.example site:a.example|2", "1|linkdomain:a.example site:b.example|1", "7|zebra|7")
        dlg.Replies.Enqueue("No")
        Using frmToPajek As New frmShortResultsToPajek
            ' Matrix values come from the last field, 2 and 1; the first field's 3 appears
            ' nowhere.
            frmToPajek.ConvertLinkORColinkShortResultsFileIntoPajekMatrix(sIn, False, True, False, , True, False)
        End Using
        Dim sNet As String = File.ReadAllText(Directory.GetFiles(sDir, "*.net")(0))
        Assert.True(sNet.StartsWith("*Vertices 2") AndAlso sNet.Contains("a.example") AndAlso sNet.Contains("b.example"), sNet)
        Assert.Equal({"*Matrix", " 0 1", " 2 0"}, R(Directory.GetFiles(sDir, "*.net")(0)).Skip(3)) ' the query naming no sites adds nothing
    End Sub

    <Fact>
    Public Sub ShortUrlsExpandedByEachServiceFromTheStandInWeb()
        Dim sWeb As String = Environment.GetEnvironmentVariable("PELNEREL_WEB_ROOT")
        Directory.CreateDirectory(Path.Combine(sWeb, "bit.ly"))
        Directory.CreateDirectory(Path.Combine(sWeb, "t.co"))
        Directory.CreateDirectory(Path.Combine(sWeb, "www.example.org"))
        File.WriteAllText(Path.Combine(sWeb, "bit.ly", "_redirects.txt"), "/fr1" & vbTab & "http://t.co/fr9" & vbLf & "/fr2" & vbTab & "https://www.example.org/2" & vbLf &
                          "/fr4" & vbTab & "https://www.example.org/4" & vbLf & "/fr5" & vbTab & "https://www.example.org/5" & vbLf)
        File.WriteAllText(Path.Combine(sWeb, "t.co", "_redirects.txt"), "/fr9" & vbTab & "https://www.example.org/1" & vbLf)
        File.WriteAllText(Path.Combine(sWeb, "www.example.org", "2"), "<html><body>page 2</body></html>")
        ResultsFilesProcessing.s_ExpandShortURLs(W("t.txt", "Tweet", "see http://bit.ly/fr1 now", "no link"), "http://bit.ly/", 0, 1, P("x.txt"), P("f.txt"), frm)
        ' The header is UnshortendedURL then the input header. A found short URL gives its final
        ' URL, then the line.
        Assert.Equal({"UnshortendedURL|Tweet", "https://www.example.org/1|see http://bit.ly/fr1 now"}, R(P("x.txt")))
        ' A line with no short URL goes to the second file, prefixed "0 URLs".
        Assert.Equal({"0 URLs|no link"}, R(P("f.txt")))
        ' Services 0, 2 and 3 must give the final URL whether a page is there or not; service 1 is
        ' not run here.
        For Each iService As Integer In {0, 2, 3}
            Dim sLine As String = "http://bit.ly/fr" & (iService + 2) & " x"
            ResultsFilesProcessing.s_ExpandShortURLs(W("s.txt", sLine), "http://bit.ly/", 0, iService, P("y.txt"), P("g.txt"), frm)
            Assert.Equal({"https://www.example.org/" & (iService + 2) & "|" & sLine}, R(P("y.txt")))
        Next
    End Sub

    ' ---- rules and error paths the jobs rest on ----

    <Fact>
    Public Sub IndicatorJobsStopWithAMessageWhenTheirFilesAreMissing()
        W("n/set-g1.txt", "cats")
        W("n/set-g1. Bing long results.txt", "http://a.example/|A|cats|s")
        W("n/lonely. Bing long results.txt", "http://a.example/|A|cats|s")
        ' set-g1 has no set-world query file, so the job stops with a message.
        ResultsFilesProcessing.CalculategMnlcsNpcForWebSearchesInStructuredFilenames(P("n"), P("d.txt"), P("r.txt"))
        Assert.Contains(dlg.Messages, Function(s) s.StartsWith("Error! No world query file"))
        ' lonely. Bing long results.txt has no query file, so this job stops too, and neither job
        ' writes its outputs.
        ResultsFilesProcessing.CalculategMNCSForWebSearchesInFolder(P("n"), P("d.txt"), P("r.txt"))
        Assert.Contains(dlg.Messages, Function(s) s.StartsWith("Error! Can't find query file"))
        Assert.False(File.Exists(P("d.txt")) OrElse File.Exists(P("r.txt")))
    End Sub

    <Fact>
    Public Sub LongResultsQueriesMissingFromTheQueryFileAreReportedAndSkipped()
        dlg.Replies.Enqueue("No")
        ' The bracket part of "cats [x]" is dropped to match the query. birds, missing from the
        ' query file, is reported once although it has two results.
        ResultsFilesProcessing.CalculategMNCSForWebSearchesInFile(W("q.txt", "cats"), W("lr.txt", "http://a.example/|A|cats [x]|s", "http://b.example/|B|birds|s", "http://c.example/|C|birds|s"), P("d.txt"), P("r.txt"))
        Assert.Single(dlg.Messages, Function(s) s.Contains("could not be found"))
        Assert.Contains(R(P("d.txt")), Function(s) s.EndsWith("cats|1|1|1|1|1|0.000000|0.000000|0.000000|0.000000|0.000000") OrElse s.Contains("|cats|1|1|1|1|1|"))
    End Sub

    <Fact>
    Public Sub RawDataHeaderIsSkippedAndNegativeValuesCountAsZero()
        ResultsFilesProcessing.CalculategMNCSForColumnInFile(W("f-world.txt", "5", "-1", "x|", "7"), 1, P("d.txt"), P("r.txt"), frm)
        Dim sRaw() As String = R(P("d.txt")).Skip(1).Select(Function(s) s.Split("|"c)(2)).ToArray()
        ' The first line, 5, is a number and counts as data; -1 and the text x both become 0.
        Assert.Equal({"5", "0", "0", "7"}, sRaw)
    End Sub

    <Fact>
    Public Sub ResultsFileNamesDeriveFromTheLastDot()
        ' "a.b. Bing long results.txt" gives query file a.b.txt and the short results name with
        ' long replaced by short.
        Assert.Equal("a.b.txt", ResultsFilesProcessing.s_QueryFilename("a.b. Bing long results.txt"))
        Assert.Equal("a.b. Bing short results.txt", ResultsFilesProcessing.s_ShortResultsFilename("a.b. Bing long results.txt"))
        ' A name whose only dot is the extension's gives an empty query file name.
        Assert.Equal("", ResultsFilesProcessing.s_QueryFilename("nodots long results.txt"))
    End Sub

    <Fact>
    Public Sub JobsThatNeedMoreInputSayWhyAndWriteNothing()
        ' "only|one" has one pipe where two are needed, so a message is shown and no output is
        ' written.
        ResultsFilesProcessing.ModifyLSFToHelpIdentifyLinkTypes(W("lsf.txt", "|http://a/"), "only|one", P("out.txt"))
        Assert.Contains(dlg.Messages, Function(s) s.StartsWith("Fatal error! 2 pipes expected"))
        Assert.False(File.Exists(P("out.txt")))
        W("one/a. Bing long results.txt", "http://a/|A|q|s")
        ResultsFilesProcessing.LongResultsCompareOverlapsAndOrder(P("one"), P("m.txt"), P("t.txt"), P("a.txt"))
        ' A folder with one long results file is refused with a message.
        Assert.Contains(dlg.Messages, Function(s) s.StartsWith("At least 2 long results files are needed but only 1 found"))
    End Sub

    <Fact>
    Public Sub LineFiltersFollowTheirCaseRules()
        Dim sIn As String = W("in.txt", "Head", "Apple", "apple", "pear")
        ' With the first two flags False, no header is kept and case matters, so only "apple"
        ' matches.
        Assert.Equal(1, modBasicFileOperations.i_MakeNewFileFromAllLinesMatching({sIn}, "apple", False, False, True, P("cs.txt"), frm))
        Assert.Equal({"apple"}, R(P("cs.txt")))
        ' With the third flag False, the lines without apple in any case are written.
        modBasicFileOperations.i_MakeNewFileFromAllLinesMatching({sIn}, "apple", True, True, False, P("not.txt"), frm)
        Assert.Equal({"Head", "pear"}, R(P("not.txt")))
        ' Terms here match case-sensitively, so APPLE matches nothing.
        modBasicFileOperations.SplitTextFileInTwo(sIn, {"", "APPLE"}, 1, P("m.txt"), P("n.txt"))
        Assert.Empty(R(P("m.txt")))
    End Sub

    <Fact>
    Public Sub NgramsStopAtPunctuationAndUnderscoresJoinWords()
        modBasicFileOperations.CountFreqOfNgramsInColN(W("in.txt", "t", "big. red dog", "big_red; dog"), 0, 2, True, True, P("n.txt"), frm)
        Assert.Equal({"Term|Freq", "big red|1", "red dog|1"}, R(P("n.txt")))
    End Sub

    <Fact>
    Public Sub CountsOfFile2LinesMatchAnyOrAllColumns()
        Dim sIn1 As String = W("c.txt", "apple fruit salad", "apple pie")
        Dim sIn2 As String = W("t.txt", "term|kind", "apple|fruit")
        ' Matching any column counts both lines holding apple; matching all columns counts only
        ' the line that also holds fruit.
        modBasicFileOperations.CountContentOfColInFile1With2ColsInFile2(sIn1, 1, sIn2, 1, "", 2, "", -1, "", False, True, P("any.txt"))
        modBasicFileOperations.CountContentOfColInFile1With2ColsInFile2(sIn1, 1, sIn2, 1, "", 2, "", -1, "", False, False, P("all.txt"))
        Assert.Equal("apple|fruit|2", R(P("any.txt"))(1))
        Assert.Equal("apple|fruit|1", R(P("all.txt"))(1))
    End Sub

    <Fact>
    Public Sub CountsMatchCurlyApostrophesAndSkipFile2LinesWithoutTheColumn()
        Dim sIts As String = "it" & ChrW(8217) & "s"
        Dim sIn2 As String = W("t.txt", "kind|term", "a|" & sIts, "b")
        ' The curly apostrophe matches as written. The line "b" of t.txt, lacking column 2, is
        ' left out of the output.
        modBasicFileOperations.CountContentOfColInFile1With2ColsInFile2(W("c.txt", sIts & " good", "bad"), 1, sIn2, 2, "", 0, "", -1, "", False, False, P("n.txt"))
        Assert.Equal({"kind|term|Matches", "a|" & sIts & "|1"}, R(P("n.txt")))
    End Sub

    <Fact>
    Public Sub StructuredIndicatorNeedsTxtFilesAndAGroupFileForEachWorldFile()
        Directory.CreateDirectory(P("e"))
        ' An empty folder is the first error, and a world file with no group file the second;
        ' neither run writes d.txt.
        ResultsFilesProcessing.CalculategMNCSForColumnInFilesInFolderStructuredFilenames(PW("e"), 2, "*-world.txt", "*.txt", P("d.txt"), P("r.txt"), frm)
        W("e/f-world.txt", "id|cites", "a|1")
        ResultsFilesProcessing.CalculategMNCSForColumnInFilesInFolderStructuredFilenames(PW("e"), 2, "*-world.txt", "*.txt", P("d.txt"), P("r.txt"), frm)
        Assert.Equal(2, dlg.Messages.Count)
        Assert.StartsWith("Error! No files ending in .txt", dlg.Messages(0))
        Assert.StartsWith("No group files error!", dlg.Messages(1))
        Assert.False(File.Exists(P("d.txt")))
    End Sub

    <Fact>
    Public Sub LinkTargetQueriesMatchByTheirStars()
        ResultsFilesProcessing.CountLinkTargetsMatchingStrings(W("t.txt", "|b.example/a.pdf", "|www.b.example/x", "|b.example.org/y", "http://p.example/|1"),
            {"b.example", "*b.example", "b.example*", "*example*", "b.example/a*"}, {"pdf"}, P("c.txt"))
        Assert.Equal("http://p.example/|1|2|2|3|1|1", R(P("c.txt"))(1))
    End Sub

    <Fact>
    Public Sub LongResultsQueriesReducedToTheirCore()
        Dim sIn As String = W("lr.txt", "http://a.example/|A|cats site:ac.uk dogs [2020]|s", "http://b.example/|B|cats site:ac.uk birds [2021]|s")
        For Each iType As Integer In {3, 4, 5}
            ' Query types 3, 4 and 5 reduce the query in different ways, each writing its own
            ' counts file.
            ResultsFilesProcessing.SummariseLongResultsSearches(sIn, iType, P(iType & ".txt"), P("u.txt"), False, False)
        Next
        ' Type 3 cuts after the site: term, type 4 keeps the text before it, and type 5 drops only
        ' the bracketed part.
        Assert.Equal({"2|cats site:ac.uk", "2|cats", "1|cats site:ac.uk dogs", "1|cats site:ac.uk birds"}, R(P("3.txt")).Concat(R(P("4.txt"))).Concat(R(P("5.txt"))).ToArray())
    End Sub

    <Fact>
    Public Sub FolderJobsWithTooFewFilesWriteNothingAndFlatteningGoesOnPastAFolderItCannotDelete()
        W("one/a.txt", "x")
        ' A folder of one file writes nothing, and neither does an empty folder for the n-gram
        ' job.
        modBasicFileOperations.MergeFolderAddingFilenameToCol1(P("one"), P("m.txt"))
        modBasicFileOperations.CountFreqOfNgramsInColNFolder(Directory.CreateDirectory(P("none")).FullName, 0, 2, True, False, 1, P("n.txt"), frm)
        Assert.False(File.Exists(P("m.txt")) OrElse File.Exists(P("n.txt")))
        W("fl/s1/b.txt", "x")
        W("fl/s1/deeper/c.txt", "y")
        W("fl/s2/d.txt", "z")
        ' s1 holds b.txt and deeper/c.txt, so b.txt is moved but s1 can't be deleted while deeper
        ' remains, giving one Error message. d.txt from s2 is moved too, 2 in all.
        Assert.Equal(2, modBasicFileOperations.i_ExtractFilesFromSubfoldersAndDeleteSubfolders(PW("fl"), "*.txt", 1))
        Assert.True(File.Exists(P("fl/b.txt")) AndAlso File.Exists(P("fl/d.txt")) AndAlso Directory.Exists(P("fl/s1/deeper")))
        Assert.Single(dlg.Messages, Function(s) s.StartsWith("Error "))
    End Sub

    <Fact>
    Public Sub EachShortUrlOfALineIsExpandedAndOneLeadingNowhereKeepsItsStatus()
        Dim sWeb As String = Path.Combine(Environment.GetEnvironmentVariable("PELNEREL_WEB_ROOT"), "bit.ly")
        Directory.CreateDirectory(sWeb)
        File.AppendAllText(Path.Combine(sWeb, "_redirects.txt"), "/frm1" & vbTab & "http://www.example.org/m1" & vbLf)
        Directory.CreateDirectory(Path.Combine(sWeb, "..", "www.example.org"))
        File.WriteAllText(Path.Combine(sWeb, "..", "www.example.org", "m1"), "<html></html>")
        Const sLine As String = "http://bit.ly/frm1 and http://bit.ly/frgone"
        ResultsFilesProcessing.s_ExpandShortURLs(W("t.txt", sLine), "http://bit.ly/", 0, 0, P("x.txt"), P("f.txt"), frm)
        ' Each short URL in a line gives a line of its own. frgone has no redirect and keeps 404
        ' with its URL.
        Assert.Equal({"http://www.example.org/m1|" & sLine, "404 http://bit.ly/frgone|" & sLine}, R(P("x.txt")))
        ' A line with at least one short URL does not reach the second file.
        Assert.Empty(R(P("f.txt")))
    End Sub

End Class
