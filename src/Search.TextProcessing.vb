' Adds a Text processing menu to the Search form and turns each entry into a short dialogue that
' gathers files, column numbers and options and hands them to one TextProcessing routine.
' AddTextProcessingMenu must run first, because assigning the items to the WithEvents fields is
' what connects the Click handlers below. Most handlers go in one order: pick a variant, choose
' inputs through the shared open dialog, answer InputBox or Yes/No questions, choose an output
' through the shared save dialog, run the job, then report through TpFinished. The small s_Tp,
' i_Tp and b_Tp helpers wrap those dialogs, so their cancel and parsing rules hold throughout.
Imports System.IO

Partial Public Class Search

    ''' <summary>
    ''' The Click subs below name these fields in their Handles clauses, so a handler is live only
    ''' once a MenuItem has been assigned to its field. While a field is still Nothing, its handler
    ''' is simply not attached. mnuTextProcessing is the parent entry, and the other fields are its
    ''' children.
    ''' </summary>
    Friend WithEvents mnuTextProcessing As System.Windows.Forms.MenuItem
    Friend WithEvents mnuTpFrequencies As System.Windows.Forms.MenuItem
    Friend WithEvents mnuTpWordCounts As System.Windows.Forms.MenuItem
    Friend WithEvents mnuTpSums As System.Windows.Forms.MenuItem
    Friend WithEvents mnuTpCharCounts As System.Windows.Forms.MenuItem
    Friend WithEvents mnuTpLetterRepetition As System.Windows.Forms.MenuItem
    Friend WithEvents mnuTpConsolidateTables As System.Windows.Forms.MenuItem
    Friend WithEvents mnuTpCleanUp As System.Windows.Forms.MenuItem
    Friend WithEvents mnuTpQueryMatches As System.Windows.Forms.MenuItem
    Friend WithEvents mnuTpAnnotateColumn As System.Windows.Forms.MenuItem
    Friend WithEvents mnuTpTextBetween As System.Windows.Forms.MenuItem
    Friend WithEvents mnuTpCorrelations As System.Windows.Forms.MenuItem
    Friend WithEvents mnuTpApa As System.Windows.Forms.MenuItem
    Friend WithEvents mnuTpYouTubeFill As System.Windows.Forms.MenuItem
    Friend WithEvents mnuTpYouTubeDescribe As System.Windows.Forms.MenuItem
    Friend WithEvents mnuTpRandomSample As System.Windows.Forms.MenuItem
    Friend WithEvents mnuTpShuffleSplit As System.Windows.Forms.MenuItem
    Friend WithEvents mnuTpSequentialSplit As System.Windows.Forms.MenuItem
    Friend WithEvents mnuTpSplitByDateOrCols As System.Windows.Forms.MenuItem
    Friend WithEvents mnuTpSplitByText As System.Windows.Forms.MenuItem
    Friend WithEvents mnuTpFilterRows As System.Windows.Forms.MenuItem
    Friend WithEvents mnuTpBestRowPerId As System.Windows.Forms.MenuItem
    Friend WithEvents mnuTpKeepByFile2 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuTpJoin As System.Windows.Forms.MenuItem
    Friend WithEvents mnuTpMergeNoDuplicates As System.Windows.Forms.MenuItem
    Friend WithEvents mnuTpSideBySide As System.Windows.Forms.MenuItem
    Friend WithEvents mnuTpColumnEdits As System.Windows.Forms.MenuItem
    Friend WithEvents mnuTpAnonymise As System.Windows.Forms.MenuItem
    Friend WithEvents mnuTpReplace As System.Windows.Forms.MenuItem
    Friend WithEvents mnuTpExtractCols As System.Windows.Forms.MenuItem
    Friend WithEvents mnuTpSortInGroups As System.Windows.Forms.MenuItem
    Friend WithEvents mnuTpNumberedQueries As System.Windows.Forms.MenuItem
    Friend WithEvents mnuTpSentencesAndWords As System.Windows.Forms.MenuItem
    Friend WithEvents mnuTpMatrix As System.Windows.Forms.MenuItem
    Friend WithEvents mnuTpCitationImpact As System.Windows.Forms.MenuItem
    Friend WithEvents mnuTpGender As System.Windows.Forms.MenuItem
    Friend WithEvents mnuTpJson As System.Windows.Forms.MenuItem
    Friend WithEvents mnuTpPdfHeaders As System.Windows.Forms.MenuItem
    Friend WithEvents mnuTpRefTitleAbstract As System.Windows.Forms.MenuItem
    Friend WithEvents mnuTpRefJsonl As System.Windows.Forms.MenuItem
    Friend WithEvents mnuTpRefInstitutions As System.Windows.Forms.MenuItem
    Friend WithEvents mnuTpReviewJson As System.Windows.Forms.MenuItem
    Friend WithEvents mnuTpLlmReports As System.Windows.Forms.MenuItem
    Friend WithEvents mnuTpJournalLists As System.Windows.Forms.MenuItem
    Friend WithEvents mnuTpAnnotateLines As System.Windows.Forms.MenuItem
    Friend WithEvents mnuTpSentencePerLine As System.Windows.Forms.MenuItem
    Friend WithEvents mnuTpTextToNetwork As System.Windows.Forms.MenuItem

    ''' <summary>
    ''' Builds the menu of this part's jobs and adds it to the main menu.
    ''' </summary>
    Private Sub AddTextProcessingMenu()
        ' Captions are the only labels the user sees. The handler tied to an item is fixed by the
        ' field it is stored in, not by its text, so a caption can be reworded without touching
        ' any handler.
        mnuTpFrequencies = New MenuItem("Count how often each value occurs in a column...")
        mnuTpWordCounts = New MenuItem("Word count statistics of a text column...")
        mnuTpSums = New MenuItem("Add up columns, or subtract columns...")
        mnuTpCharCounts = New MenuItem("Count a character, or cell lengths, in a column of many files...")
        mnuTpLetterRepetition = New MenuItem("Analyse words with repeated letters...")
        mnuTpConsolidateTables = New MenuItem("Make tables from row/column/cell records in a folder...")
        mnuTpCleanUp = New MenuItem("Clean up text: quotes, blank lines, markup or \n...")
        mnuTpQueryMatches = New MenuItem("Count query matches in a file, with snippets...")
        mnuTpAnnotateColumn = New MenuItem("Annotate a column with snippets around terms...")
        mnuTpTextBetween = New MenuItem("Extract the text between two markers...")
        mnuTpCorrelations = New MenuItem("Correlate columns, or a number with text length...")
        mnuTpApa = New MenuItem("Convert APA references to another style...")
        mnuTpYouTubeFill = New MenuItem("YouTube comments: fill blanks, or replace searches with channel IDs...")
        mnuTpYouTubeDescribe = New MenuItem("YouTube comments: frequency tables, or one comment per commenter per video...")
        mnuTpRandomSample = New MenuItem("Take a random sample of lines...")
        mnuTpShuffleSplit = New MenuItem("Shuffle lines, or split a file at random...")
        mnuTpSequentialSplit = New MenuItem("Split a file into parts, a file per line, or a cell per line...")
        mnuTpSplitByDateOrCols = New MenuItem("Split a file by date, or by number of columns...")
        mnuTpSplitByText = New MenuItem("Split or copy rows by the text in a column...")
        mnuTpFilterRows = New MenuItem("Keep rows that meet a condition on a column...")
        mnuTpBestRowPerId = New MenuItem("Keep the highest value row per ID, or the most columns per duplicate...")
        mnuTpKeepByFile2 = New MenuItem("Keep or drop rows by the keys in a second file...")
        mnuTpJoin = New MenuItem("Join or merge files on a key column...")
        mnuTpMergeNoDuplicates = New MenuItem("Merge files, dropping duplicate keys...")
        mnuTpSideBySide = New MenuItem("Paste files side by side...")
        mnuTpColumnEdits = New MenuItem("Edit a column: case, delete, blank, split, add text...")
        mnuTpAnonymise = New MenuItem("Anonymise the identifiers in a column...")
        mnuTpReplace = New MenuItem("Find and replace in a column...")
        mnuTpExtractCols = New MenuItem("Extract columns from many files...")
        mnuTpSortInGroups = New MenuItem("Sort on a column within groups of another column...")
        mnuTpNumberedQueries = New MenuItem("Make numbered copies of queries or lines...")
        mnuTpSentencesAndWords = New MenuItem("Sentences from plays, or the first words of each file...")
        mnuTpMatrix = New MenuItem("Reshape columns into a matrix or rank lists...")
        mnuTpCitationImpact = New MenuItem("Citation impact of phrases or terms...")
        mnuTpGender = New MenuItem("Infer gender from first names...")
        mnuTpJson = New MenuItem("Make JSON text from a tab-separated file...")
        mnuTpPdfHeaders = New MenuItem("Remove repeated headers and footers from PDF text...")
        mnuTpRefTitleAbstract = New MenuItem("REF: title and abstract inputs per UoA...")
        mnuTpRefJsonl = New MenuItem("REF: JSONL files and samples...")
        mnuTpRefInstitutions = New MenuItem("REF: institution mean scores per UoA...")
        mnuTpReviewJson = New MenuItem("Convert review JSON files to plain text...")
        mnuTpLlmReports = New MenuItem("Saved ChatGPT/Gemini reports: scores, or reports by article...")
        mnuTpJournalLists = New MenuItem("Merge journal lists, or match Scopus journal names...")
        mnuTpAnnotateLines = New MenuItem("Add data to given lines of files...")
        mnuTpSentencePerLine = New MenuItem("One sentence per line, to the clipboard...")
        mnuTpTextToNetwork = New MenuItem("Make a network from columns of text...")
        ' The array fixes the order in which the entries appear. A new item must be both created
        ' above and listed here; otherwise it exists and is wired but is never shown. The
        ' ampersand in "&Text processing" makes T the keyboard access key of the menu.
        mnuTextProcessing = New MenuItem("&Text processing", New MenuItem() {
            mnuTpFrequencies, mnuTpWordCounts, mnuTpSums, mnuTpCharCounts, mnuTpLetterRepetition, mnuTpConsolidateTables,
            mnuTpCleanUp, mnuTpQueryMatches, mnuTpAnnotateColumn, mnuTpTextBetween, mnuTpCorrelations, mnuTpApa,
            mnuTpYouTubeFill, mnuTpYouTubeDescribe, mnuTpRandomSample, mnuTpShuffleSplit, mnuTpSequentialSplit,
            mnuTpSplitByDateOrCols, mnuTpSplitByText, mnuTpFilterRows, mnuTpBestRowPerId, mnuTpKeepByFile2, mnuTpJoin,
            mnuTpMergeNoDuplicates, mnuTpSideBySide, mnuTpColumnEdits, mnuTpAnonymise, mnuTpReplace, mnuTpExtractCols,
            mnuTpSortInGroups, mnuTpNumberedQueries, mnuTpSentencesAndWords, mnuTpMatrix, mnuTpCitationImpact, mnuTpGender,
            mnuTpJson, mnuTpPdfHeaders, mnuTpRefTitleAbstract, mnuTpRefJsonl, mnuTpRefInstitutions, mnuTpReviewJson,
            mnuTpLlmReports, mnuTpJournalLists, mnuTpAnnotateLines, mnuTpSentencePerLine, mnuTpTextToNetwork})
        ' mnuMainMenu must already exist when this line runs. Each call creates a fresh set of
        ' items, adds one more top-level entry, and leaves the fields pointing at the newest set.
        mnuMainMenu.MenuItems.Add(mnuTextProcessing)
    End Sub

    ' The jobs parse their paths at backslashes, so the chosen paths are handed on in that form
    ' (MONO_IOMAP maps them back to the file system's).

    ''' <summary>
    ''' Asks for a file to open; "" when cancelled.
    ''' </summary>
    Private Function s_TpOpen(ByVal sTitle As String) As String
        ofdOpenFileDialog.Title = sTitle
        ' The same dialog is shared with s_TpOpenMany, so Multiselect is set here on every call
        ' instead of relying on whatever the previous caller left.
        ofdOpenFileDialog.Multiselect = False
        ' Clearing FileName stops the previous pick from being offered, and returned, as the
        ' default.
        ofdOpenFileDialog.FileName = ""
        ' Any result other than OK, such as Cancel or closing the box, gives "". Every caller
        ' tests for "" and leaves its handler before running a job.
        If ofdOpenFileDialog.ShowDialog <> Windows.Forms.DialogResult.OK Then Return ""
        ' For example, "C:/data/in.txt" becomes "C:\data\in.txt"; a path that already uses
        ' backslashes passes through unchanged.
        Return ofdOpenFileDialog.FileName.Replace("/", "\")
    End Function

    ''' <summary>
    ''' Asks for one or more files to open; an empty array when cancelled.
    ''' </summary>
    Private Function s_TpOpenMany(ByVal sTitle As String) As String()
        ofdOpenFileDialog.Title = sTitle
        ofdOpenFileDialog.Multiselect = True
        ofdOpenFileDialog.FileName = ""
        ' The outcome is stored before Multiselect is switched back, so the dialog returns to
        ' single-select state on both the OK and the cancel path.
        Dim bOK As Boolean = ofdOpenFileDialog.ShowDialog = Windows.Forms.DialogResult.OK
        ofdOpenFileDialog.Multiselect = False
        ' Callers check Length = 0, so a cancel yields an empty array and never Nothing.
        If Not bOK Then Return New String() {}
        ' Each selected name gets the same slash conversion as s_TpOpen. Handlers that name their
        ' output after "the first file" use element 0 of this array.
        Return ofdOpenFileDialog.FileNames.Select(Function(s) s.Replace("/", "\")).ToArray
    End Function

    ''' <summary>
    ''' Asks for a folder by a file in it; "" when cancelled.
    ''' </summary>
    Private Function s_TpFolder(ByVal sTitle As String) As String
        ' There is no folder picker here: the user opens any file inside the wanted folder and
        ' only its folder is kept. A folder with no files therefore cannot be chosen this way;
        ' s_TpOutFolder covers that case.
        Dim sFile As String = s_TpOpen(sTitle & " (choose any file in the folder)")
        If sFile = "" Then Return ""
        ' The path is cut at the last backslash, which is dropped. "C:\data\run1\a.txt" gives
        ' "C:\data\run1" with no trailing backslash, so callers add "\" themselves before joining
        ' a name on.
        Return sFile.Substring(0, sFile.LastIndexOf("\"))
    End Function

    ''' <summary>
    ''' Asks for a folder to write into, which may still be empty, by a file name typed in it; "" when cancelled.
    ''' </summary>
    Private Function s_TpOutFolder(ByVal sTitle As String) As String
        ' The save dialog is used so the user can move into a folder and type a name even when the
        ' folder holds no files. The typed name, "results" by default, is discarded, and this
        ' function creates no file.
        Dim sFile As String = s_TpSave(sTitle & " (go to the folder and type any name)", "results")
        If sFile = "" Then Return ""
        ' This is the same cut as in s_TpFolder: "D:\out\results" gives "D:\out".
        Return sFile.Substring(0, sFile.LastIndexOf("\"))
    End Function

    ''' <summary>
    ''' Asks for a file to save, offering sDefault; "" when cancelled.
    ''' </summary>
    Private Function s_TpSave(ByVal sTitle As String, ByVal sDefault As String) As String
        sfdSaveFileDialog.Title = sTitle
        ' sDefault is usually a full path built from the input's stem, such as s_TpStem(sFile) &
        ' "_freq.txt", so the suggested output sits beside the input.
        sfdSaveFileDialog.FileName = sDefault
        If sfdSaveFileDialog.ShowDialog <> Windows.Forms.DialogResult.OK Then Return ""
        Return sfdSaveFileDialog.FileName.Replace("/", "\")
    End Function

    ''' <summary>
    ''' Reads a whole number from an InputBox. Val takes the leading number and ignores spaces, so
    ''' "12 rows" gives 12, "1 2" gives 12 and "abc" gives 0. CInt then rounds halves to even, so
    ''' "2.5" gives 2 and "3.5" gives 4. A cancel returns "", which also gives 0; under Select Case
    ''' that matches no Case, while handlers built on If...Else send it to their Else branch.
    ''' </summary>
    Private Function i_TpAsk(ByVal sPrompt As String, ByVal iDefault As Integer) As Integer
        Return CInt(Val(InputBox(sPrompt, , CStr(iDefault))))
    End Function

    ''' <summary>
    ''' The result is True only for Yes. The YesNo style offers no Cancel button, so every question
    ''' forces one of the two answers and the handler carries on.
    ''' </summary>
    Private Function b_TpYes(ByVal sQuestion As String) As Boolean
        Return MsgBox(sQuestion, MsgBoxStyle.YesNo) = MsgBoxResult.Yes
    End Function

    ''' <summary>
    ''' Splits the reply at commas and reads each piece with Val, so "2, 3" gives {2, 3} and "0,,4"
    ''' gives {0, 0, 4}. An empty reply or a cancel still yields one element, {0}, because splitting
    ''' "" produces one empty string. Handlers read the result by position, so the order typed is
    ''' the order used.
    ''' </summary>
    Private Function i_TpCols(ByVal sPrompt As String, ByVal sDefault As String) As Integer()
        Return InputBox(sPrompt, , sDefault).Split(","c).Select(Function(s) CInt(Val(s))).ToArray
    End Function

    ''' <summary>
    ''' The status bar is set before the modal box opens, so it already reads Finished while the box
    ''' waits. An empty sResult shows just "Finished!"; otherwise the result appears on a second
    ''' line.
    ''' </summary>
    Private Sub TpFinished(ByVal sResult As String)
        sbrStatusBar.Text = "Finished"
        MsgBox("Finished!" & If(sResult = "", "", vbCrLf & sResult))
    End Sub

    ''' <summary>
    ''' Every default output name is this value plus a suffix such as "_freq.txt", which keeps
    ''' suggested outputs beside their input. The exact form of the stem is whatever
    ''' s_ChopFileNameExtension returns.
    ''' </summary>
    Private Function s_TpStem(ByVal sFile As String) As String
        Return s_ChopFileNameExtension(sFile)
    End Function

    ''' <summary>
    ''' The first prompt picks the variant, and the files, options and save path follow. A cancelled
    ''' open or save dialog leaves the sub before any job runs. InputBox and Yes/No answers cannot
    ''' abort; a cancelled InputBox just passes "" or 0 on. Column numbers are passed exactly as
    ''' typed, and each prompt tells the user whether the first column is 0 or 1. That prompt text
    ''' must agree with what the called routine expects.
    ''' </summary>
    Private Sub mnuTpFrequencies_Click(sender As Object, e As EventArgs) Handles mnuTpFrequencies.Click
        Select Case i_TpAsk("Count the values of a column in:" & vbCrLf & "1 = a file, cells may hold several values" & vbCrLf & "2 = all files in a folder" & vbCrLf & "3 = a file, adding up a frequency column", 1)
            Case 1
                Dim sFile As String = s_TpOpen("Tab-separated file") : If sFile = "" Then Exit Sub
                Dim iCol As Integer = i_TpAsk("Column to count (first column is 1)", 1)
                ' The separator is passed verbatim; a cancel passes "".
                Dim sSep As String = InputBox("Separator between values in a cell", , ";")
                Dim bOnce As Boolean = b_TpYes("Count each value only once per cell?")
                ' The save path is asked last, after every option, so cancelling it discards the
                ' answers and nothing is written.
                Dim sSave As String = s_TpSave("Frequency table", s_TpStem(sFile) & "_freq.txt") : If sSave = "" Then Exit Sub
                TextProcessing.CountFrequencyOfTextsInColumnNVariableSeparator(sFile, iCol, sSave, sSep, bOnce)
                TpFinished(sSave)
            Case 2
                ' The folder is found through any file in it, as s_TpFolder requires.
                Dim sFolder As String = s_TpFolder("Folder of tab-separated files") : If sFolder = "" Then Exit Sub
                Dim iCol As Integer = i_TpAsk("Column to count (first column is 1)", 1)
                ' This is a file pattern, "*.txt" by default, passed as typed to choose which
                ' files of the folder are read.
                Dim sEnding As String = InputBox("Files to read", , "*.txt")
                ' The default output is "frequencies.txt" inside the folder being read; "C:\data"
                ' suggests "C:\data\frequencies.txt".
                Dim sSave As String = s_TpSave("Frequency table", sFolder & "\frequencies.txt") : If sSave = "" Then Exit Sub
                TextProcessing.CountFrequencyOfTextsInColumnNForAllFilesInFolder(sFolder, iCol, sEnding, sSave, Me)
                TpFinished(sSave)
            Case 3
                Dim sFile As String = s_TpOpen("Tab-separated file") : If sFile = "" Then Exit Sub
                Dim iCol As Integer = i_TpAsk("Column of texts (first column is 1)", 1)
                ' The defaults 1 and 2 assume the texts are in the first column and their counts
                ' in the second. Both prompts count from 1, as in the other two variants.
                Dim iFreqCol As Integer = i_TpAsk("Column of frequencies (first column is 1)", 2)
                Dim sSep As String = InputBox("Separator between texts in a cell", , ";")
                Dim bLower As Boolean = b_TpYes("Convert the texts to lower case?")
                Dim sSave As String = s_TpSave("Frequency table", s_TpStem(sFile) & "_freq.txt") : If sSave = "" Then Exit Sub
                TextProcessing.CountFrequencyOfTextsInColumnNVariableSeparatorAndFreq(sFile, iCol, iFreqCol, bLower, sSave, sSep)
                TpFinished(sSave)
        End Select
    End Sub

    Private Sub mnuTpWordCounts_Click(sender As Object, e As EventArgs) Handles mnuTpWordCounts.Click
        Dim sFile As String = s_TpOpen("Tab-separated file with a text column") : If sFile = "" Then Exit Sub
        ' Unlike the frequency jobs, this one counts columns from 0, so the default 0 means the
        ' first column.
        Dim iCol As Integer = i_TpAsk("Text column (first column is 0)", 0)
        Dim bHeader As Boolean = b_TpYes("Does the file start with a header line?")
        Dim sSave As String = s_TpSave("Word count statistics", s_TpStem(sFile) & "_words.txt") : If sSave = "" Then Exit Sub
        ' The handler owns the writer. It creates it, replacing any file already at sSave, lets
        ' the job write through it, and then closes it. Closing flushes the text to disk before
        ' the user is told the job has finished.
        Dim swOut As New StreamWriter(sSave)
        TextProcessing.CountWordsInColumnN(sFile, iCol, bHeader, swOut)
        swOut.Close()
        TpFinished(sSave)
    End Sub

    Private Sub mnuTpSums_Click(sender As Object, e As EventArgs) Handles mnuTpSums.Click
        ' The variant is asked before the file, so one open dialog serves all four. The file is
        ' still asked for when the choice is 0; then no Case runs and nothing is reported.
        Dim iChoice As Integer = i_TpAsk("1 = total of a column" & vbCrLf & "2 = totals of several columns, as a row" & vbCrLf & "3 = add a column summing some columns of each row" & vbCrLf & "4 = subtract columns from a column", 1)
        Dim sFile As String = s_TpOpen("Tab-separated file") : If sFile = "" Then Exit Sub
        Select Case iChoice
            Case 1
                Dim iCol As Integer = i_TpAsk("Column to add up (first column is 1)", 1)
                Dim bHeader As Boolean = b_TpYes("Skip the first (header) line?")
                ' fTotal is the figure shown for both variants. iTotal is filled only by the
                ' whole-number sum and is then copied into fTotal.
                Dim fTotal As Double, iTotal, iValid, iNonNull, iLines As Integer
                ' Yes sums the column as Integer and No as Double. The counters after the total
                ' are filled by whichever routine runs.
                If b_TpYes("Add up whole numbers (Yes), or numbers with decimals (No)?") Then
                    TextProcessing.SumIntegerColumnOfFile(sFile, iCol, bHeader, iTotal, iValid, iNonNull, iLines)
                    fTotal = iTotal
                Else
                    TextProcessing.SumDoubleColumnOfFile(sFile, iCol, bHeader, fTotal, iValid, iNonNull, iLines)
                End If
                ' A total of 42.5 from 10 non-empty cells of 12 lines reads "Total 42.5 from 10
                ' non-empty cells of 12 lines".
                TpFinished("Total " & fTotal & " from " & iNonNull & " non-empty cells of " & iLines & " lines")
            Case 2
                ' Commas are turned into tabs, so the routine always receives tab-separated column
                ' numbers. "1,3,4" becomes 1, 3 and 4 separated by tabs, and an entry already
                ' typed with tabs is left as it is.
                Dim sCols As String = InputBox("Columns to add up, separated by tabs or commas (first column is 1)", , "1").Replace(",", vbTab)
                Dim bHeader As Boolean = b_TpYes("Skip the first (header) line?")
                Dim sSave As String = s_TpSave("Totals", s_TpStem(sFile) & "_totals.txt") : If sSave = "" Then Exit Sub
                Dim swOut As New StreamWriter(sSave)
                TextProcessing.WriteSumColumnsOfFile(sFile, sCols, bHeader, swOut)
                swOut.Close()
                TpFinished(sSave)
            Case 3
                ' Here the numbers are separated by spaces and passed as one string, for example
                ' "1 2" for the first two columns. The text the routine returns is what TpFinished
                ' shows.
                Dim sCols As String = InputBox("Columns to add up, separated by spaces (first column is 1)", , "1 2")
                Dim bPositive As Boolean = b_TpYes("Only add positive values?")
                Dim sSave As String = s_TpSave("File with row sums", s_TpStem(sFile) & "_sums.txt") : If sSave = "" Then Exit Sub
                TpFinished(TextProcessing.s_SumSpecifiedColsInFile(sFile, sCols, bPositive, sSave))
            Case 4
                Dim iMain As Integer = i_TpAsk("Column to subtract from (first column is 1)", 1)
                ' The whole array is passed on. The default "2,3" names the second and third
                ' columns.
                Dim iSubtract() As Integer = i_TpCols("The two columns to subtract, separated by commas", "2,3")
                ' The suggested block width is the number of tab-separated fields in the file's
                ' first line; a first line with four fields gives 4. s_FirstLineOfFile reads that
                ' line before the prompt appears.
                Dim iPeriod As Integer = i_TpAsk("Columns in each repeating block of columns", s_FirstLineOfFile(sFile).Split(CChar(vbTab)).Length)
                Dim sSave As String = s_TpSave("File with differences", s_TpStem(sFile) & "_diff.txt") : If sSave = "" Then Exit Sub
                TextProcessing.SubtractCols(sFile, iMain, iSubtract, iPeriod, sSave)
                TpFinished(sSave)
        End Select
    End Sub

    Private Sub mnuTpCharCounts_Click(sender As Object, e As EventArgs) Handles mnuTpCharCounts.Click
        ' Several files can be picked at once, and an empty array means the dialog was cancelled.
        Dim sFiles() As String = s_TpOpenMany("Tab-separated files") : If sFiles.Length = 0 Then Exit Sub
        Dim iCol As Integer = i_TpAsk("Column (first column is 0)", 0)
        ' An empty reply, which is also what Cancel gives, switches the job to counting cell
        ' lengths instead of a character.
        Dim sChar As String = InputBox("Character to count in the column, or nothing to count cell lengths", , "")
        ' No output path is chosen for either routine; the completion message only says the
        ' results are beside the inputs.
        If sChar = "" Then
            TextProcessing.CountLengthOfColNAllfiles(sFiles, iCol, Me)
        Else
            TextProcessing.CountCharsInColNAllfiles(sFiles, iCol, sChar, Me)
        End If
        TpFinished("Results are beside the files")
    End Sub

    Private Sub mnuTpLetterRepetition_Click(sender As Object, e As EventArgs) Handles mnuTpLetterRepetition.Click
        Dim sFile As String = s_TpOpen("Tab-separated file of words and frequencies") : If sFile = "" Then Exit Sub
        Dim bHeader As Boolean = b_TpYes("Does the file start with a header line?")
        Dim iTextCol As Integer = i_TpAsk("Word column (first column is 0)", 0)
        Dim iFreqCol As Integer = i_TpAsk("Frequency column (first column is 0)", 1)
        ' The spelling list comes from a second open dialog. Cancelling it leaves after the first
        ' file and both column numbers have already been asked.
        Dim sSpelling As String = s_TpOpen("Sorted list of correctly spelled words") : If sSpelling = "" Then Exit Sub
        Dim sSave As String = s_TpSave("Letter repetition statistics", s_TpStem(sFile) & "_repetition.txt") : If sSave = "" Then Exit Sub
        TextProcessing.AnalyseLetterRepetitionInWords(sFile, bHeader, iTextCol, iFreqCol, sSpelling, sSave)
        TpFinished(sSave)
    End Sub

    Private Sub mnuTpConsolidateTables_Click(sender As Object, e As EventArgs) Handles mnuTpConsolidateTables.Click
        Dim sFolder As String = s_TpFolder("Folder of row/column/cell record files") : If sFolder = "" Then Exit Sub
        ' The folder is the only input. No save dialog is shown, so the routine settles its own
        ' output names.
        TextProcessing.ConsolidateFileColumnSetsAllFiles(sFolder)
        TpFinished("Tables are beside the files")
    End Sub

    Private Sub mnuTpCleanUp_Click(sender As Object, e As EventArgs) Handles mnuTpCleanUp.Click
        Dim iChoice As Integer = i_TpAsk("1 = unquote all quoted tab-separated files in a folder" & vbCrLf & "2 = join lines, keeping blank lines as breaks" & vbCrLf & "3 = remove <...> markup" & vbCrLf & "4 = turn \n into line breaks in all .txt files of a folder", 1)
        ' Choices 1 and 4 work on a folder, and 2 and 3 on one file. Any other number, including 0
        ' from a cancelled prompt, matches neither branch, so the sub ends with no further dialog
        ' and no message.
        If iChoice = 1 OrElse iChoice = 4 Then
            Dim sFolder As String = s_TpFolder(If(iChoice = 1, "Folder of quoted tab-separated files", "Folder of .txt files")) : If sFolder = "" Then Exit Sub
            ' The single-line If chooses between the two folder jobs on the same iChoice already
            ' tested above.
            If iChoice = 1 Then TextProcessing.ConvertTabDelimitedQuotedToStandardTabDelimitedAllFiles(sFolder) Else TextProcessing.ReplaceNWithNewline(sFolder)
            TpFinished(sFolder)
        ElseIf iChoice = 2 OrElse iChoice = 3 Then
            Dim sFile As String = s_TpOpen("Text file") : If sFile = "" Then Exit Sub
            Dim sSave As String = s_TpSave("Cleaned file", s_TpStem(sFile) & "_clean.txt") : If sSave = "" Then Exit Sub
            ' This is the same single-line choice for the two file jobs; both read sFile and write
            ' the separate sSave.
            If iChoice = 2 Then TextProcessing.ReplaceConsecutiveLineBreaksWithSingle(sFile, sSave) Else TextProcessing.RemoveMarkupFromTextFile(sFile, sSave)
            TpFinished(sSave)
        End If
    End Sub

    Private Sub mnuTpQueryMatches_Click(sender As Object, e As EventArgs) Handles mnuTpQueryMatches.Click
        Dim sQueries As String = s_TpOpen("Tab-separated file of queries") : If sQueries = "" Then Exit Sub
        Dim iQueryCol As Integer = i_TpAsk("Query column (first column is 0)", 0)
        Dim sSearched As String = s_TpOpen("Tab-separated file to search") : If sSearched = "" Then Exit Sub
        Dim iFirst As Integer = i_TpAsk("First column to search (first column is 0)", 0)
        ' The last column defaults to the first, so accepting both defaults searches a single
        ' column.
        Dim iLast As Integer = i_TpAsk("Last column to search", iFirst)
        Dim sSave As String = s_TpSave("Matches", s_TpStem(sSearched) & "_matches.txt") : If sSave = "" Then Exit Sub
        ' The returned match count is joined to the path in the message, for example "17 matches
        ' in C:\data\x_matches.txt".
        TpFinished(TextProcessing.i_CountQueryMatchesInFile2(sQueries, iQueryCol, iFirst, iLast, sSearched, sSave, Me) & " matches in " & sSave)
    End Sub

    Private Sub mnuTpAnnotateColumn_Click(sender As Object, e As EventArgs) Handles mnuTpAnnotateColumn.Click
        Dim sFile As String = s_TpOpen("Tab-separated file") : If sFile = "" Then Exit Sub
        ' The terms are asked before the column and passed as one "|"-separated string; an empty
        ' reply passes "".
        Dim sTerms As String = InputBox("Terms to find, separated by |", , "")
        Dim iCol As Integer = i_TpAsk("Column to annotate (first column is 0)", 0)
        Dim sSave As String = s_TpSave("Annotated file", s_TpStem(sFile) & "_annotated.txt") : If sSave = "" Then Exit Sub
        TpFinished(TextProcessing.i_AnnotateColumnWithExtractsMatchingTerms(sFile, sTerms, iCol, sSave, Me) & " lines annotated in " & sSave)
    End Sub

    Private Sub mnuTpTextBetween_Click(sender As Object, e As EventArgs) Handles mnuTpTextBetween.Click
        Dim sFile As String = s_TpOpen("Text file") : If sFile = "" Then Exit Sub
        Dim sStart As String = InputBox("Start marker", , "")
        Dim sEnd As String = InputBox("End marker", , "")
        ' Yes and No select two different routines, not two settings of one routine.
        Dim bPerLine As Boolean = b_TpYes("Take one piece from each line (Yes), or every piece across the file (No)?")
        Dim sSave As String = s_TpSave("Extracted text", s_TpStem(sFile) & "_extracts.txt") : If sSave = "" Then Exit Sub
        If bPerLine Then
            TextProcessing.s_ExtractTextFromPatternsInFiles(sFile, sStart, sEnd, sSave)
        Else
            TextProcessing.CopyTextBetweenStartAndEndStrings(sFile, sStart, sEnd, sSave, Me)
        End If
        TpFinished(sSave)
    End Sub

    Private Sub mnuTpCorrelations_Click(sender As Object, e As EventArgs) Handles mnuTpCorrelations.Click
        ' Only 1 selects the column-set correlation. In the Else branch only 2 selects the plain
        ' length correlation, so every other answer reaches the grouped variant.
        Dim iChoice As Integer = i_TpAsk("1 = correlate a set of columns" & vbCrLf & "2 = correlate a number column with the length of a text column" & vbCrLf & "3 = as 2, for each value of a group column", 1)
        Dim sFile As String = s_TpOpen("Tab-separated file with a header line") : If sFile = "" Then Exit Sub
        ' The save path is asked before the variant's own options, so cancelling it avoids all the
        ' further questions.
        Dim sSave As String = s_TpSave("Correlations", s_TpStem(sFile) & "_correlations.txt") : If sSave = "" Then Exit Sub
        If iChoice = 1 Then
            Dim iCols() As Integer = i_TpCols("Columns to correlate, separated by commas (first column is 0)", "0,1")
            Dim bComplete As Boolean = b_TpYes("Use only rows with all of these columns filled?")
            Dim bBlanksZero As Boolean = b_TpYes("Count blank cells as zero?")
            ' Both routines write through this one writer, the headers routine first, so whatever
            ' it writes comes before the correlations in the same file. The handler closes the
            ' writer once both have run.
            Dim swOut As New StreamWriter(sSave)
            TextProcessing.CorrelateSetOfColumnsInFile_headers(sFile, iCols, swOut)
            TextProcessing.CorrelateSetOfColumnsInFile(sFile, iCols, bComplete, bBlanksZero, swOut)
            swOut.Close()
        Else
            Dim iNumberCol As Integer = i_TpAsk("Number column (first column is 0)", 0)
            Dim iTextCol As Integer = i_TpAsk("Text column (first column is 0)", 1)
            Dim bLog As Boolean = b_TpYes("Use the log of the text length?")
            If iChoice = 2 Then
                TextProcessing.CorrelateColNwithLengthM(sFile, iNumberCol, iTextCol, bLog, sSave)
            Else
                ' The group column is asked inside the argument list, so its prompt appears after
                ' the log question and just before the routine runs.
                TextProcessing.CorrelateColNwithLengthMbyColP(sFile, iNumberCol, iTextCol, bLog, i_TpAsk("Group column (first column is 0)", 2), sSave)
            End If
        End If
        TpFinished(sSave)
    End Sub

    Private Sub mnuTpApa_Click(sender As Object, e As EventArgs) Handles mnuTpApa.Click
        Dim sFile As String = s_TpOpen("APA references, one per line") : If sFile = "" Then Exit Sub
        ' The typed style is passed as text and also names the output: "Emerald" suggests the stem
        ' plus "_Emerald.txt". Spelling and case are kept exactly as typed.
        Dim sStyle As String = InputBox("Style to convert to: Emerald, Oxhums or EPDLI", , "Emerald")
        Dim sSave As String = s_TpSave("Converted references", s_TpStem(sFile) & "_" & sStyle & ".txt") : If sSave = "" Then Exit Sub
        TextProcessing.ApaToOtherFormat(sFile, sSave, sStyle)
        TpFinished(sSave)
    End Sub

    Private Sub mnuTpYouTubeFill_Click(sender As Object, e As EventArgs) Handles mnuTpYouTubeFill.Click
        ' The answer is compared with 1 directly, so any other answer, including a cancelled
        ' prompt, runs the channel ID variant in the Else branch.
        If i_TpAsk("1 = fill blank video channel IDs and titles in a comment file" & vbCrLf & "2 = replace the search column with channel IDs", 1) = 1 Then
            Dim sVideos As String = s_TpOpen("Video information file") : If sVideos = "" Then Exit Sub
            ' Three numbers are read for each file, in the order video ID, channel ID and title,
            ' and are used by position as iCols(0) to iCols(2).
            Dim iCols() As Integer = i_TpCols("Video ID, channel ID and title columns of the video file, separated by commas (first column is 0)", "0,1,2")
            Dim sComments As String = s_TpOpen("Comment file") : If sComments = "" Then Exit Sub
            Dim iCommentCols() As Integer = i_TpCols("Video ID, channel ID and title columns of the comment file, separated by commas", "0,1,2")
            ' Both output paths must be chosen; cancelling either one leaves before anything is
            ' written.
            Dim sComplete As String = s_TpSave("Comments with all blanks filled", s_TpStem(sComments) & "_complete.txt") : If sComplete = "" Then Exit Sub
            Dim sIncomplete As String = s_TpSave("Comments still with blanks", s_TpStem(sComments) & "_incomplete.txt") : If sIncomplete = "" Then Exit Sub
            Dim iUpdated As Integer
            ' iUpdated is passed to the routine, and its value afterwards is shown as the number
            ' of updated comments.
            TextProcessing.FillBlanksInCommentFileFromVidInfoFile(sVideos, iCols(0), iCols(1), iCols(2), sComments, iCommentCols(0), iCommentCols(1), iCommentCols(2), sComplete, sIncomplete, iUpdated, 0)
            TpFinished(iUpdated & " comments updated")
        Else
            Dim sComments As String = s_TpOpen("Comment file") : If sComments = "" Then Exit Sub
            Dim iCommentCols() As Integer = i_TpCols("Search and video ID columns of the comment file, separated by commas (first column is 0)", "0,1")
            Dim sVideos As String = s_TpOpen("Video information file") : If sVideos = "" Then Exit Sub
            Dim iCols() As Integer = i_TpCols("Video ID, channel ID and channel name columns of the video file, separated by commas", "0,1,2")
            Dim bAppendName As Boolean = b_TpYes("Add the channel name after the ID?")
            Dim bRemove As Boolean = b_TpYes("Leave out comments with no valid match?")
            Dim sSave As String = s_TpSave("Comments with channel IDs", s_TpStem(sComments) & "_channels.txt") : If sSave = "" Then Exit Sub
            ' The file for unmatched comments is s_TpStem(sSave) & "_invalid.txt", named after the
            ' chosen save path rather than the comment file. The routine's returned text becomes
            ' the completion message.
            TpFinished(TextProcessing.s_ReplaceSearchWithChannelIDs(sComments, iCommentCols(0), iCommentCols(1), sVideos, iCols(0), iCols(1), iCols(2), bAppendName, bRemove, sSave, s_TpStem(sSave) & "_invalid.txt", Me))
        End If
    End Sub

    Private Sub mnuTpYouTubeDescribe_Click(sender As Object, e As EventArgs) Handles mnuTpYouTubeDescribe.Click
        Dim iChoice As Integer = i_TpAsk("1 = frequency tables of searches and videos" & vbCrLf & "2 = keep one comment per commenter per video", 1)
        Dim sComments As String = s_TpOpen("Comment file") : If sComments = "" Then Exit Sub
        If iChoice = 1 Then
            Dim iCols() As Integer = i_TpCols("Search and video ID columns, separated by commas (first column is 0)", "0,1")
            ' No save dialog is shown. The two frequency files are the comment file's stem plus
            ' "_channel freq.txt" and "_video freq.txt".
            TextProcessing.DescribeYouTubeCommentFile(sComments, iCols(0), iCols(1), s_TpStem(sComments) & "_channel freq.txt", s_TpStem(sComments) & "_video freq.txt", Me)
            TpFinished("Frequency files are beside the comment file")
        Else
            Dim iCols() As Integer = i_TpCols("Search, video ID and commenter columns, separated by commas (first column is 0)", "0,1,2")
            ' The suggested name contains a space, "_one per commenter.txt", and is kept as typed.
            Dim sSave As String = s_TpSave("Filtered comments", s_TpStem(sComments) & "_one per commenter.txt") : If sSave = "" Then Exit Sub
            TextProcessing.YouTubeFilterCommentsToOnePerCommenterPerVideo(sComments, iCols(0), iCols(1), iCols(2), sSave, Me)
            TpFinished(sSave)
        End If
    End Sub

    Private Sub mnuTpRandomSample_Click(sender As Object, e As EventArgs) Handles mnuTpRandomSample.Click
        ' A cancelled choice gives 0, which matches no Case, so nothing more is asked.
        Select Case i_TpAsk("1 = random lines from each file in a folder" & vbCrLf & "2 = random lines for each value of a column" & vbCrLf & "3 = a given number of random lines for chosen values of a column", 1)
            Case 1
                Dim sFolder As String = s_TpFolder("Folder of files") : If sFolder = "" Then Exit Sub
                Dim sPattern As String = InputBox("Files to read", , "*.txt")
                Dim iLines As Integer = i_TpAsk("Lines to take from each file", 10)
                Dim bHeader As Boolean = b_TpYes("Do the files start with a header line?")
                ' The default sample path lies inside the folder being sampled.
                Dim sSave As String = s_TpSave("Sample", sFolder & "\sample.txt") : If sSave = "" Then Exit Sub
                TextProcessing.RandomSelectLinesFromFilesInFolder(sFolder, sPattern, iLines, bHeader, sSave, Me)
                TpFinished(sSave)
            Case 2
                Dim sFile As String = s_TpOpen("Tab-separated file") : If sFile = "" Then Exit Sub
                Dim iCol As Integer = i_TpAsk("Column (first column is 0)", 0)
                Dim iSize As Integer = i_TpAsk("Lines to take for each value", 10)
                Dim sSave As String = s_TpSave("Sample", s_TpStem(sFile) & "_sample.txt") : If sSave = "" Then Exit Sub
                TextProcessing.RandomlyCopyNLinesFromColumns(sFile, iCol, iSize, sSave, Me)
                TpFinished(sSave)
            Case 3
                Dim sFile As String = s_TpOpen("Tab-separated file") : If sFile = "" Then Exit Sub
                Dim iCol As Integer = i_TpAsk("Column (first column is 0)", 0)
                ' Values and counts are typed as one comma list and passed as a flat array.
                ' "news,50,sport,20" gives {"news","50","sport","20"}, so values and counts
                ' alternate from index 0; an empty reply gives {""}.
                Dim sPairs() As String = InputBox("Values and numbers of lines, as value,number,value,number", , "").Split(","c)
                Dim sSave As String = s_TpSave("Sample", s_TpStem(sFile) & "_sample.txt") : If sSave = "" Then Exit Sub
                TextProcessing.CopyRandomLinesForEachColValue(sFile, sPairs, iCol, sSave, Me)
                TpFinished(sSave)
        End Select
    End Sub

    Private Sub mnuTpShuffleSplit_Click(sender As Object, e As EventArgs) Handles mnuTpShuffleSplit.Click
        ' The choice decides only the open dialog's title and the later Case. The header question
        ' is asked for every variant, before the Select.
        Dim iChoice As Integer = i_TpAsk("1 = shuffle the lines of a file" & vbCrLf & "2 = split a file into N random parts" & vbCrLf & "3 = split every file of a folder in two at random" & vbCrLf & "4 = split a file in two at random by proportion or count", 1)
        Dim sFile As String = s_TpOpen(If(iChoice = 3, "Any file in the folder", "Text file")) : If sFile = "" Then Exit Sub
        Dim bHeader As Boolean = b_TpYes("Keep the first line as a header?")
        Select Case iChoice
            Case 1
                Dim sSave As String = s_TpSave("Shuffled file", s_TpStem(sFile) & "_shuffled.txt") : If sSave = "" Then Exit Sub
                TextProcessing.CopyFileWithLinesInRandomOrder(sFile, bHeader, sSave)
            Case 2
                ' Cases 2 and 3 show no save dialog, and the message after the Select points to
                ' where the input lies.
                TextProcessing.SplitFileInNRandomly(sFile, bHeader, i_TpAsk("Number of parts", 2))
            Case 3
                ' This passes the chosen file itself; the dialog title asks for any file in the
                ' folder.
                TextProcessing.SplitAllFilesInFolderInTwoRandomly(sFile, bHeader, i_TpAsk("Number of random splits of each file", 1))
            Case 4
                ' A proportion of 0, or anything Val reads as 0 such as an empty reply, switches
                ' to asking for a line count. Any other value is passed with a count of 0, so
                ' "0.3" gives proportion 0.3 and count 0.
                Dim fProportion As Double = Val(InputBox("Proportion of lines for the first file (0 to use a count)", , "0.5"))
                Dim iCount As Integer = If(fProportion = 0, i_TpAsk("Lines for the first file", 100), 0)
                ' The two outputs are the stem plus "a.txt" and the stem plus "b.txt", with no
                ' separator before the letter.
                TpFinished(TextProcessing.s_SplitFileInTwoRandomlyByProportionOfCount(sFile, fProportion, iCount, bHeader, s_TpStem(sFile) & "a.txt", s_TpStem(sFile) & "b.txt"))
                ' Leaving here stops the general message after the Select from being shown as
                ' well.
                Exit Sub
        End Select
        TpFinished("The new files are beside " & sFile)
    End Sub

    Private Sub mnuTpSequentialSplit_Click(sender As Object, e As EventArgs) Handles mnuTpSequentialSplit.Click
        Dim iChoice As Integer = i_TpAsk("1 = split a file into N parts in order" & vbCrLf & "2 = a file per line, for every .txt file of a folder" & vbCrLf & "3 = each cell on its own line", 1)
        ' Variant 2 asks for any .txt file so that its folder can be found.
        Dim sFile As String = s_TpOpen(If(iChoice = 2, "Any .txt file in the folder", "Text file")) : If sFile = "" Then Exit Sub
        Select Case iChoice
            Case 1
                Dim bHeader As Boolean = b_TpYes("Copy the first line to every part as a header?")
                ' The part count is passed as text; 4 becomes "4".
                TextProcessing.SplitFileIntoNFiles(sFile, bHeader, CStr(i_TpAsk("Number of parts", 2)))
                TpFinished("The parts are beside " & sFile)
            Case 2
                TextProcessing.SplitAllFilesInFolderIntoSeparateFilePerLine(sFile)
                TpFinished("The files are in the folder of " & sFile)
            Case 3
                Dim sSave As String = s_TpSave("File with a cell per line", s_TpStem(sFile) & "_cells.txt") : If sSave = "" Then Exit Sub
                ' The returned line count is placed at the start of the message.
                TpFinished(TextProcessing.i_WriteOneColPerLine(sFile, sSave) & " lines written to " & sSave)
        End Select
    End Sub

    Private Sub mnuTpSplitByDateOrCols_Click(sender As Object, e As EventArgs) Handles mnuTpSplitByDateOrCols.Click
        Dim bByDate As Boolean = b_TpYes("Split by the date in a column (Yes), or by the number of columns in each line (No)?")
        Dim sFile As String = s_TpOpen("Tab-separated file") : If sFile = "" Then Exit Sub
        If bByDate Then
            Dim sMsg As String = ""
            ' sMsg is handed to the routine, and whatever it holds afterwards becomes the
            ' completion message. The date column is asked inside the call, after the file.
            TextProcessing.SplitFileByDate(sFile, i_TpAsk("Date column (first column is 0)", 0), sMsg, Me)
            TpFinished(sMsg)
        Else
            Dim bHeader As Boolean = b_TpYes("Copy the first line to each file?")
            ' The lines go to two outputs, both chosen by the user, the majority file first. Only
            ' the first path is reported.
            Dim sMajority As String = s_TpSave("Lines with the most common number of columns", s_TpStem(sFile) & "_majority.txt") : If sMajority = "" Then Exit Sub
            Dim sOther As String = s_TpSave("Other lines", s_TpStem(sFile) & "_other.txt") : If sOther = "" Then Exit Sub
            TextProcessing.SplitFileBasedOnColumnCount(sFile, bHeader, sMajority, sOther)
            TpFinished(sMajority)
        End If
    End Sub

    Private Sub mnuTpSplitByText_Click(sender As Object, e As EventArgs) Handles mnuTpSplitByText.Click
        Dim bSplit As Boolean = b_TpYes("Split the file into matching and other rows (Yes), or copy the rows matching a set of texts in several columns (No)?")
        Dim sFile As String = s_TpOpen("Tab-separated file") : If sFile = "" Then Exit Sub
        If bSplit Then
            Dim iCol As Integer, sMatch As String = "", bUTF8, bHeader, bLower, bWhole As Boolean
            ' The options routine asks its own questions and sets the variables. A negative iCol
            ' after the call ends the sub before any save dialog; iCol starts at 0.
            TextProcessing.SetSplitFileBasedOnColNOptions(sFile, iCol, sMatch, bUTF8, bHeader, bLower, bWhole) : If iCol < 0 Then Exit Sub
            Dim sMatchFile As String = s_TpSave("Matching rows", s_TpStem(sFile) & "_match.txt") : If sMatchFile = "" Then Exit Sub
            Dim sNoMatch As String = s_TpSave("Other rows", s_TpStem(sFile) & "_nomatch.txt") : If sNoMatch = "" Then Exit Sub
            ' Both outputs come from save dialogs, the matching rows first, and only the matching
            ' file is reported.
            TextProcessing.SplitFileBasedOnColSearch(sFile, sMatch, iCol, bUTF8, bHeader, bLower, bWhole, sMatchFile, sNoMatch, Me)
            TpFinished(sMatchFile)
        Else
            ' The texts are one "|"-separated string, and the columns come as a comma list such as
            ' "0,2". The three Yes/No flags are asked next in the order shown.
            Dim sMatch As String = InputBox("Texts to match, separated by |", , "")
            Dim iCols() As Integer = i_TpCols("Columns to check, separated by commas (first column is 0)", "0")
            Dim bPartial As Boolean = b_TpYes("Allow a match with part of a cell?")
            Dim bAnyCase As Boolean = b_TpYes("Ignore case?")
            Dim bHeader As Boolean = b_TpYes("Always copy the first line?")
            Dim sSave As String = s_TpSave("Matching rows", s_TpStem(sFile) & "_match.txt") : If sSave = "" Then Exit Sub
            TextProcessing.CopyFileWhenColMatchesSetOfTexts(sFile, sMatch, iCols, bPartial, bAnyCase, bHeader, sSave)
            TpFinished(sSave)
        End If
    End Sub

    Private Sub mnuTpFilterRows_Click(sender As Object, e As EventArgs) Handles mnuTpFilterRows.Click
        Dim iChoice As Integer = i_TpAsk("Keep the rows whose column..." & vbCrLf & "1 = lies between two numbers" & vbCrLf & "2 = (several columns) add up to at least a number" & vbCrLf & "3 = has at least or at most N characters" & vbCrLf & "4 = is not empty (or not a given value)" & vbCrLf & "5 = is not empty, the rest to a second file" & vbCrLf & "6 = does not repeat in more than N consecutive rows" & vbCrLf & "7 = (the row) has between N and M columns" & vbCrLf & "8 = lies between a start text and a stop text" & vbCrLf & "9 = (in several files) matches a text with a high enough frequency", 1)
        ' Variant 9 is handled first and exits on its own, because it takes several files and its
        ' own save name. Variants 1 to 8 share the single-file setup below.
        If iChoice = 9 Then
            Dim sFiles() As String = s_TpOpenMany("Tab-separated files") : If sFiles.Length = 0 Then Exit Sub
            Dim iTextCol As Integer = i_TpAsk("Text column (first column is 0)", 0)
            Dim sMatch As String = InputBox("Text to match (lower case)", , "")
            Dim iValCol As Integer = i_TpAsk("Frequency column (first column is 0)", 1)
            Dim iMin As Integer = i_TpAsk("Minimum frequency", 1)
            Dim bHeader As Boolean = b_TpYes("Always copy the first line?")
            Dim sSave As String = s_TpSave("Matching rows", s_TpStem(sFiles(0)) & "_frequent.txt") : If sSave = "" Then Exit Sub
            TextProcessing.CopyFileWhenColFreqHighEnough(sFiles, iTextCol, sMatch, iValCol, iMin, bHeader, sSave)
            TpFinished(sSave)
            ' Without this exit, the single-file dialogs below would follow.
            Exit Sub
        End If
        ' For choices 1 to 8, the input file and the kept-rows path are both chosen before any
        ' column question.
        Dim sFile As String = s_TpOpen("Tab-separated file") : If sFile = "" Then Exit Sub
        Dim sSave2 As String = s_TpSave("Kept rows", s_TpStem(sFile) & "_kept.txt") : If sSave2 = "" Then Exit Sub
        ' sResult starts as the save path. Variants whose routines return text overwrite it, so
        ' the message is either that path or the routine's own report.
        Dim sResult As String = sSave2
        Select Case iChoice
            Case 1
                Dim iCol As Integer = i_TpAsk("Column (first column is 1)", 1)
                ' The bounds are asked inside the call, left to right, so "Lowest value" comes
                ' before "Highest value". Both go through i_TpAsk and are therefore whole numbers.
                TextProcessing.CopyLinesWithColBetweenXandY(sFile, iCol, i_TpAsk("Lowest value", 0), i_TpAsk("Highest value", 100), sSave2)
            Case 2
                Dim iFirst As Integer = i_TpAsk("First column to add (first column is 0)", 1)
                ' Unlike the bounds in Case 1, the minimum total is read with Val alone, so a
                ' decimal such as "2.5" is kept. The last column defaults to the first, which
                ' gives a one-column sum.
                TextProcessing.CopyLinesOfFileWhenColumnSumExceedsMinimum(sFile, iFirst, i_TpAsk("Last column to add", iFirst), Val(InputBox("Minimum total", , "1")), sSave2)
            Case 3
                Dim iCol As Integer = i_TpAsk("Column (first column is 0)", 0)
                Dim iLength As Integer = i_TpAsk("Number of characters", 10)
                ' The at-least or at-most question appears last, from inside the argument list.
                TextProcessing.CopyLinesOfFileWhenColNHasAtLeastMChars(sFile, iCol, iLength, b_TpYes("At least this many (Yes) or at most (No)?"), sSave2)
            Case 4
                Dim iCol As Integer = i_TpAsk("Column (first column is 0)", 0)
                ' The value that counts as empty defaults to "", and whatever is typed is passed
                ' unchanged.
                sResult = TextProcessing.s_CopyLinesWhenColNotNull(sFile, iCol, InputBox("Value that counts as empty", , ""), sSave2)
            Case 5
                Dim iCol As Integer = i_TpAsk("Column (first column is 1)", 1)
                ' The second output, for the remaining rows, is not chosen in a dialog; it is the
                ' stem plus "_empty.txt".
                sResult = TextProcessing.s_SplitLinesWhenColNotNull(sFile, iCol, b_TpYes("Copy the first line to both files?"), sSave2, s_TpStem(sFile) & "_empty.txt")
            Case 6
                Dim iCol As Integer = i_TpAsk("Column (first column is 1)", 1)
                ' This column counts from 1, while Cases 3 and 4 count from 0, so the prompt text
                ' is the only guide for each variant.
                sResult = TextProcessing.s_CopyFileIgnoringLinesWithNConsecutiveColumnK(sFile, iCol, i_TpAsk("Rows of a run of the same value to keep after its first row", 1), sSave2)
            Case 7
                Dim iMin As Integer = i_TpAsk("Fewest columns", 1)
                TextProcessing.SaveLinesWithAtLeastNCols(sFile, iMin, i_TpAsk("Most columns", 100), sSave2)
            Case 8
                Dim iCol As Integer = i_TpAsk("Column (first column is 1)", 1)
                Dim sStart As String = InputBox("Text in the column to start at", , "")
                Dim sStop As String = InputBox("Text in the column to stop at", , "")
                ' The returned number of copied lines is joined to the path, for example "120
                ' lines copied to C:\x_kept.txt".
                sResult = TextProcessing.i_CopyLinesOfFileUntilTextInColN(sFile, iCol, sStart, sStop, b_TpYes("Copy the first line as a header?"), sSave2) & " lines copied to " & sSave2
        End Select
        TpFinished(sResult)
    End Sub

    Private Sub mnuTpBestRowPerId_Click(sender As Object, e As EventArgs) Handles mnuTpBestRowPerId.Click
        ' The variant is a Yes/No question, so it cannot be cancelled, and one of the two routines
        ' runs once both file dialogs are accepted.
        Dim bHighest As Boolean = b_TpYes("Keep the row with the highest value for each ID (Yes), or the largest values of some columns over each run of duplicate keys (No)?")
        Dim sFile As String = s_TpOpen("Tab-separated file") : If sFile = "" Then Exit Sub
        Dim sSave As String = s_TpSave("Result", s_TpStem(sFile) & "_best.txt") : If sSave = "" Then Exit Sub
        If bHighest Then
            ' The ID column is iCols(0) and the value column is iCols(1). The header question is
            ' asked inside the call, after both.
            Dim iCols() As Integer = i_TpCols("ID and value columns, separated by commas (first column is 0)", "0,1")
            TextProcessing.CopyHighestValueByID(sFile, iCols(0), iCols(1), b_TpYes("Copy the first line?"), sSave)
        Else
            ' Three positions are read: the key, then the first and last columns of the range to
            ' take the largest of, passed as iCols(0), iCols(1) and iCols(2).
            Dim iCols() As Integer = i_TpCols("Key column, then the first and last columns to take the largest of, separated by commas (first column is 0)", "0,1,2")
            TextProcessing.MaxColsInDuplicateRows(sFile, iCols(0), iCols(1), iCols(2), sSave)
        End If
        TpFinished(sSave)
    End Sub

    Private Sub mnuTpKeepByFile2_Click(sender As Object, e As EventArgs) Handles mnuTpKeepByFile2.Click
        Dim iChoice As Integer = i_TpAsk("1 = keep the rows of file 1 whose key is in file 2" & vbCrLf & "2 = as 1, also matching keys that contain a file 2 key, the rest to a second file" & vbCrLf & "3 = split file 1 by whether any of its keys is in file 2" & vbCrLf & "4 = keep the rows of file 1 whose key is not in file 2", 1)
        Dim sFile1 As String = s_TpOpen("File 1, the rows to keep or drop") : If sFile1 = "" Then Exit Sub
        Dim sFile2 As String = s_TpOpen("File 2, the keys") : If sFile2 = "" Then Exit Sub
        ' One pair of numbers covers both files: the first is file 1's key column and the second
        ' is file 2's. Both count from 0.
        Dim iCols() As Integer = i_TpCols("Key column in file 1 and in file 2, separated by commas (first column is 0)", "0,0")
        ' The save path is asked before the variant's own questions, which come inside the Select.
        Dim sSave As String = s_TpSave("Kept rows", s_TpStem(sFile1) & "_match.txt") : If sSave = "" Then Exit Sub
        Select Case iChoice
            Case 1
                TextProcessing.CopyFileWhenColsMatch(sFile1, sFile2, iCols(0), iCols(1), sSave)
            Case 2
                Dim bHeader As Boolean = b_TpYes("Copy the first line?")
                ' Rows without a match go to file 1's stem plus "_nomatch.txt". The exact-match
                ' question is asked inside the call, after the header question.
                TextProcessing.CopyFile1WhenColsContainFile2(sFile1, sFile2, iCols(0), iCols(1), bHeader, b_TpYes("Only exact matches?"), sSave, s_TpStem(sFile1) & "_nomatch.txt")
            Case 3
                Dim sSep As String = InputBox("Separator between keys in a cell of file 1", , ";")
                Dim bTrim As Boolean = b_TpYes("Trim the keys before comparing?")
                ' Keys in a cell of file 1 are split at the typed separator. The trim question
                ' comes before the blank-keys question, which is asked inside the call.
                TextProcessing.SplitFileWhenColsMatch(sFile1, sFile2, iCols(0), iCols(1), sSep, bTrim, b_TpYes("Ignore blank keys?"), sSave, s_TpStem(sFile1) & "_nomatch.txt")
            Case 4
                TextProcessing.CopyFileWhenColDoesntMatchFile2(sFile1, sFile2, iCols(0), iCols(1), b_TpYes("Copy the first line?"), sSave)
        End Select
        TpFinished(sSave)
    End Sub

    Private Sub mnuTpJoin_Click(sender As Object, e As EventArgs) Handles mnuTpJoin.Click
        Dim iChoice As Integer = i_TpAsk("1 = join two files line by line" & vbCrLf & "2 = join two files on a key column" & vbCrLf & "3 = merge several files on a key column, keeping all columns" & vbCrLf & "4 = merge one column of dated snapshot files into a table", 1)
        If iChoice = 1 OrElse iChoice = 2 Then
            Dim sFile1 As String = s_TpOpen("First file") : If sFile1 = "" Then Exit Sub
            Dim sFile2 As String = s_TpOpen("Second file") : If sFile2 = "" Then Exit Sub
            Dim sSave As String = s_TpSave("Joined file", s_TpStem(sFile1) & "_joined.txt") : If sSave = "" Then Exit Sub
            If iChoice = 1 Then
                TextProcessing.Merge2TabSeparatedFiles(sFile1, sFile2, sSave)
            Else
                Dim iCols() As Integer = i_TpCols("Key column in the first and in the second file, separated by commas (first column is 0)", "0,0")
                ' Both key columns come from one comma list, and the form is passed on as Me.
                TextProcessing.Match2FilesByColsWarn(sFile1, iCols(0), sFile2, iCols(1), sSave, Me)
            End If
            TpFinished(sSave)
        Else
            Dim sFiles() As String = s_TpOpenMany("Files to merge") : If sFiles.Length = 0 Then Exit Sub
            ' The prompt and default follow the variant: the all-columns merge counts from 0 with
            ' default 0, and the snapshot merge counts from 1 with default 1.
            Dim iMatchCol As Integer = i_TpAsk(If(iChoice = 3, "Key column (first column is 0)", "Key column (first column is 1)"), If(iChoice = 3, 0, 1))
            Dim sSave As String = s_TpSave("Merged file", s_TpStem(sFiles(0)) & "_merged.txt") : If sSave = "" Then Exit Sub
            If iChoice = 3 Then
                TextProcessing.MergeTextFileMatchColSaveAllCols(sFiles, iMatchCol, sSave)
            Else
                Dim iSaveCol As Integer = i_TpAsk("Column to take from each file (first column is 1)", 2)
                Dim bFullLine As Boolean = b_TpYes("Save the whole line of the last file too?")
                ' The two Yes/No questions are asked in argument order, the whole-line question
                ' before the smoothing question.
                TextProcessing.MergeTextFileColumns(sFiles, iMatchCol, iSaveCol, bFullLine, b_TpYes("Smooth the values?"), sSave)
            End If
            TpFinished(sSave)
        End If
    End Sub

    Private Sub mnuTpMergeNoDuplicates_Click(sender As Object, e As EventArgs) Handles mnuTpMergeNoDuplicates.Click
        Dim iChoice As Integer = i_TpAsk("Drop a line when..." & vbCrLf & "1 = its key repeats, keeping the line with the larger second column" & vbCrLf & "2 = both of two columns repeat" & vbCrLf & "3 = all of three columns repeat", 1)
        Dim sFiles() As String = s_TpOpenMany("Files to merge, each with a header line") : If sFiles.Length = 0 Then Exit Sub
        ' The default merged name is built from the first selected file.
        Dim sSave As String = s_TpSave("Merged file", s_TpStem(sFiles(0)) & "_merged.txt") : If sSave = "" Then Exit Sub
        ' The two- and three-column merges read their files from index 1.
        Dim sFrom1() As String = New String() {""}.Concat(sFiles).ToArray
        Select Case iChoice
            Case 1
                Dim iCols() As Integer = i_TpCols("Key column and value column, separated by commas (first column is 0)", "0,1")
                ' The key-duplicate merge takes the ordinary zero-based array, so only Cases 2 and
                ' 3 use sFrom1.
                TextProcessing.MergeTextFilesExceptColumnDuplicateSaveMaxM(sFiles, iCols(0), iCols(1), sSave, Me)
            Case 2
                Dim iCols() As Integer = i_TpCols("The two columns, separated by commas (first column is 0)", "0,1")
                ' sFrom1 and the count travel together. Picking a.txt and b.txt gives sFrom1 =
                ' {"", a.txt, b.txt} and a count of 2, so the last file is at index 2.
                TextProcessing.MergeTextFilesExceptTwoColumnsBothDuplicate(sFrom1, sFiles.Length, iCols(0), iCols(1), sSave, Me)
            Case 3
                Dim iCols() As Integer = i_TpCols("The three columns, separated by commas (first column is 0)", "0,1,2")
                TextProcessing.MergeTextFilesExceptThreeColumnsAllDuplicate(sFrom1, sFiles.Length, iCols(0), iCols(1), iCols(2), sSave, Me)
        End Select
        TpFinished(sSave)
    End Sub

    Private Sub mnuTpSideBySide_Click(sender As Object, e As EventArgs) Handles mnuTpSideBySide.Click
        If b_TpYes("Paste each file of one folder beside the file of a second folder with the same name start (Yes), or turn all files of a folder into columns of one file (No)?") Then
            Dim sFolder1 As String = s_TpFolder("First folder") : If sFolder1 = "" Then Exit Sub
            ' The number of leading characters is passed as typed, 5 by default.
            Dim iChars As Integer = i_TpAsk("Number of characters at the start of the names that must match", 5)
            Dim sFolder2 As String = s_TpFolder("Second folder") : If sFolder2 = "" Then Exit Sub
            Dim bHeader As Boolean = b_TpYes("Do the second folder's files start with a header line?")
            Dim sOut As String = s_TpOutFolder("Folder for the results") : If sOut = "" Then Exit Sub
            ' s_TpOutFolder returns a folder without a trailing backslash, so one is added here
            ' before the path reaches the routine.
            TextProcessing.MergeAllFilesInFolder1WithFilesInFolder2LineByLine(sFolder1, iChars, sFolder2, bHeader, sOut & "\", Me)
            TpFinished(sOut)
        Else
            Dim sFolder As String = s_TpFolder("Folder of files") : If sFolder = "" Then Exit Sub
            ' The default is placed beside the folder, not inside it: "C:\texts" gives
            ' "C:\texts_columns.txt".
            Dim sSave As String = s_TpSave("File of columns", sFolder & "_columns.txt") : If sSave = "" Then Exit Sub
            TextProcessing.ConvertFilesIntoSingleFileOfColumns(sFolder, sSave)
            TpFinished(sSave)
        End If
    End Sub

    Private Sub mnuTpColumnEdits_Click(sender As Object, e As EventArgs) Handles mnuTpColumnEdits.Click
        ' The save path is chosen before the column for every variant, including 4, which asks
        ' nothing more.
        Dim iChoice As Integer = i_TpAsk("1 = change the case of a column" & vbCrLf & "2 = delete a column" & vbCrLf & "3 = blank a column" & vbCrLf & "4 = keep only the first two columns" & vbCrLf & "5 = split a column of several values into rows" & vbCrLf & "6 = add text to the start of each line" & vbCrLf & "7 = add text to the end of each line", 1)
        Dim sFile As String = s_TpOpen("Tab-separated file") : If sFile = "" Then Exit Sub
        Dim sSave As String = s_TpSave("Edited file", s_TpStem(sFile) & "_edited.txt") : If sSave = "" Then Exit Sub
        Select Case iChoice
            Case 1
                Dim iCol As Integer = i_TpAsk("Column (first column is 1)", 1)
                ' Case 1 counts columns from 1, while the other column variants count from 0.
                TextProcessing.ConvertColumnCase(sFile, iCol, b_TpYes("Lower case (Yes) or upper case (No)?"), sSave)
            Case 2
                TextProcessing.DeleteColumn(sFile, i_TpAsk("Column (first column is 0)", 0), sSave)
            Case 3
                Dim iCol As Integer = i_TpAsk("Column (first column is 0)", 0)
                TextProcessing.BlankAllEntriesInColumn(sFile, iCol, b_TpYes("Keep the header of the first line?"), sSave)
            Case 4
                TextProcessing.ExtractFirst2ColsOfText(sFile, sSave)
            Case 5
                Dim iCol As Integer = i_TpAsk("Column (first column is 0)", 0)
                Dim sSep As String = InputBox("Separator between the values", , ";")
                ' The column number is passed as text, so 2 becomes "2". It is followed by the
                ' separator and by a text to add to each value, which is asked inside the call.
                TextProcessing.SplitColNIntoRowsBySeparator(sFile, CStr(iCol), sSep, InputBox("Text to add to each value", , ""), sSave)
            Case 6
                TextProcessing.CopyFileAddTextToLineStarts(sFile, InputBox("Text to add", , ""), sSave)
            Case 7
                TextProcessing.i_AddStringToLineEnds(sFile, InputBox("Text to add", , ""), sSave)
        End Select
        TpFinished(sSave)
    End Sub

    Private Sub mnuTpAnonymise_Click(sender As Object, e As EventArgs) Handles mnuTpAnonymise.Click
        Dim sFile As String = s_TpOpen("Tab-separated file") : If sFile = "" Then Exit Sub
        Dim iCol As Integer = i_TpAsk("Column of identifiers (first column is 0)", 0)
        Dim bHeader As Boolean = b_TpYes("Does the file start with a header line?")
        Dim sSave As String = s_TpSave("Anonymised file", s_TpStem(sFile) & "_anon.txt") : If sSave = "" Then Exit Sub
        ' A second save dialog names the key of identifiers, and both outputs must be chosen
        ' before the routine runs.
        Dim sKey As String = s_TpSave("Key of identifiers", s_TpStem(sFile) & "_key.txt") : If sKey = "" Then Exit Sub
        TextProcessing.AnonymiseIdentifiersInColumn(sFile, iCol, bHeader, sSave, sKey)
        TpFinished(sSave)
    End Sub

    Private Sub mnuTpReplace_Click(sender As Object, e As EventArgs) Handles mnuTpReplace.Click
        Dim iChoice As Integer = i_TpAsk("1 = replace a text in a column" & vbCrLf & "2 = replace texts in a column from a find/replace file" & vbCrLf & "3 = replace numbers outside a range" & vbCrLf & "4 = replace value A by value B in a column of all files of a folder and its subfolders", 1)
        ' Variant 4 works on a folder and its subfolders and needs none of the single-file
        ' questions, so it is handled first and left early.
        If iChoice = 4 Then
            Dim sFolder As String = s_TpFolder("Folder") : If sFolder = "" Then Exit Sub
            Dim sPattern As String = InputBox("Files to change", , "*.txt")
            Dim iColumn As Integer = i_TpAsk("Column (first column is 0)", 0)
            Dim sA As String = InputBox("Value A", , "")
            ' The returned number of changed files starts the message. Value B is asked inside the
            ' call, after Value A.
            TpFinished(TextProcessing.i_ReplaceValueAWithValueBFolder(sFolder, sPattern, iColumn, sA, InputBox("Value B", , ""), Me) & " files changed")
            Exit Sub
        End If
        Dim sFile As String = s_TpOpen("Tab-separated file") : If sFile = "" Then Exit Sub
        ' A Yes widens variants 1 to 3 from the chosen file to the .txt files of its folder. The
        ' results go to the target folder chosen next.
        Dim bAll As Boolean = b_TpYes("Change all .txt files in its folder?")
        Dim sTarget As String = s_TpOutFolder("Folder for the changed files") : If sTarget = "" Then Exit Sub
        Dim iCol As Integer = i_TpAsk("Column (first column is 0)", 0)
        Select Case iChoice
            Case 1
                Dim sSep As String = InputBox("Separator between the texts to find, and between their replacements", , "|")
                ' The separator chosen first is shown in the next prompts, so the find and replace
                ' lists use the same one. With "|", "cat|dog" paired with "feline|canine" gives
                ' two texts and their replacements in matching order.
                Dim sFind As String = InputBox("Texts to find, separated by " & sSep & " (nothing to replace every cell)", , "")
                Dim bWhole As Boolean = b_TpYes("Match a whole cell only?")
                Dim sReplace As String = InputBox("Replacements, in the same order, separated by " & sSep, , "")
                TextProcessing.ReplaceTextInColNAllFiles(sFile, bAll, iCol, sFind, sSep, bWhole, sReplace, b_TpYes("Ignore case?"), sTarget, Me)
            Case 2
                Dim sLookup As String = s_TpOpen("Find/replace file") : If sLookup = "" Then Exit Sub
                Dim iCols() As Integer = i_TpCols("Find and replace columns of that file, separated by commas (first column is 0)", "0,1")
                Dim bCase As Boolean = b_TpYes("Ignore case?")
                Dim bTags As Boolean = b_TpYes("Remove tags from the column first?")
                Dim iChecks, iChanges As Integer
                ' The character to remove defaults to one double quote, since the literal """" is
                ' a single " character. iChecks and iChanges are passed in, and their values
                ' afterwards feed the message.
                TextProcessing.ReplaceTextInColNAllFilesWithFileLookup(sFile, bAll, iCol, sLookup, iCols(0), iCols(1), bCase, bTags, InputBox("Character to remove from the column first", , """"), iChecks, iChanges, sTarget)
                TpFinished(iChanges & " changes in " & iChecks & " cells")
                ' Case 2 reports counts rather than the folder, so it leaves here and skips the
                ' final TpFinished.
                Exit Sub
            Case 3
                ' The range is one string, "lowest|highest" such as "0|100", passed as typed.
                Dim sRange As String = InputBox("Range of numbers to keep, as lowest|highest", , "0|100")
                TextProcessing.ReplaceNumbersInColOutisideRangeWithNumber(sFile, bAll, iCol, sRange, InputBox("Replace with", , ""), sTarget)
        End Select
        TpFinished(sTarget)
    End Sub

    Private Sub mnuTpExtractCols_Click(sender As Object, e As EventArgs) Handles mnuTpExtractCols.Click
        Dim iChoice As Integer = i_TpAsk("1 = save one column of every .txt file of a folder" & vbCrLf & "2 = columns with given headers from many files into one file" & vbCrLf & "3 = as 2, only rows where a column contains a text" & vbCrLf & "4 = the last rows of given columns of many files", 1)
        ' Variant 1 needs a single file only to locate the folder, and it asks for no save path.
        If iChoice = 1 Then
            Dim sFile As String = s_TpOpen("Any .txt file in the folder") : If sFile = "" Then Exit Sub
            TextProcessing.ExtractColFomAllFilesInFolder(sFile, i_TpAsk("Column (first column is 1)", 1))
            TpFinished("The columns are beside the files")
            Exit Sub
        End If
        Dim sFiles() As String = s_TpOpenMany("Files with header lines") : If sFiles.Length = 0 Then Exit Sub
        Dim sSave As String = s_TpSave("Extracted columns", s_TpStem(sFiles(0)) & "_cols.txt") : If sSave = "" Then Exit Sub
        If iChoice = 4 Then
            Dim iRows As Integer = i_TpAsk("Number of last rows", 1)
            Dim sHeaders As String = InputBox("Headers of the columns, separated by |", , "")
            ' One writer is shared by the per-file calls, so the rows from each file are added to
            ' the single output in the order of sFiles. The writer is closed once, after the loop.
            Dim swOut As New StreamWriter(sSave)
            For Each sFile As String In sFiles
                TextProcessing.CopyLastFewRowsOfSpecifiedColsOfAllFilesInFolder(sFile, iRows, sHeaders, swOut)
            Next
            swOut.Close()
        Else
            ' Header lists are separated by ";" here but by "|" in variant 4. sRemove, ".txt" by
            ' default, is passed on as typed.
            Dim sHeaders As String = InputBox("Headers of the columns, separated by ;", , "")
            Dim sRemove As String = InputBox("Text to remove from the file names", , ".txt")
            If iChoice = 2 Then
                TextProcessing.ExtractColsFomFileAllFilesInFolderToOneFile(sFiles, sHeaders, sRemove, sSave, Me)
            Else
                Dim sMatchCol As String = InputBox("Header of the column to check", , "")
                TextProcessing.ExtractColsFomFileAllFilesInFolderToOneFileTextMatch(sFiles, sMatchCol, InputBox("Text it must contain", , ""), sHeaders, sRemove, sSave, Me)
            End If
        End If
        TpFinished(sSave)
    End Sub

    Private Sub mnuTpSortInGroups_Click(sender As Object, e As EventArgs) Handles mnuTpSortInGroups.Click
        Dim sFile As String = s_TpOpen("Tab-separated file") : If sFile = "" Then Exit Sub
        ' The default "2,1" sorts on the second column while keeping groups of the first column
        ' together; both numbers count from 1.
        Dim iCols() As Integer = i_TpCols("Column to sort on and column whose groups stay together, separated by commas (first column is 1)", "2,1")
        Dim bHeader As Boolean = b_TpYes("Does the file start with a header line?")
        Dim bAscending As Boolean = b_TpYes("Sort ascending (Yes) or descending (No)?")
        Dim sSave As String = s_TpSave("Sorted file", s_TpStem(sFile) & "_sorted.txt") : If sSave = "" Then Exit Sub
        TextProcessing.SortFileOnColumnKeepingColConstant(sFile, iCols(0), iCols(1), bHeader, bAscending, sSave)
        TpFinished(sSave)
    End Sub

    Private Sub mnuTpNumberedQueries_Click(sender As Object, e As EventArgs) Handles mnuTpNumberedQueries.Click
        ' The two modes share every prompt but read it differently. In query mode the pattern
        ' holds £ where the number goes; otherwise the text is put after the number.
        Dim bQueries As Boolean = b_TpYes("Replace a text in each query by a numbered pattern, with £ for the number (Yes), or copy all lines once for each number, replacing a text by the number (No)?")
        Dim sFile As String = s_TpOpen(If(bQueries, "Query file", "Text file")) : If sFile = "" Then Exit Sub
        Dim sFind As String = InputBox("Text to replace", , "")
        ' The default pattern is "£" in query mode, which is the number alone, and "" in the other
        ' mode.
        Dim sPattern As String = InputBox(If(bQueries, "Replacement pattern, with £ for the number", "Text to put after the number"), , If(bQueries, "£", ""))
        Dim iFirst As Integer = i_TpAsk("First number", 1)
        ' The range defaults to 1 to 10, and both ends are passed as typed.
        Dim iLast As Integer = i_TpAsk("Last number", 10)
        Dim sSave As String = s_TpSave("Numbered copies", s_TpStem(sFile) & "_numbered.txt") : If sSave = "" Then Exit Sub
        If bQueries Then
            TextProcessing.DuplicateQueriesInRange(sFile, sFind, sPattern, iFirst, iLast, sSave)
        Else
            TextProcessing.ReplicateLinesOfFile1toN(sFile, iFirst, iLast, sFind, sPattern, sSave)
        End If
        TpFinished(sSave)
    End Sub

    Private Sub mnuTpSentencesAndWords_Click(sender As Object, e As EventArgs) Handles mnuTpSentencesAndWords.Click
        Dim bPlays As Boolean = b_TpYes("Split the plays in a folder into long and short sentences (Yes), or list the first words of each .txt file of a folder (No)?")
        ' Both modes take their folder the same way, by choosing a file in it.
        Dim sFolder As String = s_TpFolder("Folder of texts") : If sFolder = "" Then Exit Sub
        If bPlays Then
            TextProcessing.CreateShakespeareSentencesAllFilesInFolder(sFolder)
            TpFinished("The sentence files are beside the texts")
        Else
            Dim iWords As Integer = i_TpAsk("Number of words", 10)
            ' The default list is placed beside the folder: "C:\plays" gives "C:\plays_first
            ' words.txt".
            Dim sSave As String = s_TpSave("First words of each file", sFolder & "_first words.txt") : If sSave = "" Then Exit Sub
            TextProcessing.SaveFirstNWordsOfEachFileInFolder(sFolder, iWords, sSave)
            TpFinished(sSave)
        End If
    End Sub

    Private Sub mnuTpMatrix_Click(sender As Object, e As EventArgs) Handles mnuTpMatrix.Click
        Dim iChoice As Integer = i_TpAsk("1 = columns headed 'A vs. B' into an A by B matrix" & vbCrLf & "2 = ranked word columns into rank lists" & vbCrLf & "3 = ID and tags into an ID by tag table", 1)
        Dim sFile As String = s_TpOpen("Tab-separated file") : If sFile = "" Then Exit Sub
        Dim sSave As String = s_TpSave("Result", s_TpStem(sFile) & "_matrix.txt") : If sSave = "" Then Exit Sub
        Select Case iChoice
            ' Only Case 1 asks anything more, with its symmetric question inside the call.
            Case 1 : TextProcessing.ConvertAvsBColumnsIntoMatrix(sFile, b_TpYes("Make the matrix symmetric?"), sSave)
            Case 2 : TextProcessing.MakeRankListsForOverlappingColumnsOfText(sFile, sSave)
            Case 3 : TextProcessing.s_MakeVariableNameFromTags(sFile, sSave)
        End Select
        TpFinished(sSave)
    End Sub

    Private Sub mnuTpCitationImpact_Click(sender As Object, e As EventArgs) Handles mnuTpCitationImpact.Click
        Dim bPhrases As Boolean = b_TpYes("Citation impact of given phrases (Yes), or of every term (No)?")
        Dim sFiles() As String = s_TpOpenMany("Article files with a header line") : If sFiles.Length = 0 Then Exit Sub
        Dim iTextCols() As Integer = i_TpCols("Text columns, separated by commas (first column is 0)", "0")
        Dim sDelimiters() As String = InputBox("For each text column, the text in lower case after which to ignore the rest, separated by commas (nothing to read it all)", , "").Split(","c)
        ' ReDim Preserve makes one delimiter slot per text column, padding with Nothing or
        ' dropping extras. Columns "0,2,5" with the reply "references" give {"references",
        ' Nothing, Nothing}. The array can never shrink to zero, because i_TpCols always returns
        ' at least one element.
        ReDim Preserve sDelimiters(iTextCols.Length - 1)
        For i As Integer = 0 To sDelimiters.Length - 1
            ' Padded slots are set to "", so every element is a string; "" is the prompt's "read
            ' it all".
            If sDelimiters(i) Is Nothing Then sDelimiters(i) = ""
        Next
        Dim iCitationCol As Integer = i_TpAsk("Citation count column (first column is 0)", 1)
        If bPhrases Then
            ' Phrases are split at "|" into an array, and an empty reply gives one empty phrase.
            Dim sPhrases() As String = InputBox("Phrases in lower case, separated by |", , "").Split("|"c)
            ' The save path comes after all of this branch's questions, and the default is named
            ' from the first selected article file.
            Dim sSave As String = s_TpSave("Citation impact", s_TpStem(sFiles(0)) & "_phrase impact.txt") : If sSave = "" Then Exit Sub
            TextProcessing.CalculateAverageCitationImpactOfPhrases(sFiles, sPhrases, iTextCols, sDelimiters, iCitationCol, sSave)
            TpFinished(sSave)
        Else
            Dim sSave As String = s_TpSave("Citation impact", s_TpStem(sFiles(0)) & "_term impact.txt") : If sSave = "" Then Exit Sub
            TextProcessing.CalculateAverageCitationImpactOfTerms(sFiles, iTextCols, sDelimiters, iCitationCol, sSave)
            TpFinished(sSave)
        End If
    End Sub

    Private Sub mnuTpGender_Click(sender As Object, e As EventArgs) Handles mnuTpGender.Click
        Dim sFolder As String = s_TpFolder("Folder of tab-separated files with names") : If sFolder = "" Then Exit Sub
        Dim sPattern As String = InputBox("Files to read", , "*.txt")
        Dim iCol As Integer = i_TpAsk("Name column (first column is 0)", 0)
        Dim bBackwards As Boolean = b_TpYes("Are the names written last name first (Smith, John)?")
        Dim bHeader As Boolean = b_TpYes("Do the files start with a header line?")
        ' Save dialogs are used for the name lists, so the path of a file that does not exist yet
        ' can be given. Both defaults lie in the folder being processed.
        Dim sMale As String = s_TpSave("List of male first names (fetched if it is not there)", sFolder & "\MaleNames.txt") : If sMale = "" Then Exit Sub
        Dim sFemale As String = s_TpSave("List of female first names (fetched if it is not there)", sFolder & "\FemaleNames.txt") : If sFemale = "" Then Exit Sub
        TextProcessing.InferGenderFromNamesAllFiles(sFolder, sPattern, iCol, bBackwards, sMale, sFemale, bHeader)
        TpFinished("The _genders.txt files are beside the files")
    End Sub

    Private Sub mnuTpJson_Click(sender As Object, e As EventArgs) Handles mnuTpJson.Click
        Dim iChoice As Integer = i_TpAsk("1 = escape some columns for JSON, keeping an ID column" & vbCrLf & "2 = escape one column for JSON" & vbCrLf & "3 = sentiment fine-tuning chats from id, text, positive, negative columns", 1)
        Dim sFile As String = s_TpOpen("Tab-separated file") : If sFile = "" Then Exit Sub
        Dim sSave As String = s_TpSave("JSON text", s_TpStem(sFile) & "_json.txt") : If sSave = "" Then Exit Sub
        Select Case iChoice
            Case 1
                Dim iID As Integer = i_TpAsk("ID column (first column is 0)", 0)
                ' The columns to escape are passed as the typed comma list, counting from 1, while
                ' the ID column counts from 0.
                TextProcessing.ConvertColsToJsonCompatibleText(sFile, iID, InputBox("Columns to escape, separated by commas (first column is 1)", , "2"), sSave)
            Case 2
                TextProcessing.ConvertColToJsonCompatibleText(sFile, i_TpAsk("Column (first column is 0)", 0), sSave)
            Case 3
                Dim sSystem As String = InputBox("System message", , "You rate the sentiment of texts.")
                Dim sPrompt As String = InputBox("Prompt put before each text", , "Rate the positive and negative sentiment of this text: ")
                ' The second output is the chosen path's stem plus "_finetune.jsonl". The system
                ' message and the prompt text are passed with their defaults unless the user edits
                ' them.
                TextProcessing.ReadIdTextPosNegWriteJson(sFile, sSystem, sPrompt, sSave, s_TpStem(sSave) & "_finetune.jsonl")
        End Select
        TpFinished(sSave)
    End Sub

    Private Sub mnuTpPdfHeaders_Click(sender As Object, e As EventArgs) Handles mnuTpPdfHeaders.Click
        Dim bFitz As Boolean = b_TpYes("Files converted by fitz, ending .text, cleaned into new _clean.txt files (Yes), or .txt files cleaned in place (No)?")
        Dim sFolder As String = s_TpFolder("Folder of PDF text files") : If sFolder = "" Then Exit Sub
        If bFitz Then
            Dim iSimilar As Integer = i_TpAsk("Least number of similar lines to check", 3)
            ' The second threshold is asked inside the call, after the first. The two variants ask
            ' for different pairs, with defaults 3 and 3 here and 3 and 5 below.
            TextProcessing.CleanFitzConvertedPdfTextFilesFromHeaders(sFolder, iSimilar, i_TpAsk("Least number of identical lines to remove", 3), Me)
        Else
            Dim iIdentical As Integer = i_TpAsk("Least number of identical lines to remove", 3)
            TextProcessing.CleanConvertedPdfTextFilesFromHeaders(sFolder, iIdentical, i_TpAsk("Least length of a line to remove", 5), Me)
        End If
        TpFinished(sFolder)
    End Sub

    Private Sub mnuTpRefTitleAbstract_Click(sender As Object, e As EventArgs) Handles mnuTpRefTitleAbstract.Click
        If b_TpYes("Make per-UoA title and abstract inputs from Scopus results (Yes), or title-only and abstract-only versions of paper texts (No)?") Then
            Dim sSource As String = s_TpFolder("Folder of _ScopusResults.txt files") : If sSource = "" Then Exit Sub
            Dim sTarget As String = s_TpOutFolder("Folder for the UoA folders") : If sTarget = "" Then Exit Sub
            ' Source and target are separate folders, and the target may still be empty because it
            ' is chosen through s_TpOutFolder.
            TextProcessing.ConvertRutraToTitleAbstractInputs(sSource, sTarget, Me)
            TpFinished(sTarget)
        Else
            Dim sFolder As String = s_TpFolder("Folder of paper texts") : If sFolder = "" Then Exit Sub
            ' The spacing question is asked inside the call, after the folder.
            TextProcessing.MakeTitleOnlyAndAbstractOnlyVersionsOfPapers(sFolder, b_TpYes("Add spaces after full stops in abstracts?"), Me)
            TpFinished(sFolder)
        End If
    End Sub

    Private Sub mnuTpRefJsonl_Click(sender As Object, e As EventArgs) Handles mnuTpRefJsonl.Click
        Select Case i_TpAsk("1 = JSONL files of the UoA title and abstract folders" & vbCrLf & "2 = samples of the JSONL files of all UoAs" & vbCrLf & "3 = a sample of one JSONL file" & vbCrLf & "4 = the records of a JSONL file whose IDs are in a list", 1)
            Case 1
                ' Only a starting file in UoA 1's abstract folder is chosen, and no output path is
                ' asked for.
                Dim sFile As String = s_TpOpen("A text file in the abstract folder of UoA 1") : If sFile = "" Then Exit Sub
                TextProcessing.ConvertRefFoldersToJsonl(sFile, False, Me)
                TpFinished("The JSONL files are in the UoA root folder")
            Case 2
                Dim sUoa As String = s_TpOpen("The UoA_1 score file") : If sUoa = "" Then Exit Sub
                Dim iSize As Integer = i_TpAsk("Sample size", 100)
                Dim sJson As String = s_TpOpen("The UoA1_abstract JSONL file") : If sJson = "" Then Exit Sub
                TextProcessing.DraneliaCreateJsonSamples(sUoa, iSize, sJson, Me)
                TpFinished("The samples are beside the JSONL files")
            Case 3
                Dim sUoa As String = s_TpOpen("The UoA score file") : If sUoa = "" Then Exit Sub
                Dim sJson As String = s_TpOpen("The JSONL file") : If sJson = "" Then Exit Sub
                TextProcessing.DraneliaCreateJsonSample_old(sUoa, sJson)
                TpFinished("The sample is beside the JSONL file")
            Case 4
                Dim sJson As String = s_TpOpen("The JSONL file") : If sJson = "" Then Exit Sub
                Dim sIds As String = s_TpOpen("The list of IDs") : If sIds = "" Then Exit Sub
                Dim sSave As String = s_TpSave("Sample", s_TpStem(sJson) & "_sample.txt") : If sSave = "" Then Exit Sub
                ' The returned record count starts the message.
                TpFinished(TextProcessing.i_ExtractSampleOfRecordsFromJsonFileByFilenumber(sJson, sIds, sSave) & " records copied to " & sSave)
        End Select
    End Sub

    Private Sub mnuTpRefInstitutions_Click(sender As Object, e As EventArgs) Handles mnuTpRefInstitutions.Click
        Dim sFile As String = s_TpOpen("REF results file") : If sFile = "" Then Exit Sub
        ' The output dialog is titled "Correlations", and its default suffix is
        ' "_correlations.txt".
        Dim sSave As String = s_TpSave("Correlations", s_TpStem(sFile) & "_correlations.txt") : If sSave = "" Then Exit Sub
        TextProcessing.CalculateInstitutionalAverageScoresByUoA(sFile, sSave)
        TpFinished(sSave)
    End Sub

    Private Sub mnuTpReviewJson_Click(sender As Object, e As EventArgs) Handles mnuTpReviewJson.Click
        Dim sFolder As String = s_TpFolder("Folder of review JSON files") : If sFolder = "" Then Exit Sub
        TextProcessing.ConvertJsonArticlesToPlainTextAndSubfolders(sFolder, Me)
        TpFinished(sFolder)
    End Sub

    Private Sub mnuTpLlmReports_Click(sender As Object, e As EventArgs) Handles mnuTpLlmReports.Click
        Dim bScores As Boolean = b_TpYes("Extract the scores from the saved reports (Yes), or list the reports by article (No)?")
        Dim sFolder As String = s_TpFolder("Folder of saved reports") : If sFolder = "" Then Exit Sub
        If bScores Then
            ' Arguments are evaluated left to right, so i_ChatGptReportFormat reads the folder
            ' before the show-each-report question appears, and its result is passed straight on.
            TextProcessing.ChatGPTExtractRefScoresFromAllReports(sFolder, TextProcessing.i_ChatGptReportFormat(sFolder), b_TpYes("Show each report to check its score?"), Me)
        Else
            TextProcessing.ChatGPTListReportsByArticle(sFolder, Me)
        End If
        TpFinished(sFolder)
    End Sub

    Private Sub mnuTpJournalLists_Click(sender As Object, e As EventArgs) Handles mnuTpJournalLists.Click
        If b_TpYes("Merge journal lists (Yes), or add journal list information to Scopus files (No)?") Then
            Dim sFiles() As String = s_TpOpenMany("Journal lists") : If sFiles.Length = 0 Then Exit Sub
            ' The merge reads its lists from index 1.
            Dim sLists() As String = New String() {""}.Concat(sFiles).ToArray
            ' In VB, Dim x(n) gives elements 0 to n, so these arrays have one slot per list at
            ' indexes 1 to n, lining up with sLists. Slot 0 stays Nothing.
            Dim sNameCols(sFiles.Length), sIssnCols(sFiles.Length), sInfoCols(sFiles.Length) As String
            For i As Integer = 1 To sFiles.Length
                ' Three questions are asked per list, each showing the list's full path. Two lists
                ' give six prompts: name, ISSN and information for list 1, then the same for list
                ' 2.
                sNameCols(i) = InputBox("Name columns of " & sLists(i) & ", separated by commas (first column is 1)", , "1")
                sIssnCols(i) = InputBox("ISSN columns of " & sLists(i) & ", separated by commas (nothing for none)", , "")
                sInfoCols(i) = InputBox("Information columns of " & sLists(i) & ", separated by commas (first column is 1)", , "2")
            Next
            ' The save path is asked only after all the per-list questions.
            Dim sSave As String = s_TpSave("Merged list", s_TpStem(sFiles(0)) & "_merged.txt") : If sSave = "" Then Exit Sub
            TextProcessing.MergeJournalLists(sLists, sNameCols, sIssnCols, sInfoCols, sFiles.Length, sSave, Me)
            TpFinished(sSave)
        Else
            Dim sList As String = s_TpOpen("Merged journal list") : If sList = "" Then Exit Sub
            Dim sFiles() As String = s_TpOpenMany("Scopus files") : If sFiles.Length = 0 Then Exit Sub
            ' The journal name column is asked inside the call, and the routine settles the output
            ' names.
            TextProcessing.MatchJournalNmesInScopusListsWithJournalLists(sList, sFiles, i_TpAsk("Journal name column of the Scopus files (first column is 0)", 0))
            TpFinished("The _jInfo.txt files are beside the Scopus files")
        End If
    End Sub

    Private Sub mnuTpAnnotateLines_Click(sender As Object, e As EventArgs) Handles mnuTpAnnotateLines.Click
        Dim sData As String = s_TpOpen("Data file: a header, then data, file name and line number in the last columns") : If sData = "" Then Exit Sub
        ' The arrays are sized from the data file's line count plus one, and Dim x(n) adds one
        ' more slot. A 4-line file therefore gives arrays of 6 elements.
        Dim iLines As Integer = File.ReadAllLines(sData).Length + 1
        Dim sDataLine(iLines), sFileName(iLines) As String, sDummy As String = "", sHeader As String = ""
        Dim iFileLine(iLines), iCount As Integer
        Dim bUsed(iLines) As Boolean
        ' This call fills the parallel arrays with a data line, a target file name and a line
        ' number per entry, and the loops below read them from index 1 to iCount. sDummy and
        ' sHeader are then passed to every annotation call.
        modBasicFileOperations.ReadFileWithDataFilenamesAndLines(sData, sDataLine, sFileName, iFileLine, iCount, sDummy, sHeader)
        Dim iUnused As Integer
        ' Take(iCount + 1).Skip(1) keeps entries 1 to iCount, dropping slot 0 and the spare slots.
        ' Distinct annotates each target file once even when many data lines point into it, and it
        ' compares names exactly, case included.
        For Each sFile As String In sFileName.Take(iCount + 1).Skip(1).Distinct
            ' bUsed is the same array in every call, so its state after the loop reflects all the
            ' files together.
            TextProcessing.AnnotateSpecifiedLinesOfFilesWithData(sFile, sDummy, sHeader, sDataLine, sFileName, iFileLine, iCount, bUsed, s_TpStem(sFile) & "_annotated.txt")
        Next
        ' Entries still False after every file has been processed are counted; 10 entries with 8
        ' flagged give 2.
        For i As Integer = 1 To iCount
            If Not bUsed(i) Then iUnused += 1
        Next
        TpFinished("The _annotated.txt files are beside the files; " & iUnused & " data lines matched no line")
    End Sub

    Private Sub mnuTpSentencePerLine_Click(sender As Object, e As EventArgs) Handles mnuTpSentencePerLine.Click
        ' A new non-modal form instance opens on each click, so several can be open at once, and
        ' the handler returns immediately.
        Dim frmProcessor As New frmTextProcessor
        frmProcessor.Show()
    End Sub

    Private Sub mnuTpTextToNetwork_Click(sender As Object, e As EventArgs) Handles mnuTpTextToNetwork.Click
        ' This follows the same pattern as above: a fresh non-modal form on each click, with no
        ' dialogs asked here.
        Dim frmConvert As New ConvertTextToNetwork
        frmConvert.Show()
    End Sub

End Class
