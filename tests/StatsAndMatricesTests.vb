' Each test writes small tab-separated inputs with W, runs one job, and reads the output back
' through R, so expected lines can be written with "|" for a tab and compared whole. xUnit builds
' a new instance for every test, so each test gets its own temporary folder, Search form and
' DialogAnswers, and disposes them afterwards. Tests that go through a menu item queue file names,
' texts and replies on dlg before PerformClick, and read what the job reported from dlg.Messages.
' Messages shown by jobs called directly are read from dlg.Messages too. Jobs that take a form are
' given frm.
Imports System.IO
Imports PelneRel

''' <summary>
''' The statistics and matrices jobs through their module Subs, with a real Search form where the
''' job takes one, on small files written to a temporary folder.
''' </summary>
Public Class StatsAndMatricesTests
    Implements IDisposable

    ''' <summary>
    ''' Format "N" gives 32 hex digits with no hyphens, so every instance gets its own folder under
    ''' the system temp path; Dispose deletes it together with its contents.
    ''' </summary>
    Private ReadOnly sDir As String = Path.Combine(Path.GetTempPath(), "stats" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' One Search per test: jobs with a form parameter receive it, and menu tests click its items.
    ''' </summary>
    Private ReadOnly frm As New Search
    ''' <summary>
    ''' Holds the queued answers and collects the messages shown; like frm, it is built by the field
    ''' initialisers before the constructor body runs.
    ''' </summary>
    Private ReadOnly dlg As New DialogAnswers

    ''' <summary>
    ''' xUnit calls this before each test and Dispose after it.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory(sDir)
        ' Mono's file dialogs stop answering when the folder they showed last is gone.
        frm.ofdOpenFileDialog.InitialDirectory = sDir
        frm.sfdSaveFileDialog.InitialDirectory = sDir
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The dialog answers are released first, then the form. Only then is the folder deleted,
        ' recursively, with every file the jobs left in it.
        dlg.Dispose()
        frm.Dispose()
        Directory.Delete(sDir, True)
    End Sub

    ''' <summary>Writes a file of lines, "|" standing for a tab.</summary>
    Private Function W(ByVal sName As String, ByVal ParamArray sLines() As String) As String
        Dim sPath As String = P(sName)
        ' Missing parent folders are created, so names such as "folder/a.txt" or "res/a.txt" work
        ' without setup.
        Directory.CreateDirectory(Path.GetDirectoryName(sPath))
        ' Each "|" becomes a tab: "a|1" is written as a, tab, 1, so a test value can't hold a
        ' literal bar. An empty argument becomes an empty line.
        File.WriteAllLines(sPath, sLines.Select(Function(s) s.Replace("|", vbTab)))
        Return sPath
    End Function

    Private Function P(ByVal sName As String) As String
        ' Every path a test names, whether input or output, resolves inside this instance's
        ' folder.
        Return Path.Combine(sDir, sName)
    End Function

    ''' <summary>Writes the same small picture under each name.</summary>
    Private Sub SamePictures(ByVal ParamArray sNames() As String)
        ' One 2×2 bitmap is saved under every name, so the files have equal content. Callers use
        ' this for pictures the jobs must treat as duplicates.
        Using bmImage As New System.Drawing.Bitmap(2, 2)
            For Each sName As String In sNames
                Directory.CreateDirectory(Path.GetDirectoryName(P(sName)))
                bmImage.Save(P(sName))
            Next
        End Using
    End Sub

    ''' <summary>The lines of a written file, tabs shown as "|".</summary>
    Private Function R(ByVal sPath As String) As String()
        Return File.ReadAllLines(sPath).Select(Function(s) s.Replace(vbTab, "|")).ToArray()
    End Function

    <Fact>
    Public Sub FrequencyTableCountsEachNumberInFirstSeenOrder()
        ' The input 3, 1, 3, blank, 2.4 gives 3 twice, then 1 and 2 once each, in order of first
        ' appearance. The blank line is not counted, and 2.4 is tallied as 2.
        Stats.MakeFrequencyTableOfListOfNumbers(W("in.txt", "3", "1", "3", "", "2.4"), P("out.txt"))
        Assert.Equal({"3|2", "1|1", "2|1"}, R(P("out.txt")))
    End Sub

    <Fact>
    Public Sub CorrelationsPerTextGroupAverageTiedRanks()
        ' Columns are zero-based here: 1 and 2 hold x and y, 0 holds the group, and the header is
        ' not read as data. Group b has only two points, rising together, so both of its
        ' coefficients are exactly 1 and its means are 1.5 and 2.
        Stats.CorrelateByText(W("in.txt", "group|x|y", "a|1|2", "a|2|2", "a|3|5", "a|4|4", "b|1|1", "b|2|3"), 1, 2, 0, False, P("out.txt"))
        ' Group a: Pearson 4.5 / √33.75; Spearman of the ranks 1..4 with 1.5, 1.5, 4, 3 is 3.5 / √22.5.
        Assert.Equal({"Group|SampleSize|mean1|mean2|Pearson|Spearman", "a|4|2.5000|3.2500|0.7746|0.7379", "b|2|1.5000|2.0000|1.0000|1.0000"}, R(P("out.txt")))
    End Sub

    <Fact>
    Public Sub CorrelationsBetweenColumnsOfEveryFileInAFolder()
        W("folder/a.txt", "id|year|x|y", "1|2019|1|2", "2|2019|2|2", "3|2020|3|5", "4|2020|4|4")
        ' Here "3,4" counts from 1, naming x and y. The call returns 1 for the one file read. The
        ' row repeats group a's figures to six places: x ranks 1 to 4 against y's 1.5, 1.5, 4, 3,
        ' giving 3.5 / √22.5 = 0.737865.
        Assert.Equal(1, Stats.i_CorrelateFileColumnsAllFiles(P("folder"), "*.txt", 1, 0, 0, "3,4", 0, 0, False, P("out.txt"), frm))
        Assert.Equal({"File|Rows|x y Spearman|x y Pearson", P("folder/a.txt") & "|4|0.737865|0.774597"}, R(P("out.txt")))
        ' With an abstract minimum, a short row lacking the abstract column is left out.
        W("abs/a.txt", "id|year|x|y|abstract", "1|2019|1|2|abc", "2|2019|2|2|abc", "3|2020|3|5|abc", "5|2020|9|1", "4|2020|4|4|abc")
        ' The same four complete rows are kept, so the coefficients don't change; the pair 9, 1
        ' would move both of them. Only the second output line is checked.
        Stats.i_CorrelateFileColumnsAllFiles(P("abs"), "*.txt", 1, 0, 0, "3,4", 4, 3, False, P("out2.txt"), frm)
        Assert.Equal(P("abs/a.txt") & "|4|0.737865|0.774597", R(P("out2.txt"))(1))
    End Sub

    <Fact>
    Public Sub AveragedRaterColumnsCorrelateWithTheLastColumnLeavingOutMissingScores()
        ' Row c keeps its two real scores, and its all-column mean is (3 + 3) / 2 = 3. The
        ' averages 1.33, 2, 3 and 3.33 then rank 1 to 4, like r1 alone, and give 0.948683 again,
        ' as the last line shows. With -1 averaged in, c would be 1.67, rank second, and change
        ' that figure.
        Stats.RandomlyAverageColumnsAndCorrelate(W("in.txt", "id|r1|r2|r3|target", "a|1|2|1|1", "b|2|1|3|2", "c|3|3|-1|3", "d|4|4|2|3"), 1, -1, P("out.txt"), frm)
        ' Averaging r1 and r2 gives 1.5, 1.5, 3, 4, which rank 1.5, 1.5, 3, 4 against the target's
        ' 1, 2, 3.5, 3.5: 4 / √(4.5 × 4.5) = 0.888889.
        Dim sOut() As String = R(P("out.txt"))
        ' Ties in the target share rank 3.5: 4.5 / √22.5 for the first column; the third column's
        ' missing score leaves rows a, b and d.
        Assert.Equal({"Columns|List|Spearman", "1|1|0.948683", "1|2|0.737865", "1|3|0.500000", "2|1,2|0.888889"}, sOut.Take(5).ToArray())
        ' After the first five lines only membership is checked, so the order of the remaining
        ' column lists is not pinned by this test.
        Assert.Contains("2|1,3|1.000000", sOut)
        Assert.Equal("3|All:1,2,3|0.948683", sOut.Last())
    End Sub

    <Fact>
    Public Sub CrossTabulationPutsEachValueAtItsRowAndColumn()
        ' The arguments are zero-based columns for the row key, the column key and the value. The
        ' header line is skipped and the headings appear in first-seen order. r2 has no c2 value,
        ' so its cell is empty.
        Stats.CrossTabulateThreeCols(W("in.txt", "r|c|d", "r1|c1|5", "r1|c2|6", "r2|c1|7"), 0, 1, 2, P("out.txt"))
        Assert.Equal({"|c1|c2", "r1|5|6", "r2|7|"}, R(P("out.txt")))
        ' With the row key right of the data, a short row lacking it is left out.
        Stats.CrossTabulateThreeCols(W("in2.txt", "d|c|r", "5|c1|r1", "6|c2|r1", "8|c1", "7|c1|r2"), 2, 1, 0, P("out2.txt"))
        ' The keys are found by index, not by position in the line, so the reordered file gives
        ' the same table.
        Assert.Equal({"|c1|c2", "r1|5|6", "r2|7|"}, R(P("out2.txt")))
    End Sub

    <Fact>
    Public Sub SummaryByGroupIgnoresMinusOne()
        ' Group column 0, where x holds 1, 3, 2 and -1. Leaving -1 out, All has n 3, mean and
        ' median 2, and sample SD √((1 + 1 + 0) / 2) = 1; its two limits sit 2.4826 either side of
        ' the mean. Group a keeps 1 and 3, with mean 2 and SD √2 = 1.4142, and b has its single 2.
        Stats.SummariseColsByCol(W("in.txt", "g|x", "a|1", "a|3", "b|2", "a|-1"), 1, 1, 0, 1, P("out.txt"))
        Dim sOut() As String = R(P("out.txt"))
        Assert.StartsWith("All|3|2.0000|2.0000|1.0000|0.0000|0.3750|-0.4826|4.4826|", sOut(1))
        Assert.StartsWith("a|2|2.0000|2.0000|1.4142|", sOut(2))
        Assert.StartsWith("b|1|2.0000|", sOut(3))
    End Sub

    <Fact>
    Public Sub CountsOfEmptyZeroAndPositiveCells()
        Dim iEmpty, iNotEmpty, iValid, iLines, iZeros, iPositive, iNotNull As Integer
        ' Column 2 counts from 1, with a header. Of the four data lines, a's 0 and c's 2 are not
        ' empty and b's blank is empty. d has no second field, so it counts as a line but is
        ' neither empty nor valid: 1, 2, 3, 4.
        Stats.CountEmptyColumnsInFile(W("in.txt", "h|v", "a|0", "b|", "c|2", "d"), 2, True, iEmpty, iNotEmpty, iValid, iLines)
        Assert.Equal({1, 2, 3, 4}, {iEmpty, iNotEmpty, iValid, iLines})
        ' In the same file, 0 is a zero, 2 is a positive, and both count as not null; b's blank
        ' cell is neither. iValid and iLines are overwritten here but not checked.
        Stats.CountZerosInFile(P("in.txt"), 2, True, iZeros, iPositive, iValid, iNotNull, iLines)
        Assert.Equal({1, 1, 2}, {iZeros, iPositive, iNotNull})
    End Sub

    <Fact>
    Public Sub SortOnAWholeNumberColumnKeepsTheHeader()
        ' Column 2 counts from 1 and the header stays on top. The rows run 33, 10, 2, largest
        ' first; putting 10 ahead of 2 shows the values compare as numbers, because descending
        ' text would put "2" before "10".
        Stats.SortFileOnColumnIntegers(W("in.txt", "h|n", "a|10", "b|2", "c|33"), 2, True, False, P("out.txt"))
        Assert.Equal({"h|n", "c|33", "a|10", "b|2"}, R(P("out.txt")))
    End Sub

    <Fact>
    Public Sub LinkListToPajekWithActualCounts()
        ' The third column holds link counts. The job numbers the vertices b 1, a 2, c 3, and
        ' lists arcs by source, then target. The _actualnumbers file, named by inserting that text
        ' before the extension, keeps the counts. out.net scales them so the largest, 4 for a to
        ' c, becomes width 10.0.
        Matrices.ConvertColumnsToPajek(W("in.txt", "a|b|2", "b|c|1", "a|c|4"), 3, P("out.net"), False)
        Assert.Equal({"*Vertices 3", " 1 ""b""", " 2 ""a""", " 3 ""c""", "*Arcs", " 1 3 1 ic Black", " 2 1 2 ic Black", " 2 3 4 ic Black"}, R(P("out_actualnumbers.net")))
        Assert.Contains(" 2 3 10.0 ic Black", R(P("out.net")))
    End Sub

    <Fact>
    Public Sub LinkListToPajekWithWidthsScaledToTheMostRepeatedLink()
        ' The arrays count from 1 and entry 0 is unused: three names and four links, 1→2, 2→3,
        ' 1→2, 1→2. Repeats merge, so 1→2 has 3 and 2→3 has 1. The widths run 10 × 1 / 3 = 3.3
        ' against the top link's 10.0. Skip(4) passes the vertex header and the three vertex
        ' lines.
        Matrices.SaveLinkListToPajekFile2("links", {"", "a", "b", "c"}, {0, 1, 1, 1}, 3, {0, 1, 2, 1, 1}, {0, 2, 3, 2, 2}, 4, P("raw.net"), False, False, True)
        Assert.Equal({"*arcs", " 1 2 10.0 ic Black", " 2 3 3.3 ic Black"}, R(P("raw.net")).Skip(4))
        ' The first True switches to log scaling: 10 × ln(1 + 1) / ln(1 + 3) = 10 × ln 2 / (2 ln
        ' 2) = 5.0 for the single link, while the most repeated link stays at 10.0.
        Matrices.SaveLinkListToPajekFile2("links", {"", "a", "b", "c"}, {0, 1, 1, 1}, 3, {0, 1, 2, 1, 1}, {0, 2, 3, 2, 2}, 4, P("log.net"), True, False, True)
        Assert.Equal({"*arcs", " 1 2 10.0 ic Black", " 2 3 5.0 ic Black"}, R(P("log.net")).Skip(4))
    End Sub

    <Fact>
    Public Sub UnconnectedNodesAreRemovedAndListed()
        ' b has no arc, so it goes to removed.txt with its quotes. c is renumbered from 3 to 2 and
        ' its arc follows; the arc is rewritten with two spaces before the value.
        Matrices.RemoveUnconnectedNodesFromPajek(W("in.net", "*Vertices 3", "1 ""a""", "2 ""b""", "3 ""c""", "*Arcs", "1 3 1"), P("out.net"), P("removed.txt"))
        Assert.Equal({"*Vertices 2", "1 ""a""", "2 ""c""", "*Arcs", "1 2  1"}, R(P("out.net")))
        Assert.Equal({"""b"""}, R(P("removed.txt")))
    End Sub

    <Fact>
    Public Sub SiteLinksWithoutSelfLinksFromALinkStructureFile()
        modSiteNameExtractionAndSiteADMs.LoadAndSaveLinkStructureFileExcludingSiteSelfLinksSiteADM(W("in.txt", "|http://www.b.com/y", "|http://www.a.com/z", "|http://www.b.com/q", "http://www.a.com/x.html|1", "|http://www.c.org/", "|http://b.com/r", "http://www.b.com/y|1"), P("out.txt"))
        Assert.Equal({"|b.com", "|b.com", "a.com|1", "|c.org", "b.com|1"}, R(P("out.txt")))
    End Sub

    <Fact>
    Public Sub TopLevelDomainsOfUrlsAndDomains()
        modSiteNameExtractionAndSiteADMs.ExtractTLDsAndSTLDsFromURLsOrDomains(W("in.txt", "http://www.a.co.uk/x", "b.com"), P("out.txt"))
        Assert.Equal({"http://www.a.co.uk/x|uk|co.uk", "b.com|com|com"}, R(P("out.txt")))
    End Sub

    <Fact>
    Public Sub LinesWhoseFirstFieldEndsWithTheText()
        ' Mode 1 matches only when the first field ends with the text, so apple and pineapple are
        ' kept and apples is not.
        modSiteNameExtractionAndSiteADMs.CopyLinesInFileContainingText(W("in.txt", "apple|1", "pear|2", "pineapple|3", "apples|4"), P("out.txt"), "apple", 1)
        Assert.Equal({"apple|1", "pineapple|3"}, R(P("out.txt")))
        ' Mode 0 matches the text anywhere, so apples is kept as well, while pear never matches.
        modSiteNameExtractionAndSiteADMs.CopyLinesInFileContainingText(P("in.txt"), P("any.txt"), "apple", 0)
        Assert.Equal({"apple|1", "pineapple|3", "apples|4"}, R(P("any.txt")))
    End Sub

    <Fact>
    Public Sub RecordsSplitByLanguageWordListsPerID()
        ' Text column 1 and ID column 0 come first, then the English and the other word list. The
        ' choice is made per ID: "is here" holds a single listed word but goes with the other ID 1
        ' line. The header is written only to the second file.
        LanguageClassification.LanguageID(W("in.txt", "id|text", "1|the cat and dog", "2|el gato y la casa", "1|is here"), 1, 0, "the,and,is", "el,la,y", P("en.txt"), P("other.txt"))
        Assert.Equal({"1|the cat and dog", "1|is here"}, R(P("en.txt")))
        Assert.Equal({"id|text", "2|el gato y la casa"}, R(P("other.txt")))
    End Sub

    <Fact>
    Public Sub AverageImageOfAFolder()
        Directory.CreateDirectory(P("images"))
        Dim cColours() As System.Drawing.Color = {System.Drawing.Color.FromArgb(96, 0, 200), System.Drawing.Color.FromArgb(200, 48, 0)}
        For i As Integer = 0 To 1
            Using bmImage As New System.Drawing.Bitmap(2, 2)
                For iPixel As Integer = 0 To 3
                    bmImage.SetPixel(iPixel Mod 2, iPixel \ 2, cColours(i))
                Next
                bmImage.Save(P("images/" & i & ".gif"), System.Drawing.Imaging.ImageFormat.Gif)
            End Using
        Next i
        ' The two solid 2×2 GIFs are averaged channel by channel: (96 + 200) / 2 = 148, (0 + 48) /
        ' 2 = 24 and (200 + 0) / 2 = 100 at every pixel, so checking one pixel is enough.
        Images.AverageImagesInFolder(P("images"), 2, 2, P("average.png"))
        Using bmAverage As New System.Drawing.Bitmap(P("average.png"))
            Assert.Equal(System.Drawing.Color.FromArgb(148, 24, 100).ToArgb(), bmAverage.GetPixel(1, 1).ToArgb())
        End Using
    End Sub

    <Fact>
    Public Sub SpssDescriptivesToMeanAndLimits()
        ' Fields one and two name the variables, and the mean sits in the fifth field, as do the
        ' two bounds on their rows. The Median row adds nothing, and All joins the three values as
        ' mean (lower, upper).
        Stats.ExtractSPSSDescriptives(W("in.txt", "Descriptives", "Gender|Score|Mean||12.5", "||95% Confidence Interval for Mean|Lower Bound|10.1", "|||Upper Bound|14.9", "||Median||12"), P("out.txt"))
        Assert.Equal({"FirstVar|SecondVar|Mean|Lower95|Upper95|All", "Gender|Score|12.5|10.1|14.9|12.5 (10.1, 14.9)"}, R(P("out.txt")))
    End Sub

    <Fact>
    Public Sub SpssDescriptivesSkipAShortRowNamingAVariable()
        ' Height's row has a blank first field and takes Gender from the row before it. The Age
        ' row ends at Mean with no value, so Age gets no output line and its row does not disturb
        ' Height's mean and bounds.
        Stats.ExtractSPSSDescriptives(W("in.txt", "Descriptives", "Gender|Score|Mean||12.5", "||95% Confidence Interval for Mean|Lower Bound|10.1", "|||Upper Bound|14.9",
                                                  "|Age|Mean", "|Height|Mean||170", "||95% Confidence Interval for Mean|Lower Bound|165", "|||Upper Bound|175"), P("out.txt"))
        Assert.Equal({"FirstVar|SecondVar|Mean|Lower95|Upper95|All", "Gender|Score|12.5|10.1|14.9|12.5 (10.1, 14.9)", "Gender|Height|170|165|175|170 (165, 175)"}, R(P("out.txt")))
    End Sub

    <Fact>
    Public Sub GeometricMeansOfAColumnInEachFile()
        ' Column "2" counts from 1 and names n. For b.txt, 1 and -1 become ln 2 and ln 1, whose
        ' mean of ln 2 / 2 gives √2 - 1 = 0.414. Records counts both rows, the negative included.
        Stats.GeometricMeanAllFiles({W("a.txt", "id|n", "a|0", "b|3"), W("b.txt", "id|n", "a|1", "b|-1")}, "2", P("out.txt"))
        ' exp(mean ln(1 + x)) - 1: (ln 1 + ln 4) / 2 = ln 2; a negative counts as zero.
        Assert.Equal({"File|Records|n", P("a.txt") & "|2|1.000", P("b.txt") & "|2|0.414"}, R(P("out.txt")))
    End Sub

    <Fact>
    Public Sub ShareOfNonzeroRowsPerGroup()
        ' Group column 0 and count columns 1 to 2. For a, n1 is nonzero on one of two rows and n2
        ' on the other, so both shares are 0.5000. Every a row has some nonzero count, so
        ' AnyNonZero is 2 of 2; b's single row has none.
        Stats.ProportionNonzeroColsNMbyA(W("in.txt", "g|n1|n2", "a|0|1", "a|2|0", "b|0|0"), 0, 1, 2, P("out.txt"))
        Assert.Equal({"g|TextCount|n1|n2|n1_p|n2_p|AnyNonZero|AnyNonZero_p", "a|2|1|1|0.5000|0.5000|2|1.0000", "b|1|0|0|0.0000|0.0000|0|0.0000"}, R(P("out.txt")))
    End Sub

    <Fact>
    Public Sub WeightedTallyOfSecondaryItemsInEachMainGroup()
        ' Main column 0, secondary column 1, weight column 2. a has two distinct secondaries, x
        ' weighted 1 + 2 = 3 and y weighted 0.5, so its sum is 3.5. Each secondary follows on the
        ' same line as a name and total pair.
        Stats.CountWeightedEntriesByCol(W("in.txt", "m|s|w", "a|x|1", "a|y|0.5", "a|x|2", "b|x|1"), 0, 1, 2, P("out.txt"))
        Assert.Equal({"Item|Fields|Weighted sum|Field|Sum", "a|2|3.500|x|3.000|y|0.500", "b|1|1.000|x|1.000"}, R(P("out.txt")))
    End Sub

    <Fact>
    Public Sub CoOccurrenceNetworkCountsPairsOnTheSameLine()
        Dim sMsg As String = ""
        ' Every pair of items on a line is a link. The line a, b, c gives ab, ac and bc, and the
        ' line a, b adds ab again, 4 in all, so the undirected edge 1 2 has weight 2. sMsg is
        ' filled by reference.
        Matrices.ConvertSourceTargetListColsToPajek(W("in.txt", "a|b|c", "a|b"), "", P("out.net"), sMsg)
        Assert.Equal("3 nodes and 4 links (including duplicate links)", sMsg)
        Assert.Equal({"*Vertices 3", " 1 ""a""", " 2 ""b""", " 3 ""c""", "*Edges", " 1 2 2 ic Black", " 1 3 1 ic Black", " 2 3 1 ic Black"}, R(P("out.net")))
        ' From the menu, lines of one item give no network, and no "Finished".
        dlg.FileNames.Enqueue(W("lone.txt", "a", "b"))
        dlg.FileNames.Enqueue(P("lone.net"))
        frm.mnuMatricesCoOccurrenceToPajek.PerformClick()
        Assert.Equal({"No links - can't create network!"}, dlg.Messages)
    End Sub

    <Fact>
    Public Sub SquareMatrixToPajekWithRawCounts()
        ' The first line holds the column labels, and each other line starts with its row label.
        ' Every cell, the diagonal included, becomes an arc, and the raw file keeps the cell
        ' values.
        Matrices.ConvertMatrixToPajekNetwork(W("in.txt", "|x|y", "x|5|2", "y|2|3"), P("scaled.net"), P("raw.net"))
        Assert.Equal({"*Vertices 2", " 1 ""x""", " 2 ""y""", "*Arcs", " 1 1 5 ic Black", " 1 2 2 ic Black", " 2 1 2 ic Black", " 2 2 3 ic Black"}, R(P("raw.net")))
    End Sub

    <Fact>
    Public Sub SourcesAndTargetsOfTheLinksCounted()
        ' Each source line counts once, whatever number of targets gathered under it, so a.com/
        ' and b.com/1 have 1 each. c.com/ is a target under both sources and has 2.
        modSiteNameExtractionAndSiteADMs.CountSourcesAndTargetsOfLinksFromLinkStructureFile(W("in.txt", "|http://b.com/1", "|http://c.com/", "http://a.com/|1", "|http://c.com/", "http://b.com/1|1"), P("sources.txt"), P("targets.txt"))
        Assert.Equal({"Freq|Link Source", "1|http://b.com/1", "1|http://a.com/"}, R(P("sources.txt")))
        Assert.Equal({"Freq|Link target", "1|http://b.com/1", "2|http://c.com/"}, R(P("targets.txt")))
    End Sub

    <Fact>
    Public Sub SourcesAndTargetsOfALinkFileEndingInABlankLine()
        ' Only the sources file is checked: the blank last line adds no empty source.
        modSiteNameExtractionAndSiteADMs.CountSourcesAndTargetsOfLinksFromLinkStructureFile(W("in.txt", "|http://c.com/", "http://a.com/|1", ""), P("sources.txt"), P("targets.txt"))
        Assert.Equal({"Freq|Link Source", "1|http://a.com/"}, R(P("sources.txt")))
    End Sub

    <Fact>
    Public Sub ColinkSearchesForEachPairOfDomains()
        ' Each unordered pair appears once, in list order, excluding both sites, so 3 domains give
        ' 3 × 2 / 2 = 3 colink searches. One site: search per domain follows.
        modSiteNameExtractionAndSiteADMs.MakeColinkSearchFileFromLinkList(W("in.txt", "a.com", "b.com", "c.com"), P("out.txt"))
        Assert.Equal({"linkdomain:a.com linkdomain:b.com -site:a.com -site:b.com", "linkdomain:a.com linkdomain:c.com -site:a.com -site:c.com",
                      "linkdomain:b.com linkdomain:c.com -site:b.com -site:c.com", "site:a.com", "site:b.com", "site:c.com"}, R(P("out.txt")))
    End Sub

    <Fact>
    Public Sub DocumentSearchesForEachFileType()
        ' This "|" is an argument rather than file text, so the job receives it as a bar
        ' separating the file types. Only the first field of dogs|x is used, and each line gets
        ' one tab-separated search per type.
        modSiteNameExtractionAndSiteADMs.ConvertSearchesToDocumentSearches(W("in.txt", "cats", "dogs|x"), "pdf|doc", P("out.txt"))
        Assert.Equal({"cats filetype:pdf|cats filetype:doc", "dogs filetype:pdf|dogs filetype:doc"}, R(P("out.txt")))
    End Sub

    <Fact>
    Public Sub UrlCitationSearchesLeaveOutTheSiteItself()
        ADM_Processing.MakeURLCitationSearches(W("in.txt", "http://www.a.com/p"), True, P("out.txt"))
        Assert.Equal({"""www.a.com/p"" -site:a.com"}, R(P("out.txt")))
    End Sub

    <Fact>
    Public Sub AverageMinimumAndMaximumPerLabelAndPerBin()
        Dim sIn As String = W("in.txt", "1|2000", "3|2000", "5|2001", "7|2003")
        ' Data column 0, label column 1. With 1, each label is its own group: 2000 has 1 and 3,
        ' giving min 1, max 3, mean 2 and N 2.
        Stats.CalculateDataAveragePerLabelAnd95Limits(sIn, 0, 1, 1, P("labels.txt"))
        Assert.Equal({"Label|Min|Max|Average|N", "2000|1.000|3.000|2.000|2", "2001|5.000|5.000|5.000|1", "2003|7.000|7.000|7.000|1"}, R(P("labels.txt")))
        ' With 2, the rows are taken two at a time: 1 and 3 (both 2000), then 5 and 7 (2001 and
        ' 2003). The second bin's middle label is (2001 + 2003) / 2 = 2002.0, and each bin has N
        ' 2.
        Stats.CalculateDataAveragePerLabelAnd95Limits(sIn, 0, 1, 2, P("bins.txt"))
        Assert.Equal({"2000|2000|2000.0|1.00|3.00|2.00|2.00|1.00|3.00|2", "2001|2003|2002.0|5.00|7.00|6.00|6.00|5.00|7.00|2"}, R(P("bins.txt")).Skip(1).ToArray())
    End Sub

    <Fact>
    Public Sub ScopusAndMendeleyCountsOfAnIssueCorrelatedPerDate()
        Dim sHead As String = "id|a|b|journal|year|vol|issue|Jan-16|Feb-16"
        Dim sMendeley As String = W("mendeley.txt", sHead, "1|||J|2015|1|1|1|5", "2|||J|2015|1|1|2|3", "3|||J|2015|1|1|3|3", "4|||J|2015|1|1|4|9")
        W("scopus.txt", sHead, "1|||J|2015|1|1|10|1", "2|||J|2015|1|1|20|2", "3|||J|2015|1|1|40|2", "4|||J|2015|1|1|30|4")
        ' The rows of the two files are matched for ids 1 to 4, and one Spearman per date column
        ' is written after the lower-cased journal, year, volume and issue. For Jan-16, 1, 2, 3, 4
        ' against 10, 20, 40, 30 ranks as 1, 2, 4, 3: 4 / 5 = 0.800. The output is named from the
        ' first file's name.
        Stats.CorrelateJournalIssuesByDate(sMendeley, P("scopus.txt"))
        ' Feb-16 has ties on both sides: ranks 1, 2.5, 2.5, 4 against 3, 1.5, 1.5, 4 give 1.5 / 4.5.
        Assert.Equal({"Journal/Issue/Part correlation|SampleSize|Jan-16|Feb-16", "j|2015|1|1|4|0.800|0.333"}, R(P("mendeleyScopusCor.txt")))
        ' A trailing tab gives a row one field more than the header.
        Stats.CorrelateJournalIssuesByDate(sMendeley, W("scopus.txt", sHead, "1|||J|2015|1|1|10|1|", "2|||J|2015|1|1|20|2", "3|||J|2015|1|1|40|2", "4|||J|2015|1|1|30|4"))
        ' The extra empty field on the first row leaves both coefficients as before.
        Assert.Equal({"Journal/Issue/Part correlation|SampleSize|Jan-16|Feb-16", "j|2015|1|1|4|0.800|0.333"}, R(P("mendeleyScopusCor.txt")))
    End Sub

    <Fact>
    Public Sub MeansAndConfidenceIntervalsOfAColumnSplitByAnother()
        ' The file list comes first, then value column 2 counting from 1 and group column 1. For
        ' b, an SD of √2 over √2 leaves 12.71 itself. The output goes beside the input as
        ' in_CIs.txt.
        Stats.CalculateMeanAnd95CIForColsInAllFiles({W("in.txt", "g|x", "a|1", "a|2", "b|4", "b|6")}, {2}, 1, "", 0)
        Dim sOut() As String = R(P("in_CIs.txt"))
        ' The limits are written as bar lengths: t(1) = 12.71 times the SD over √2.
        Assert.Contains(sOut, Function(s) s.StartsWith("a|2|1.500000|6.355000|6.355000|0.707107|"))
        Assert.Contains(sOut, Function(s) s.StartsWith("b|2|5.000000|12.710000|12.710000|1.414214|"))
    End Sub

    <Fact>
    Public Sub MeansAndConfidenceIntervalsLeaveOutBlankCells()
        ' The blank cell is skipped rather than read as 0, so a keeps n 2 and the same 1.5 and
        ' 6.355 as above.
        Stats.CalculateMeanAnd95CIForColsInAllFiles({W("in.txt", "g|x", "a|1", "a|", "a|2")}, {2}, 1, "", 0)
        Assert.Contains(R(P("in_CIs.txt")), Function(s) s.StartsWith("a|2|1.500000|6.355000|6.355000|0.707107|"))
    End Sub

    <Fact>
    Public Sub InvertedImage()
        Using bmImage As New System.Drawing.Bitmap(2, 2)
            bmImage.SetPixel(0, 0, System.Drawing.Color.FromArgb(8, 16, 24))
            bmImage.SetPixel(1, 0, System.Drawing.Color.Black)
            bmImage.SetPixel(1, 1, System.Drawing.Color.FromArgb(8, 16, 24))
            ' A GIF is read back as an 8-bit indexed bitmap.
            bmImage.Save(P("in.gif"), System.Drawing.Imaging.ImageFormat.Gif)
        End Using
        ' Each channel is replaced by 255 minus itself: 8, 16, 24 becomes 247, 239, 231, and black
        ' becomes white. The pixel left unset is not checked.
        Images.InvertImage(P("in.gif"), P("out.png"))
        Using bmInverted As New System.Drawing.Bitmap(P("out.png"))
            Assert.Equal(System.Drawing.Color.FromArgb(247, 239, 231).ToArgb(), bmInverted.GetPixel(0, 0).ToArgb())
            Assert.Equal(System.Drawing.Color.White.ToArgb(), bmInverted.GetPixel(1, 0).ToArgb())
            Assert.Equal(System.Drawing.Color.FromArgb(247, 239, 231).ToArgb(), bmInverted.GetPixel(1, 1).ToArgb())
        End Using
    End Sub

    <Fact>
    Public Sub LanguageOfEachLongResultsLineGuessedFromItsDescription()
        ' The fourth field is the description. The guess is the position of the winning language
        ' among the language columns, English 1 and French 2, and 0 when no language fits, as for
        ' 123.
        LanguageClassification.ClassifyLongResultsFileLanguage(W("in.txt", "http://a|t|q|the cat and the dog", "http://b|t|q|le chat et le chien", "http://c|t|q|123"), P("out.txt"), frm)
        Dim sOut() As String = R(P("out.txt"))
        Assert.Equal("URL|Title|Query|Description|English|French|German|Spanish|Italian|Dutch|Portuguese|LanguageGuess", sOut(0))
        Assert.Equal({"1", "2", "0"}, sOut.Skip(1).Select(Function(s) s.Substring(s.LastIndexOf("|") + 1)).ToArray())
    End Sub

    <Fact>
    Public Sub BootstrapAndFormulaIntervalsOfEachGroupsMean()
        ' Group column 0 and value column 1. Each output row starts with the file path, the group
        ' and its count.
        Stats.BootstrapConfidenceIntervalsForGroupsAllFiles({W("in.txt", "g|x", "a|2", "a|2", "a|2", "b|1", "b|3")}, 1, 0, -1, False, P("out.txt"), frm)
        Dim sOut() As String = R(P("out.txt"))
        ' A constant group has no spread; a resample of b's two values has the mean 1 or 3 a quarter
        ' of the time each, so the 25th and 975th of the 1000 resample means are 1 and 3.
        Assert.Equal(P("in.txt") & "|a|3|2.000000|0.000000|", sOut(1).Substring(0, sOut(1).IndexOf("|0.000000|") + 10))
        Assert.EndsWith("|2.000000|2.000000|2.000000|2.000000", sOut(1))
        Assert.EndsWith("|1.000000|3.000000", sOut(2))
    End Sub

    <Fact>
    Public Sub FemaleMaleEffectSizesByFieldAndYear()
        W("SummaryByDtAM12_x.txt", "Date|N|Mean|Median|SD|Skew|Kurtosis", "01/01/2005|10|5|5|1|0|0")
        W("SummaryByDtAF12_x.txt", "Date|N|Mean|Median|SD|Skew|Kurtosis", "01/01/2005|10|6|6|1|0|0")
        ' The two input names differ only in M and F. The output is written with A added to the
        ' given name, as effectsA.txt, and the date 01/01/2005 is reported as the year 2005.
        Stats.SummariseByDateWithEffectSizes({P("SummaryByDtAM12_x.txt"), P("SummaryByDtAF12_x.txt")}, P("effects.txt"))
        Dim sOut() As String = R(P("effectsA.txt"))
        ' d = (6 - 5) / 1, t = 2.24 > 2.10 (df 18): significant in field 12, 2005; every other cell is empty.
        Assert.EndsWith("|0.052632|1|18|0", sOut(3))
        Assert.Contains("2005|0.037037|1|26|0", sOut)
    End Sub

    <Fact>
    Public Sub DifferenceOfTwoMeansHasItsTwoSided95Interval()
        Dim fL95, fU95, fD As Double, iStars As Integer
        ' t(18) = 2.10 times the pooled SD 1 times √(1/10 + 1/10) is 0.939 either side of 6 - 5.
        Stats.ConfidenceIntervalAndTTestAndEffectSizeForDifferenceBetweenTwoSampleMeans(6, 5, 1, 1, 10, 10, 0.05, fL95, fU95, fD, iStars)
        ' Rounding to three places keeps the check clear of digits beyond the t value used.
        Assert.Equal({0.061, 1.939}, {Math.Round(fL95, 3), Math.Round(fU95, 3)})
    End Sub

    <Fact>
    Public Sub IndicatorRankedAcrossFilesForEachYear()
        Dim sFiles() As String = {W("a.txt", "id|score|year", "x|3|2019", "y|1|2019"), W("b.txt", "id|score|year", "z|3|2019", "w|2|2019")}
        ' Score column 1, year column 2, one output file per year. The pooled scores 3, 3, 2, 1
        ' give one row per distinct score from the top. The fields are each file's count so far,
        ' their total, that total over all 4, each file's share of the total, and the score. At 2:
        ' a 1, b 2, total 3, 3 / 4 = 0.75, then 1/3 and 2/3.
        Stats.RankIndicatorInMultipleFilesAndReportPercentilesByYear(sFiles, 1, 2, P("ranks.txt"), frm)
        Assert.Equal({"1|1|2|0.500000|0.500000|0.500000|3.000000", "1|2|3|0.750000|0.333333|0.666667|2.000000", "2|2|4|1.000000|0.500000|0.500000|1.000000"},
                     R(P("ranksYr-2019.txt")).Skip(1).ToArray())
    End Sub

    <Fact>
    Public Sub LinkStructureFileWithoutRepeatedOrIgnoredLinksFromTheMenu()
        ' Queued in turn: the link file, the list of sites to ignore, the reply No and the output
        ' name. A repeated target is dropped within one source's block but kept under another
        ' source, and spam.com goes because it is in the ignore list.
        dlg.FileNames.Enqueue(W("in.txt", "|http://a.com/1", "|http://a.com/1", "|http://spam.com/", "http://x.com/|1", "|http://a.com/1", "http://y.com/|1"))
        dlg.FileNames.Enqueue(W("ignore.txt", "spam.com"))
        dlg.Replies.Enqueue("No")
        dlg.FileNames.Enqueue(P("out.txt"))
        frm.mnuSitesFilterLinkStructure.PerformClick()
        Assert.Equal({"|http://a.com/1", "http://x.com/|1", "|http://a.com/1", "http://y.com/|1"}, R(P("out.txt")))
    End Sub

    <Fact>
    Public Sub SourceTargetListOfTheLinksMatchingAPattern()
        ADM_Processing.LSFMakeSourceTabTargetList(W("in.txt", "|.a.com/x", "|.b.com/y", "http://s.com/|1", "|.b.com/z", "http://t.com/|1"), "a.com", P("out.txt"))
        Assert.Equal({"http://s.com/|http://www.a.com/x"}, R(P("out.txt")))
        Assert.Equal("1 links saved from a file of 5 lines.", dlg.Messages.Single())
    End Sub

    <Fact>
    Public Sub UrlListRankedBySiteAndTopLevelDomain()
        modSiteNameExtractionAndSiteADMs.SummariseSitesAndTLDFrequenciesFromURLList(W("urls.txt", "http://www.a.com/1", "http://www.a.com/1", "http://b.a.com/2", "http://c.org/"), P("urls"))
        Assert.Equal({"3|2|2|a.com", "1|1|1|c.org"}, R(P("urls.sites.txt")).Skip(2).ToArray())
        Assert.Equal({"3|2|2|1|com", "1|1|1|1|org"}, R(P("urls.TLDs.txt")).Skip(2).ToArray())
    End Sub

    <Fact>
    Public Sub UrlListWithMoreColumnsIsRankedBySiteOfItsFirstColumn()
        ' Only the first field names the URL, so both lines count under c.org: 2 URLs, 2 distinct,
        ' 1 host.
        modSiteNameExtractionAndSiteADMs.SummariseSitesAndTLDFrequenciesFromURLList(W("urls.txt", "http://c.org|x|y", "http://c.org/2|x|y"), P("urls"))
        Assert.Equal({"2|2|1|c.org"}, R(P("urls.sites.txt")).Skip(2).ToArray())
    End Sub

    <Fact>
    Public Sub TwoFrequencySummariesSideBySide()
        ' Shares are taken of each file's total, 8 and 6: x 5 / 8 = 0.625 and z 4 / 6 = 0.667. A
        ' rank counts from the top of each file, x first in f1 and z first in f2. A name absent
        ' from a file gets zeros, written .000 and .0 with no leading digit.
        modSiteNameExtractionAndSiteADMs.MakeComparativeFrequencySummaryFile(W("f1.txt", "Freq|Weight|Name", "5|2.5|x", "3|1|y"), W("f2.txt", "Freq|Name", "2|y", "4|z"), P("out.txt"), 0)
        Dim sOut() As String = R(P("out.txt"))
        ' Reordered by the sum of the two shares: y (0.375 + 0.333), z (0.667), x (0.625).
        Assert.Equal({"Rank1|Name|Freq|%|Weight|Rank2|Freq|%", "2.000|y|3|0.375000|1.0|2.000|2|0.333333", ".000|z|0|0.000000|.0|1.000|4|0.666667", "1.000|x|5|0.625000|2.5|.000|0|0.000000"}, sOut)
    End Sub

    <Fact>
    Public Sub DomainInlinkSearchForARandomPageOfEachSearch()
        W("res/a.txt", "http://a1.com/p|t|cats", "http://a2.com/p|t|cats", "http://a3.com/p|t|cats", "http://a4.com/p|t|cats", "http://b.com/q|t|dogs")
        ' The output goes beside the input as "a searches.txt", one line per search. cats has four
        ' pages, so only its query part is checked; dogs has one page, so its search is exact.
        modSiteNameExtractionAndSiteADMs.SelectDomainAtRandomForEachSearchAndMakeDomainInlinkSearch(P("res/a.txt"))
        Dim sOut() As String = R(P("res/a searches.txt"))
        Assert.Equal(2, sOut.Length)
        Assert.EndsWith("|cats", sOut(0))
        Assert.Equal("linkdomain:b.com -site:b.com|dogs", sOut(1))
    End Sub

    <Fact>
    Public Sub DomainInlinkSearchesForAllTheFilesOfAFolderFromTheMenu()
        W("res/b.txt", "http://b.com/q|t|dogs")
        dlg.FileNames.Enqueue(W("res/a.txt", "http://a.com/p|t|cats"))
        ' Picking one file in res makes the job handle every file there and write
        ' res/searches.txt. The lines are sorted before comparing, so file order doesn't matter.
        frm.mnuSitesDomainInlinkSearches.PerformClick()
        Assert.Equal({"linkdomain:a.com -site:a.com|cats", "linkdomain:b.com -site:b.com|dogs"}, R(P("res/searches.txt")).OrderBy(Function(s) s))
    End Sub

    <Fact>
    Public Sub DmozCategoriesOfTheSitesInAList()
        W("rdf.txt", "<ExternalPage about=""http://www.a.com/"">", "  <topic>Top/Arts/Music</topic>", "</ExternalPage>",
          "<ExternalPage about=""http://b.org"">", "  <topic>Top/World/Deutsch/Kunst</topic>", "</ExternalPage>")
        ' Sites are cut to names without www and matched against the about= pages. The topic loses
        ' its Top/ prefix, a World topic goes in the third column, and c.net, never listed, gets
        ' two blanks. An empty limit name means no limit.
        modSiteNameExtractionAndSiteADMs.DmozMatchUrlsWithCategories(W("urls.txt", "http://www.a.com/", "b.org", "c.net"), P("rdf.txt"), "", P("out.txt"), frm)
        Assert.Equal({"Site|A Category|A World Category", "a.com|Arts/Music|", "b.org||World/Deutsch/Kunst", "c.net||"}, R(P("out.txt")))
        ' A limiting file names the categories to use in its second column, after 20 characters.
        modSiteNameExtractionAndSiteADMs.DmozMatchUrlsWithCategories(P("urls.txt"), P("rdf.txt"), W("limit.txt", "q|http://www.dmoz.org/Arts/Music/"), P("out2.txt"), frm)
        ' Only a.com's category is among those limited to, so b.org's World category is now blank
        ' too.
        Assert.Equal({"a.com|Arts/Music|", "b.org||", "c.net||"}, R(P("out2.txt")).Skip(1).ToArray())
    End Sub

    <Fact>
    Public Sub LongResultsLabelledWithTheMatchingDomainLine()
        W("domains.txt", "bbc.co.uk|BBC", "*.ac.*|Academic")
        ' A subdomain URL matches its plain domain line, and the third URL's host matches the
        ' wildcard line. A matched line gets both fields of its domain line appended, and the
        ' unmatched line is copied as it stood.
        modSiteNameExtractionAndSiteADMs.CopyLongResultsWhenMatchDomainNames(W("res.txt", "http://bbc.co.uk/x|t", "http://news.bbc.co.uk/y|t", "http://www.ox.ac.uk/|t", "http://z.com/|t"),
            P("domains.txt"), 0, 0, "False", P("match.txt"), P("nomatch.txt"), frm)
        Assert.Equal({"http://bbc.co.uk/x|t|bbc.co.uk|BBC", "http://news.bbc.co.uk/y|t|bbc.co.uk|BBC", "http://www.ox.ac.uk/|t|*.ac.*|Academic"}, R(P("match.txt")))
        Assert.Equal({"http://z.com/|t"}, R(P("nomatch.txt")))
    End Sub

    <Fact>
    Public Sub SpamDomainsSplitOutOfALongResultsFile()
        Dim sIn As String = W("res.txt", "http://pipl.com/a|x", "http://good.com/|y")
        ' Even with a base that has no spam list file, the first line is split out. The input is
        ' rewritten in place: its removed lines go to res_spam.log and all its original lines to
        ' res_raw.log, both named from the input.
        modSiteNameExtractionAndSiteADMs.RemoveSpamFromLongResultsFile(P("nolist"), sIn)
        Assert.Equal({"http://good.com/|y"}, R(sIn))
        Assert.Equal({"http://pipl.com/a|x"}, R(P("res_spam.log")))
        Assert.Equal(2, R(P("res_raw.log")).Length)
        ' A second run keeps the first raw file as .bak and takes the spam domains from <base>spam.txt.
        File.WriteAllLines(sIn, {"http://x.com/a" & vbTab & "1", "http://good.com/" & vbTab & "2"})
        W("resspam.txt", "x.com")
        ' Only x.com, from that list, is taken out this time.
        modSiteNameExtractionAndSiteADMs.RemoveSpamFromLongResultsFile(P("res"), sIn)
        Assert.Equal({"http://good.com/|2"}, R(sIn))
        Assert.Equal({"http://x.com/a|1"}, R(P("res_spam.log")))
        Assert.Equal(2, R(P("res_raw.log.bak")).Length)
    End Sub

    <Fact>
    Public Sub IdenticalImagesInAFolder()
        Directory.CreateDirectory(P("images"))
        For i As Integer = 0 To 2
            Using bmImage As New System.Drawing.Bitmap(2, 2)
                bmImage.SetPixel(0, 0, If(i = 1, System.Drawing.Color.Red, System.Drawing.Color.Blue))
                bmImage.Save(P("images/" & i & ".bmp"), System.Drawing.Imaging.ImageFormat.Bmp)
            End Using
        Next i
        ' Pictures 0 and 2 are the same blue image, and 1 is the red one.
        Images.IdentifyDuplicateSavedPictures(P("images"), P("dups.txt"), frm)
        ' The raw file is split on tabs here, so a "|" inside a field is a real bar. Field 3 lists
        ' the first fields of all copies of a picture, joined by "|", and is empty for a picture
        ' without copies.
        Dim sRows()() As String = File.ReadAllLines(P("dups.txt")).Skip(1).Select(Function(s) s.Split(CChar(vbTab))).ToArray()
        Assert.Equal("", sRows.Single(Function(s) s(1).EndsWith("1.bmp"))(3))
        Dim sBlue()() As String = sRows.Where(Function(s) Not s(1).EndsWith("1.bmp")).ToArray()
        Assert.Equal(sBlue(0)(3), sBlue(1)(3))
        ' Both sides are sorted, because the order inside the list is not checked.
        Assert.Equal({sBlue(0)(0), sBlue(1)(0)}.OrderBy(Function(s) s), sBlue(0)(3).Split("|"c).OrderBy(Function(s) s))
    End Sub

    <Fact>
    Public Sub SavedVocabularyCopiedToANewPlace()
        ' The module keeps the current vocabulary, so these calls must run in this order:
        ' initialise at base v, add cat with 2, save, then copy what was last saved. The copy uses
        ' base copy: copy.txt holds word and count, and copy.left.dat matches byte for byte.
        modDynamicVocabulary.InitialiseVocabulary(P("v"), 10, -1)
        modDynamicVocabulary.i_FindWordInVocabularyOrAddIt("cat", 2)
        modDynamicVocabulary.SaveVocabulary()
        modDynamicVocabulary.CopyLastSavedVocabularyToNewLocation(P("copy"))
        Assert.Equal({"cat|2"}, R(P("copy.txt")))
        Assert.Equal(File.ReadAllBytes(P("v.left.dat")), File.ReadAllBytes(P("copy.left.dat")))
        ' From the menu, a vocabulary not saved yet is not copied, and there is no "Finished".
        modDynamicVocabulary.InitialiseVocabulary(P("w"), 10, -1)
        ' Vocabulary w was started but never saved, so the menu copy to copy2 ends in the single
        ' error message.
        dlg.FileNames.Enqueue(P("copy2"))
        frm.mnuVocabularyCopy.PerformClick()
        Assert.StartsWith("System error trying to copy vocabulary", dlg.Messages.Single())
    End Sub

    <Fact>
    Public Sub WebPageOfTheMostTweetedPicture()
        ' Pictures 1 and 3 are the same file: their 3 + 3 tweets put them above picture 2's 5.
        SamePictures("t_pics/1.jpg", "t_pics/3.jpg")
        W("t_piclog.txt", "No|URL|Tweets", "1|http://p/1|3", "2|http://p/2|5", "3|http://p/3|3")
        W("tweets.txt", "No|Tweet|Date|Author URL|Author", "1|hi & bye|2020-01-01|http://tw/u|User|||||||||", "2|other|2020-01-02|http://tw/v|V|||||||||")
        ' The output is named from the picture log as "t_piclog top1alltweets.html". Picture 3's
        ' heading lists 1 as its duplicate, and the next line gives the 6 tweets. One line is
        ' skipped, and the list holds the tweet numbered 1, with & escaped as &amp;.
        Images.MakeTopNPicsWebpage(P("t_piclog.txt"), P("tweets.txt"), 1, 2, 3, 4, 5, frm)
        Dim sOut() As String = R(P("t_piclog top1alltweets.html"))
        Dim iStart As Integer = Array.IndexOf(sOut, "<h2>Image number 3 (full list: 3 or 1), ranked 1</h2>")
        Assert.Equal({"<p>6 tweets of pic. URL <a href=""http://p/3"">http://p/3</a></p>"}, sOut.Skip(iStart + 1).Take(1).ToArray())
        Assert.Equal({"<ul>", "<li>hi &amp; bye [2020-01-01] <a href=""http://tw/u"">User</a></li>"}, sOut.Skip(iStart + 3).Take(2).ToArray())
    End Sub

    <Fact>
    Public Sub PicturesListedFromAPictureWebPage()
        Dim sHtml As String = W("top.html", "<html><title>Top</title><body>", "<h2>Image number 4 (full list: 4 or 7), ranked 1</h2>", "<p>5 tweets of pic. URL <a href=""u"">u</a></p>", "<p><img src=""t_pics\4.jpg""></p>",
                                "<ul>", "<li>hi [2020] <a href=""a"">A</a></li>", "<li>yo [2021] <a href=""b"">B</a></li>", "</ul>", "<h2>Image number 9, ranked 2</h2>", "<p>1 tweets</p>", "<ul>", "</ul>", "", "</body></html>")
        ' Returns 2, one per picture heading. Each heading becomes a line, with each list item
        ' split into its text and its link, so picture 9's empty list leaves its heading alone.
        ' The first line is Picture.
        Assert.Equal(2, Images.i_MakeListOfImagesInTextFileForClassifications(sHtml, P("out.txt")))
        Assert.Equal({"Picture", "Image number 4 (full list: 4 or 7), ranked 1|hi [2020]|<a href=""a"">A</a>|yo [2021]|<a href=""b"">B</a>", "Image number 9, ranked 2"}, R(P("out.txt")))
    End Sub

    ' ---- The other forms of the jobs, and the rules they rest on ----

    <Fact>
    Public Sub SummariesAndCorrelationsPerYearAndByTwoGroupColumns()
        Dim sIn As String = W("in.txt", "year|g|x|y", "2019|a|1|2", "2019|b|3|3", "2020|a|5|9", "2020|a|7|8", "2019|a|2|1")
        ' Value column 2, date column 0, and a year is read as 1 January of it. 2019 has x values
        ' 1, 3, 2, giving n 3, mean and median 2, and SD 1.
        Stats.SummariseByDate(sIn, 2, 0, 1, False, True, False, P("date.txt"))
        Assert.StartsWith("01/01/2019 00:00:00|3|2.0000|2.0000|1.0000|", R(P("date.txt"))(1))
        ' Rows are grouped by year and g together, in year then group order: 2019 a has 1 and 2
        ' (mean 1.5, SD 0.7071), b has only 3 (SD 0), and 2020 a has 5 and 7 (SD 1.4142). Only the
        ' first six fields are compared.
        Stats.SummariseByColsAB(sIn, 2, 0, 1, 1, P("ab.txt"))
        Assert.Equal({"2019|a|2|1.5000|1.5000|0.7071", "2019|b|1|3.0000|3.0000|0.0000", "2020|a|2|6.0000|6.0000|1.4142"}, R(P("ab.txt")).Skip(1).Select(Function(s) String.Join("|", s.Split("|"c).Take(6))).ToArray())
        ' x against y per year. In 2019, x 1, 3, 2 and y 2, 3, 1 have deviations -1, 1, 0 and 0,
        ' 1, -1, so 1 / 2 = 0.5. The ranks equal the values, so Spearman is 0.5 too. 2020's two
        ' points fall, giving -1.
        Stats.CorrelateByDate(sIn, 2, 3, 0, 1, False, P("cor.txt"))
        Assert.Equal({"01/01/2019 00:00:00|3|2.0000|2.0000|0.5000|0.5000", "01/01/2020 00:00:00|2|6.0000|8.5000|-1.0000|-1.0000"}, R(P("cor.txt")).Skip(1).ToArray())
        ' A file with only a header writes nothing and reports it once.
        Stats.CorrelateByDate(W("head.txt", "year|g|x|y"), 2, 3, 0, 1, False, P("none.txt"))
        Assert.Equal("No data in " & P("head.txt"), dlg.Messages.Single())
        Assert.False(File.Exists(P("none.txt")))
    End Sub

    <Fact>
    Public Sub SortsOnTwoTextColumnsOnWholeLinesAndInPlaceFromTheMenu()
        Dim sIn As String = W("in.txt", "h|n|t", "b|10|x", "a|2|y", "b|33|a", "c|1|q")
        ' Columns 1 then 3, counting from 1, are compared as text, and the header is kept. The two
        ' b rows are ordered by t, a before x.
        Sort.SortFileOnColumnsTextText(sIn, 1, 3, True, True, P("tt.txt"))
        Assert.Equal({"h|n|t", "a|2|y", "b|33|a", "b|10|x", "c|1|q"}, R(P("tt.txt")))
        ' Whole lines are sorted as text with the header included, so h|n|t ends up last, after c.
        Sort.ReadFileSortFileSaveFile(sIn, P("lines.txt"))
        Assert.Equal({"a|2|y", "b|10|x", "b|33|a", "c|1|q", "h|n|t"}, R(P("lines.txt")))
        dlg.FileNames.Enqueue(sIn)
        dlg.Texts.Enqueue("2")
        dlg.Texts.Enqueue("1")
        File.AppendAllText(sIn, "d" & vbCrLf)
        ' The file is chosen, then the texts 2 and 1 are given, and the result replaces the input.
        ' The rows run 33, 10, 2, 1, compared as numbers, largest first.
        frm.mnuStatsSortFile.PerformClick()
        ' A row too short for the sort column is reported and left out.
        Assert.Equal({"h|n|t", "b|33|a", "b|10|x", "a|2|y", "c|1|q"}, R(sIn))
        Assert.Contains(dlg.Messages, Function(s) s.Contains("column that is incomplete or does not exist: 2"))
    End Sub

    <Fact>
    Public Sub UrlFrequenciesSummedBySiteAndUrlsCountedInText()
        modSiteNameExtractionAndSiteADMs.ConvertURLFrequenciesIntoADMFrequencies(W("f.txt", "URL|Freq", "http://www.a.com/1|3", "http://b.a.com/2|2", "http://c.org/|1"), 2, P("adm.txt"))
        Assert.Equal({"URL|Freq", "a.com|5", "c.org|1"}, R(P("adm.txt")))
        ADM_Processing.MakeFrequencyTableFromURLs(W("t.txt", "see http://a.com/x and http://b.org/y", "http://a.com/x?q|z"), "http://", " |?", 0, False, P("u.txt"))
        Assert.Equal({"URL|Frequency", "http://a.com/x|2", "http://b.org/y|1"}, R(P("u.txt")))
    End Sub

    <Fact>
    Public Sub SiteAndPageLinksWithDuplicatesAndTheLinksOfListedPages()
        Dim sIn As String = W("in.txt", "|http://www.b.com/y", "|http://www.a.com/z", "|http://www.b.com/y", "http://www.a.com/x.html|1", "|http://www.c.org/", "http://www.b.com/y|1")
        ' Unlike the self-link filter above, both outputs keep repeats and the a.com self-link.
        ' The site file cuts targets and sources to site names; the page file cuts only the
        ' sources.
        modSiteNameExtractionAndSiteADMs.LoadAndSaveLinkStructureFileSiteSiteADMandSitePageADMWithDuplicates(sIn, P("ss.txt"), P("sp.txt"))
        Assert.Equal({"|b.com", "|a.com", "|b.com", "a.com|1", "|c.org", "b.com|1"}, R(P("ss.txt")))
        Assert.Equal({"|http://www.b.com/y", "|http://www.a.com/z", "|http://www.b.com/y", "a.com|1", "|http://www.c.org/", "b.com|1"}, R(P("sp.txt")))
        ' The list counts from 1 with 2 entries, and entry 0 is empty. l keeps only listed targets
        ' within each listed source's block, and b.com/y keeps its source line although its one
        ' target, c.org, is unlisted. o is the input unchanged, and i also drops a block left with
        ' no listed target.
        modSiteNameExtractionAndSiteADMs.LoadLinkStructureFileAndSaveOnlyListedSitesAndListedLinks(sIn, P("l.txt"), P("o.txt"), P("i.txt"), {"", "http://www.a.com/x.html", "http://www.b.com/y"}, 2)
        Assert.Equal({"|http://www.b.com/y", "|http://www.b.com/y", "http://www.a.com/x.html|1", "http://www.b.com/y|1"}, R(P("l.txt")))
        Assert.Equal(R(sIn), R(P("o.txt")))
        Assert.Equal({"|http://www.b.com/y", "|http://www.b.com/y", "http://www.a.com/x.html|1"}, R(P("i.txt")))
    End Sub

    <Fact>
    Public Sub PathLengthsOfUrlsAndTextAddedToSearches()
        modSiteNameExtractionAndSiteADMs.RecordURLStatsFromList(W("u.txt", "http://a.com/x/yz|1", "b.com", "http://c.com/"), P("st.txt"))
        Assert.Equal({"http://a.com/x/yz|1|4", "b.com|0", "http://c.com/|0"}, R(P("st.txt")))
        ' The added text is trimmed and joined to each search with one space.
        modSiteNameExtractionAndSiteADMs.AddTextToEndOfEverySearchInFile(W("s.txt", "cats", "dogs"), "  site:uk ", P("add.txt"))
        Assert.Equal({"cats site:uk", "dogs site:uk"}, R(P("add.txt")))
    End Sub

    <Fact>
    Public Sub ColinkMatrixOnlyFromCompleteResultsInTheOrderOfTheSearches()
        Dim sDomains As String = W("d.txt", "a.com", "b.com", "c.com")
        modSiteNameExtractionAndSiteADMs.CalculateColinkResults(sDomains, W("r.txt", "5|linkdomain:a.com linkdomain:b.com", "0|linkdomain:a.com linkdomain:c.com", "2|linkdomain:b.com linkdomain:c.com"))
        ' Results come in the pair order of the colink search file. The matrix is symmetric with a
        ' zero diagonal: a-b 5, b-c 2, a-c 0. Its name adds .colinkmatrix.txt to the domain file's
        ' name.
        Assert.Equal({"0|5|0", "5|0|2", "0|2|0"}, R(sDomains & ".colinkmatrix.txt"))
        File.Delete(sDomains & ".colinkmatrix.txt")
        ' This list skips a-c, so its second line is not the pair expected next, which counts as
        ' unexpected data. The one-line list below is too short, which counts as incomplete.
        ' Neither call writes a matrix.
        modSiteNameExtractionAndSiteADMs.CalculateColinkResults(sDomains, W("r2.txt", "5|linkdomain:a.com linkdomain:b.com", "2|linkdomain:b.com linkdomain:c.com"))
        modSiteNameExtractionAndSiteADMs.CalculateColinkResults(sDomains, W("r3.txt", "5|linkdomain:a.com linkdomain:b.com"))
        Assert.False(File.Exists(sDomains & ".colinkmatrix.txt"))
        Assert.StartsWith("Colink matrices not calculated - unexpected data", dlg.Messages(0))
        Assert.Equal("Colink matrices not calculated - search results incomplete", dlg.Messages(1))
    End Sub

    <Fact>
    Public Sub ImageResizedByScaleAndFromTheMenuToASizeAndItsEdgesFound()
        Using bmImage As New System.Drawing.Bitmap(4, 2)
            For iX As Integer = 0 To 3
                bmImage.SetPixel(iX, 0, If(iX = 3, System.Drawing.Color.Red, System.Drawing.Color.Black))
                bmImage.SetPixel(iX, 1, If(iX = 3, System.Drawing.Color.Red, System.Drawing.Color.Black))
            Next iX
            bmImage.Save(P("in.bmp"), System.Drawing.Imaging.ImageFormat.Bmp)
        End Using
        ' A scale of 0.5 turns the 4 × 2 image into 2 × 1.
        Images.ResizeImage(P("in.bmp"), 0.5, P("half.png"))
        dlg.FileNames.Enqueue(P("in.bmp"))
        dlg.Texts.Enqueue("2")
        dlg.FileNames.Enqueue(P("sized.png"))
        dlg.Texts.Enqueue("8,6")
        ' The menu takes the picture, the text 2, the output name and the size 8,6, in that order.
        frm.mnuImagesTransform.PerformClick()
        Images.ImageEdgeDetection(P("in.bmp"), 100, P("edges.png"))
        Using bmHalf As New System.Drawing.Bitmap(P("half.png")), bmSized As New System.Drawing.Bitmap(P("sized.png")), bmEdges As New System.Drawing.Bitmap(P("edges.png"))
            Assert.Equal({2, 1, 8, 6}, {bmHalf.Width, bmHalf.Height, bmSized.Width, bmSized.Height})
            ' A pixel as dark as all its neighbours turns white; one beside the red column stays.
            Assert.Equal({System.Drawing.Color.White.ToArgb(), System.Drawing.Color.White.ToArgb(), System.Drawing.Color.Black.ToArgb(), System.Drawing.Color.Red.ToArgb()},
                         Enumerable.Range(0, 4).Select(Function(iX) bmEdges.GetPixel(iX, 0).ToArgb()).ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub EdgesAreFoundInAnImageThreePixelsWide()
        Using bmImage As New System.Drawing.Bitmap(3, 2)
            For iY As Integer = 0 To 1
                bmImage.SetPixel(0, iY, System.Drawing.Color.Blue)
                bmImage.SetPixel(1, iY, System.Drawing.Color.Black)
                bmImage.SetPixel(2, iY, System.Drawing.Color.Black)
            Next iY
            bmImage.Save(P("in.bmp"), System.Drawing.Imaging.ImageFormat.Bmp)
        End Using
        ' Edge pixels have fewer neighbours. x 0 borders only black and stays blue, x 1 borders
        ' blue and stays black, and x 2 borders only black and turns white; row 1 repeats row 0.
        Images.ImageEdgeDetection(P("in.bmp"), 100, P("edges.png"))
        Using bmEdges As New System.Drawing.Bitmap(P("edges.png"))
            Dim iExpected() As Integer = {System.Drawing.Color.Blue.ToArgb(), System.Drawing.Color.Black.ToArgb(), System.Drawing.Color.White.ToArgb()}
            Assert.Equal(iExpected.Concat(iExpected), Enumerable.Range(0, 6).Select(Function(i) bmEdges.GetPixel(i Mod 3, i \ 3).ToArgb()))
        End Using
    End Sub

    <Fact>
    Public Sub WebPageOfRandomPictures()
        SamePictures("t_pics/1.jpg", "t_pics/2.jpg")
        W("t_piclog.txt", "No|URL|Tweets", "1|http://p/1|3", "2|http://p/2|1")
        W("tweets.txt", "No|Tweet|Date|Author URL|Author", "1|hi|2020-01-01|user|User|||||||||")
        ' The output is named "t_piclog rand1alltweets.html". Pictures 1 and 2 are one file, so
        ' there is 1 non-duplicate, headed by number 2 with 1 listed as its duplicate.
        Images.MakeRandNPicsWebpage(P("t_piclog.txt"), P("tweets.txt"), 1, 2, 3, 4, 5, frm)
        Dim sOut() As String = R(P("t_piclog rand1alltweets.html"))
        Assert.Contains("<title>Random pictures</title><body><h1>Random pictures out of 1 non-duplicates, all tweets</h1>", sOut)
        Assert.Contains("<h2>Image number 2 (full list: 2 or 1), Random ID 1</h2>", sOut)
        ' An author without a URL is linked to the author's Twitter page.
        Assert.Contains("<li>hi [2020-01-01] <a href=""https://twitter.com/user"">User</a></li>", sOut)
    End Sub

End Class
