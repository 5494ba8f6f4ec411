''' <summary>
''' Handlers of the "Text files and folders" menu: each asks for what its modBasicFileOperations job
''' needs, runs it with this form as frmSearch and says when it has finished. Columns are asked as
''' 1 for the first column and handed on in the count that each job uses.
''' </summary>
Partial Public Class Search

    Private Sub mnuFrSaveFileCopy_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuFrSaveFileCopy.Click
        ' s_FrOpen gives "" when no file is chosen. The single-line If leaves before anything is
        ' written.
        Dim sIn As String = s_FrOpen("Text file to copy") : If sIn = "" Then Exit Sub
        ' The default name adds to the whole input name, so "data.txt" becomes
        ' "data.txt.copy.txt".
        Dim sOut As String = s_FrSave("Save the copy as (lines with bad characters go to <copy>.bad.txt)", sIn & ".copy.txt") : If sOut = "" Then Exit Sub
        modBasicFileOperations.SaveFileCopy(sIn, sOut)
        FrFinished("Copied to " & sOut)
    End Sub

    Private Sub mnuFrFindText_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuFrFindText.Click
        Dim sIn As String = s_FrOpen("Text file to search") : If sIn = "" Then Exit Sub
        Dim sFind As String = InputBox("Text to find") : If sFind = "" Then Exit Sub
        ' Val then CInt turn the answer into a whole line count. Blank or non-numeric text gives
        ' 0, and CInt rounds halves to even, so "2.5" gives 2.
        Dim iLines As Integer = CInt(Val(InputBox("Lines to copy after each match", , "10")))
        ' A blank answer is passed as "" rather than ending the job, because this stop text is
        ' optional.
        Dim sEnd As String = InputBox("Stop copying at a line containing (blank for none)")
        Dim sOut As String = s_FrSave("Save the lines found as", sIn & ".found.txt") : If sOut = "" Then Exit Sub
        modBasicFileOperations.FindTextInFile(sIn, sFind, iLines, sEnd, sOut, Me)
        FrFinished("Lines found saved in " & sOut)
    End Sub

    Private Sub mnuFrKeepOrDropLines_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuFrKeepOrDropLines.Click
        ' Several files can be chosen. Only the first one names the default output, and an empty
        ' selection ends the job.
        Dim sFiles() As String = s_FrOpenMany("Text file(s) to filter") : If sFiles.Length = 0 Then Exit Sub
        Dim sText As String = InputBox("Text that the lines contain") : If sText = "" Then Exit Sub
        Dim bKeep As Boolean = b_FrYes("Keep the lines with the text (Yes) or remove them (No)?")
        Dim sOut As String = s_FrSave("Save the remaining lines as", sFiles(0) & ".filtered.txt") : If sOut = "" Then Exit Sub
        ' Only a single file with "remove" takes the Else branch. Keeping, or removing across
        ' several files, both go to i_MakeNewFileFromAllLinesMatching, which gets bKeep to choose
        ' which lines to write.
        If bKeep Or sFiles.Length > 1 Then
            ' The two Yes/No boxes are shown while the argument list is evaluated, left to right,
            ' after the save dialog: first ignore case, then the header line.
            Dim iLines As Integer = modBasicFileOperations.i_MakeNewFileFromAllLinesMatching(sFiles, sText, b_FrYes("Ignore case?"), b_FrYes("Copy the first (header) line?"), bKeep, sOut, Me)
            FrFinished(iLines & " lines saved in " & sOut)
        Else
            ' This branch asks no case or header questions and returns no count, so its message
            ' names the text instead.
            modBasicFileOperations.RemoveLinesMatchingTextFromFile(sFiles(0), sText, sOut)
            FrFinished("Lines without " & sText & " saved in " & sOut)
        End If
    End Sub

    Private Sub mnuFrSplitInTwo_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuFrSplitInTwo.Click
        Dim sIn As String = s_FrOpen("Text file to split") : If sIn = "" Then Exit Sub
        ' Cancel returns "", which, like any answer other than 2 or 3, falls to Case Else and
        ' splits by one text.
        Dim sWay As String = InputBox("Split by: 1 = lines containing a text, 2 = lines containing one of several lower-case texts (any case in the file), 3 = odd and even lines", , "1")
        ' Both output names are asked before the branch's own text prompt, so cancelling either
        ' ends the job without any split.
        Dim sOut1 As String = s_FrSave(If(sWay = "3", "Save the odd lines as", "Save the matching lines as"), sIn & ".1.txt") : If sOut1 = "" Then Exit Sub
        Dim sOut2 As String = s_FrSave(If(sWay = "3", "Save the even lines as", "Save the other lines as"), sIn & ".2.txt") : If sOut2 = "" Then Exit Sub
        Select Case sWay
            Case "2"
                ' The leading "|" puts an empty element at index 0, so the texts sit at 1 to
                ' UBound. For example "ab|cd" becomes {"", "ab", "cd"}, and UBound 2 is passed as
                ' the number of texts.
                Dim sStarts() As String = ("|" & InputBox("Lower-case texts, separated by |")).Split("|"c)
                modBasicFileOperations.SplitTextFileInTwo(sIn, sStarts, UBound(sStarts), sOut1, sOut2)
            Case "3"
                modBasicFileOperations.s_SplitFileIntoTwoAlternateLines(sIn, sOut1, sOut2)
            Case Else
                ' The matching text is asked inside the call. A blank answer is passed on as "".
                modBasicFileOperations.SplitTextFileInTwo(sIn, InputBox("Text that the matching lines contain"), sOut1, sOut2)
        End Select
        FrFinished("Split into " & sOut1 & " and " & sOut2)
    End Sub

    Private Sub mnuFrLineEnds_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuFrLineEnds.Click
        Dim sIn As String = s_FrOpen("Text file") : If sIn = "" Then Exit Sub
        ' Yes adds text to each line end, and any other answer cuts lines at the text. The next
        ' prompt's wording follows this choice.
        Dim bAdd As Boolean = b_FrYes("Add a text to the end of each line (Yes) or cut each line at a text (No)?")
        Dim sText As String = InputBox(If(bAdd, "Text to add", "Text to cut at")) : If sText = "" Then Exit Sub
        Dim sOut As String = s_FrSave("Save as", sIn & ".new.txt") : If sOut = "" Then Exit Sub
        ' Single-line If with Else: exactly one of the two jobs runs, writing to sOut.
        If bAdd Then modBasicFileOperations.FileAddTextToLineEnds(sIn, sText, sOut) Else modBasicFileOperations.ChopTextFileLines(sIn, sText, sOut)
        FrFinished("Saved " & sOut)
    End Sub

    Private Sub mnuFrKeepRows_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuFrKeepRows.Click
        ' Way 2 works on a whole folder and returns early. Every other answer, including a blank
        ' one, goes on to the single-file path below.
        Dim sWay As String = InputBox("Keep: 1 = rows whose column is not zero or blank, 2 = rows with a value of a column not seen before (all files of a folder), 3 = rows with any non-blank column other than one", , "1")
        If sWay = "2" Then
            Dim sFolder As String = s_FrFolder("Folder of files") : If sFolder = "" Then Exit Sub
            ' The default target is a subfolder named "new values" inside the chosen folder.
            Dim sTarget As String = InputBox("Folder to save the copies in", , sFolder & "\new values") : If sTarget = "" Then Exit Sub
            ' The pattern prompt is evaluated before the column prompt because arguments are
            ' evaluated left to right. The column is asked as 1 for the first and passed shifted
            ' to 0 for the first.
            modBasicFileOperations.CopyLinesWithColnValueNewAllFilesToNewFolder(sFolder, InputBox("File name pattern", , "*.txt"), i_FrCol("Column") - 1, sTarget)
            FrFinished("Copies saved in " & sTarget)
            Exit Sub
        End If
        Dim sIn As String = s_FrOpen("Tab-separated file") : If sIn = "" Then Exit Sub
        ' Way 3 names the one column to ignore. Way 1 names the column whose zero or blank values
        ' drop a row.
        Dim iCol As Integer = i_FrCol(If(sWay = "3", "Column to ignore", "Column"))
        Dim sOut As String = s_FrSave("Save the rows kept as", sIn & ".kept.txt") : If sOut = "" Then Exit Sub
        If sWay = "3" Then
            ' Starts as Nothing and is handed to RecordIfOneColNonEmpty and then to
            ' CopySpecifiedRowsOfFile, so the row flags pass between the two calls through this
            ' variable.
            Dim bNonEmpty() As Boolean = Nothing
            TextProcessing.RecordIfOneColNonEmpty(sIn, iCol - 1, bNonEmpty)
            modBasicFileOperations.CopySpecifiedRowsOfFile(sIn, bNonEmpty, sOut)
        Else
            ' The header question is asked inside the call, after the save dialog.
            modBasicFileOperations.RemoveRowsWithZeroEntriesInColZ(sIn, iCol - 1, b_FrYes("Does the file have a header line?"), sOut)
        End If
        FrFinished("Rows kept saved in " & sOut)
    End Sub

    Private Sub mnuFrWoSHeader_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuFrWoSHeader.Click
        Dim sFolder As String = s_FrFolder("Folder of Web of Science files") : If sFolder = "" Then Exit Sub
        ' Runs over the folder's files without an output name, so any changes are made to those
        ' files.
        modBasicFileOperations.HeaderLineWoSExtendToMatchFirstDataLineIfOneTabShorter_AllFiles(sFolder)
        FrFinished("Headers checked in " & sFolder)
    End Sub

    Private Sub mnuFrTranspose_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuFrTranspose.Click
        Dim sIn As String = s_FrOpen("Tab-separated file to transpose") : If sIn = "" Then Exit Sub
        Dim sOut As String = s_FrSave("Save the transposed file as", sIn & ".transposed.txt") : If sOut = "" Then Exit Sub
        ' This form is passed so the job can use it while it works.
        modBasicFileOperations.TransposeFile(sIn, sOut, Me)
        FrFinished("Transposed file saved in " & sOut)
    End Sub

    Private Sub mnuFrMergeColumns_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuFrMergeColumns.Click
        Dim sIn As String = s_FrOpen("Tab-separated file") : If sIn = "" Then Exit Sub
        ' Only the first column is asked. The job merges it with the column after it. For example,
        ' an answer of 3 passes 2, the third column counting from 0.
        Dim iCol As Integer = i_FrCol("First of the two columns to merge")
        ' The default separator is a single space. A blank answer passes "", joining the values
        ' directly.
        Dim sSep As String = InputBox("Text between the merged values", , " ")
        Dim sOut As String = s_FrSave("Save as", sIn & ".merged.txt") : If sOut = "" Then Exit Sub
        modBasicFileOperations.MergeConsecutiveColumns(sIn, iCol - 1, sSep, sOut)
        FrFinished("Saved " & sOut)
    End Sub

    Private Sub mnuFrNamesToIDs_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuFrNamesToIDs.Click
        ' Two files are chosen in turn, the lookup list first. Cancelling either one ends the job.
        Dim sList As String = s_FrOpen("Name and ID list (name<tab>ID)") : If sList = "" Then Exit Sub
        Dim sIn As String = s_FrOpen("Tab-separated file with the names") : If sIn = "" Then Exit Sub
        Dim sOut As String = s_FrSave("Save the results as", sIn & ".ids.txt") : If sOut = "" Then Exit Sub
        ' The log's name is the output name plus ".log.txt". The Yes/No box is shown while the
        ' arguments are evaluated.
        modBasicFileOperations.ReplaceTabSeparatedListItems(sList, sIn, b_FrYes("Replace the previous column with the bracket contents?"), sOut, sOut & ".log.txt")
        FrFinished("Saved " & sOut & " and its log " & sOut & ".log.txt")
    End Sub

    Private Sub mnuFrMergeFolder_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuFrMergeFolder.Click
        Dim sFolder As String = s_FrFolder("Folder of files to merge") : If sFolder = "" Then Exit Sub
        Dim sWay As String = InputBox("Merge: 1 = one after another with the file name in column 1, 2 = by a key column, 3 = side by side", , "1")
        ' The default name sits beside the folder, for example "C:\data" gives
        ' "C:\data_merged.txt".
        Dim sOut As String = s_FrSave("Save the merged file as", sFolder & "_merged.txt") : If sOut = "" Then Exit Sub
        Select Case sWay
            Case "2"
                ' Prompts appear in argument order: pattern, key column, headers, then the
                ' file-name question. The key column is shifted to 0 for the first.
                modBasicFileOperations.MergeAllFilesInFolderByCol(sFolder, InputBox("File name pattern", , "*.txt"), i_FrCol("Key column") - 1, InputBox("Headers to put before the merged columns (blank for none)"), b_FrYes("Record the file names in line 1?"), sOut)
            Case "3"
                ' A blank or non-numeric answer gives 0, which the prompt describes as no header
                ' row.
                modBasicFileOperations.MergeAllFilesInFolderLineByLine(sFolder, sOut, CInt(Val(InputBox("Columns of each file to head with its file name (0 for no header row)", , "0"))))
            Case Else
                modBasicFileOperations.MergeFolderAddingFilenameToCol1(sFolder, sOut)
        End Select
        FrFinished("Merged file saved in " & sOut)
    End Sub

    Private Sub mnuFrMergeFiles_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuFrMergeFiles.Click
        Dim sFiles() As String = s_FrOpenMany("Files to merge") : If sFiles.Length = 0 Then Exit Sub
        ' Yes means text files, so bHtml is the negation. Any answer other than Yes merges HTML
        ' bodies.
        Dim bHtml As Boolean = Not b_FrYes("Merge text files without repeated lines (Yes) or the bodies of HTML files (No)?")
        Dim sOut As String = s_FrSave("Save the merged file as", sFiles(0) & If(bHtml, ".merged.html", ".merged.txt")) : If sOut = "" Then Exit Sub
        Dim iCount As Integer
        If bHtml Then
            ' 0 to UBound covers every chosen file, in the order the dialog returned them.
            iCount = modBasicFileOperations.i_MergeHTMLFiles(sFiles, 0, UBound(sFiles), sOut, Me)
        Else
            ' The skip-header question is asked only for text files, inside the call.
            iCount = modBasicFileOperations.i_MergeTextFilesIgnoringDuplicates(sFiles, 0, UBound(sFiles), b_FrYes("Skip the first line of all but the first file?"), sOut, Me)
        End If
        FrFinished("Merged (" & iCount & ") into " & sOut)
    End Sub

    Private Sub mnuFrTextsToRows_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuFrTextsToRows.Click
        Dim sFolder As String = s_FrFolder("Folder of text files") : If sFolder = "" Then Exit Sub
        Dim sOut As String = s_FrSave("Save the table as", sFolder & "_texts.txt") : If sOut = "" Then Exit Sub
        modBasicFileOperations.MakeOneFileFromMultipleTextFiles(sFolder, sOut)
        FrFinished("Table saved in " & sOut)
    End Sub

    Private Sub mnuFrUniqueValues_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuFrUniqueValues.Click
        Dim sFiles() As String = s_FrOpenMany("Tab-separated file(s)") : If sFiles.Length = 0 Then Exit Sub
        Dim iCol As Integer = i_FrCol("Column")
        If b_FrYes("Also keep a related column (Yes) or only list the values (No)?") Then
            ' The related column is asked only on this branch, and both columns are shifted to 0
            ' for the first in the call below.
            Dim iCol2 As Integer = i_FrCol("Related column", "2")
            Dim sOut As String = s_FrSave("Save the list as", sFiles(0) & ".unique.txt") : If sOut = "" Then Exit Sub
            modBasicFileOperations.ExtractUniqueColNWithColMFromAllFiles(sFiles, iCol - 1, iCol2 - 1, sOut, Me)
            FrFinished("List saved in " & sOut)
        Else
            ' The save dialog comes after the column prompts in both branches, so a cancel here
            ' discards those answers.
            Dim sOut As String = s_FrSave("Save the list as", sFiles(0) & ".unique.txt") : If sOut = "" Then Exit Sub
            ' Only the first chosen file is read on this branch. The message starts with the text
            ' that s_ExtractColOfTextWithoutDuplicates returns.
            FrFinished(modBasicFileOperations.s_ExtractColOfTextWithoutDuplicates(sFiles(0), iCol - 1, sOut, Me) & " " & sOut)
        End If
    End Sub

    Private Sub mnuFrRepairCharacters_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuFrRepairCharacters.Click
        Dim sIn As String = s_FrOpen("Text file to repair") : If sIn = "" Then Exit Sub
        ' Any answer other than 2 or 3, including a blank one, runs the UTF-8 repair.
        Dim sWay As String = InputBox("Repair: 1 = UTF-8 characters saved as ASCII, 2 = remove non-ASCII characters, 3 = line breaks inside double quotes", , "1")
        Dim sOut As String = s_FrSave("Save the repaired file as", sIn & ".repaired.txt") : If sOut = "" Then Exit Sub
        Select Case sWay
            ' The question about keeping UK characters is asked only for this way, inside the
            ' call.
            Case "2" : modBasicFileOperations.FilterNonAsciiOutOfFile(sIn, sOut, b_FrYes("Keep UK characters such as £?"))
            Case "3" : modBasicFileOperations.ReplaceCrLfWithSpaceInsideDoubleQuotes(sIn, sOut)
            Case Else : modBasicFileOperations.FixFunnyCharactersInUtf8SavedAsAscii(sIn, sOut)
        End Select
        FrFinished("Repaired file saved in " & sOut)
    End Sub

    Private Sub mnuFrRefEcrStatus_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuFrRefEcrStatus.Click
        Dim sKey As String = s_FrOpen("Key file with the ECR status of each output") : If sKey = "" Then Exit Sub
        ' Both key-file columns are asked before the folder. The Scopus file column is asked last,
        ' inside the call.
        Dim iRefCol As Integer = i_FrCol("Output ID column of the key file")
        Dim iEcrCol As Integer = i_FrCol("ECR status column of the key file", "2")
        Dim sFolder As String = s_FrFolder("Folder of Scopus files") : If sFolder = "" Then Exit Sub
        ' Arguments are evaluated left to right, so the pattern, the Scopus column and the backup
        ' question appear in that order after the folder dialog. Each column is shifted to 0 for
        ' the first.
        modBasicFileOperations.RutraAddEcrStatusToScopusRutraFiles(sKey, iRefCol - 1, iEcrCol - 1, sFolder, InputBox("File name pattern", , "*.txt"), i_FrCol("Output ID column of the Scopus files") - 1, b_FrYes("Delete the backups?"), Me)
        FrFinished("ECR status added to the files of " & sFolder)
    End Sub

    Private Sub mnuFrColumnTransforms_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuFrColumnTransforms.Click
        Dim sFolder As String = s_FrFolder("Folder of tab-separated files") : If sFolder = "" Then Exit Sub
        ' Yes makes median-filled copies in a new folder. Any other answer adds log columns to the
        ' files themselves.
        If b_FrYes("Replace zeros with the column median in copies (Yes) or add log columns in place, subfolders too (No)?") Then
            Dim iCol As Integer = i_FrCol("Column")
            ' The default target is a "median" subfolder of the chosen folder. A blank answer ends
            ' the job.
            Dim sTarget As String = InputBox("Folder to save the copies in", , sFolder & "\median") : If sTarget = "" Then Exit Sub
            ' CreateDirectory also makes missing parent folders and does nothing if the folder
            ' exists, so the copy always has somewhere to go.
            System.IO.Directory.CreateDirectory(sTarget)
            modBasicFileOperations.CopyFilesFromFolder1To2ReplacingZerosWithMedianInCol(sFolder, iCol - 1, sTarget, Me)
            FrFinished("Copies saved in " & sTarget)
        Else
            ' Each comma-separated part becomes one column. For example "2,5" gives the indexes
            ' {1, 4}.
            Dim sCols() As String = InputBox("Columns to log transform, separated by commas (1 = first)", , "2").Split(","c)
            ' The headings are split the same way, so their positions line up with the columns
            ' typed above.
            Dim sHeads() As String = InputBox("Their headings, separated by commas (checked against each file)").Split(","c)
            ' Sized by UBound so it has one slot per column typed.
            Dim iCols(UBound(sCols)) As Integer
            ' Val ignores surrounding spaces and reads a leading number, so " 3" gives 2. A
            ' non-numeric part gives 0, which becomes -1.
            For i As Integer = 0 To UBound(sCols) : iCols(i) = CInt(Val(sCols(i))) - 1 : Next
            modBasicFileOperations.ColumnLogTransformFolderAndSubfolders(sFolder, InputBox("File name pattern", , "*.txt"), iCols, sHeads, b_FrYes("Delete the backups?"), Me)
            FrFinished("Log columns added to the files of " & sFolder)
        End If
    End Sub

    Private Sub mnuFrExtractColumnsTree_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuFrExtractColumnsTree.Click
        Dim sFolder As String = s_FrFolder("Top folder") : If sFolder = "" Then Exit Sub
        ' Same conversion as above: "1,2" becomes {0, 1}.
        Dim sCols() As String = InputBox("Columns to extract, separated by commas (1 = first)", , "1,2").Split(","c)
        Dim iCols(UBound(sCols)) As Integer
        For i As Integer = 0 To UBound(sCols) : iCols(i) = CInt(Val(sCols(i))) - 1 : Next
        Dim sExtra As String = InputBox("Text added to each copy's file name", , "_cols")
        ' The pattern is asked inside the call, after the name text. The returned count is
        ' reported below as lines that lacked the columns.
        Dim iShort As Integer = modBasicFileOperations.i_ExtractColumnsFomFileAllFilesInFolderAndSubfolders(sFolder, InputBox("File name pattern", , "*.txt"), sExtra, iCols)
        FrFinished("Columns copied to <file>" & sExtra & ".txt; " & iShort & " lines lacked the columns")
    End Sub

    Private Sub mnuFrDeleteOrRedate_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuFrDeleteOrRedate.Click
        Dim sFolder As String = s_FrFolder("Folder") : If sFolder = "" Then Exit Sub
        ' Yes deletes the matching files. Any other answer shifts the dates of the folder's files
        ' instead.
        If b_FrYes("Delete the files matching a pattern (Yes) or shift the dates of all files (No)?") Then
            ' The default pattern is "*.bak". A blank pattern ends the job rather than being
            ' passed on.
            Dim sPattern As String = InputBox("Pattern of the files to delete", , "*.bak") : If sPattern = "" Then Exit Sub
            modBasicFileOperations.DeleteFilesMatchingPattern(sFolder, sPattern, Me)
        Else
            ' Val reads a leading minus sign, so "-2" moves the dates two months back. A blank
            ' answer gives 0.
            modBasicFileOperations.FileChangeDates(sFolder, CInt(Val(InputBox("Months to add (negative to go back)", , "1"))))
        End If
        FrFinished("Finished with " & sFolder)
    End Sub

    Private Sub mnuFrWatchDownloads_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuFrWatchDownloads.Click
        Dim sFolder As String = s_FrFolder("Download folder to watch") : If sFolder = "" Then Exit Sub
        Dim sPattern As String = InputBox("Pattern of the files to copy", , "*.*")
        Dim sTarget As String = InputBox("Folder to copy them to", , sFolder & "\copies") : If sTarget = "" Then Exit Sub
        ' The copy folder is made before watching starts, and existing folders are left alone.
        System.IO.Directory.CreateDirectory(sTarget)
        ' The finishing message appears only when this call returns, that is, once the watch has
        ' stopped.
        modBasicFileOperations.CopyNewFilesWhenDownloadComplete(sFolder, sPattern, sTarget, Me)
        FrFinished("Stopped watching " & sFolder)
    End Sub

    Private Sub mnuFrRenameFiles_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuFrRenameFiles.Click
        Dim sWay As String = InputBox("Rename: 1 = number the files, 2 = move the number in each name to its start, 3 = find and replace in the names of the files of a folder and its subfolders, 4 = the same for the subfolders' names", , "1")
        ' Ways 3 and 4 share the folder, find and replace prompts. Every other answer, including a
        ' blank one, works on chosen files.
        If sWay = "3" Or sWay = "4" Then
            Dim sFolder As String = s_FrFolder("Top folder") : If sFolder = "" Then Exit Sub
            Dim sFind As String = InputBox("Text to find in the names") : If sFind = "" Then Exit Sub
            ' A blank replacement is allowed and passed as "".
            Dim sReplace As String = InputBox("Replace with")
            If sWay = "3" Then
                modBasicFileOperations.RenameAllFilesInFolderAndSubfolders(sFolder, sFind, sReplace, False, Me)
            Else
                modBasicFileOperations.RenameAllSubfoldersInFolderAndSubfolders(sFolder, sFind, sReplace, False, Me)
            End If
        Else
            Dim sFiles() As String = s_FrOpenMany("Files to rename") : If sFiles.Length = 0 Then Exit Sub
            If sWay = "2" Then
                modBasicFileOperations.RenameFilesByMovingNumberToFilenameStart(sFiles)
            Else
                ' The first number defaults to 1. A non-numeric answer gives 0.
                modBasicFileOperations.RenameFilesByNumberingThem(sFiles, CInt(Val(InputBox("First number", , "1"))))
            End If
        End If
        FrFinished("Files renamed")
    End Sub

    Private Sub mnuFrMoveFiles_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuFrMoveFiles.Click
        Dim sFolder As String = s_FrFolder("Folder of the files") : If sFolder = "" Then Exit Sub
        Dim sPattern As String = InputBox("Pattern of the files", , "*.*")
        Dim iFiles As Integer
        ' Yes moves or copies into another folder. Any other answer empties subfolders into the
        ' chosen folder.
        If b_FrYes("Move or copy the files to another folder (Yes) or take the files out of the subfolders and delete the subfolders (No)?") Then
            Dim sTarget As String = InputBox("Folder to put them in", , sFolder & "_moved") : If sTarget = "" Then Exit Sub
            System.IO.Directory.CreateDirectory(sTarget)
            ' The subfolder and copy questions are asked inside the call, in that order.
            iFiles = modBasicFileOperations.i_MoveFilesInFolderToNewFolder(sFolder, sPattern, sTarget, b_FrYes("Include subfolders?"), b_FrYes("Copy instead of move?"), Me)
        Else
            ' Only subfolders holding exactly this many matching files are emptied, as the prompt
            ' says. A blank answer gives 0.
            iFiles = modBasicFileOperations.i_ExtractFilesFromSubfoldersAndDeleteSubfolders(sFolder, sPattern, CInt(Val(InputBox("Empty the subfolders that hold exactly this many matching files", , "1"))))
        End If
        FrFinished(iFiles & " files handled")
    End Sub

    Private Sub mnuFrFindFiles_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuFrFindFiles.Click
        Dim sFolder As String = s_FrFolder("Folder to search") : If sFolder = "" Then Exit Sub
        Dim sPattern As String = InputBox("Pattern of the files", , "*.txt")
        Dim sTexts As String = InputBox("Texts to find, separated by |") : If sTexts = "" Then Exit Sub
        ' AndAlso shows the question only for a single text. Any "|" in the answer goes straight
        ' to the report of every file.
        If sTexts.IndexOf("|") < 0 AndAlso b_FrYes("Show the first file that contains the text (Yes) or report every file (No)?") Then
            FrFinished("Found: " & modBasicFileOperations.s_FindFileInFolderContainingText(sFolder, sPattern, sTexts))
        Else
            ' The question about files without the texts is asked inside this call, and the
            ' results are reported by FindFileMatchingText rather than by this message.
            modBasicFileOperations.FindFileMatchingText(sFolder, sPattern, sTexts, b_FrYes("Also report the files without the texts?"))
            FrFinished("Search finished in " & sFolder)
        End If
    End Sub

    Private Sub mnuFrMergeCopyFolder_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuFrMergeCopyFolder.Click
        Dim sFolder As String = s_FrFolder("Folder of the files to add") : If sFolder = "" Then Exit Sub
        Dim sTarget As String = s_FrFolder("Folder of the files to add to") : If sTarget = "" Then Exit Sub
        ' The key column is shifted to 0 for the first. It is asked after both folder dialogs.
        modBasicFileOperations.MergeCopyFilesFromFolder1IntoFolder1IgnoringColNDuplicates(sFolder, i_FrCol("Key column") - 1, sTarget, Me)
        FrFinished("Files merged into " & sTarget)
    End Sub

    Private Sub mnuFrRandomRows_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuFrRandomRows.Click
        Dim sIn As String = s_FrOpen("Tab-separated file") : If sIn = "" Then Exit Sub
        ' Any answer other than 2 or 3, including a blank one, picks N values of a column.
        Dim sWay As String = InputBox("Random: 1 = the rows of N values of a column, 2 = N lines, 3 = one line for each value of a column", , "1")
        Dim sOut As String = s_FrSave("Save the random rows as", sIn & ".random.txt") : If sOut = "" Then Exit Sub
        Select Case sWay
            ' Each way asks its own numbers and questions inside the call, after the save dialog.
            Case "2" : modBasicFileOperations.ExtractRandomLinesOfFile(sIn, CInt(Val(InputBox("Lines to pick", , "100"))), b_FrYes("Does the file have a header line?"), sOut)
            Case "3" : modBasicFileOperations.s_CopyLinesWithColnValueRandomSelectLine(sIn, i_FrCol("Column") - 1, sOut)
            Case Else : modBasicFileOperations.RandomlySelectNofColMEntriesAndCopyLines(sIn, i_FrCol("Column") - 1, CInt(Val(InputBox("Values to pick", , "10"))), sOut)
        End Select
        FrFinished("Random rows saved in " & sOut)
    End Sub

    Private Sub mnuFrLineDiagnostics_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuFrLineDiagnostics.Click
        Dim sWay As String = InputBox("Check: 1 = positions of line breaks, 2 = tabs per line, 3 = lines in the text files of a folder", , "1")
        ' Way 3 counts lines across a folder and returns early. The other ways check one file.
        If sWay = "3" Then
            Dim sFolder As String = s_FrFolder("Folder") : If sFolder = "" Then Exit Sub
            Dim sOut As String = s_FrSave("Save the line counts as", sFolder & "_lines.txt") : If sOut = "" Then Exit Sub
            Dim iTotal As Integer
            ' The writer is created here on the output file, and both the name and the writer are
            ' passed on. It is closed after the call so the counts are flushed to disk.
            Dim swOut As New System.IO.StreamWriter(sOut)
            ' The pattern and subfolder question are asked inside the call. iTotal is read back
            ' after it for the message.
            modBasicFileOperations.CountLinesInTextFilesInFolder(sFolder, InputBox("File name pattern", , "*.txt"), b_FrYes("Include subfolders?"), sOut, iTotal, swOut, Me)
            swOut.Close()
            FrFinished(iTotal & " lines; counts saved in " & sOut)
            Exit Sub
        End If
        Dim sIn As String = s_FrOpen("Text file to check") : If sIn = "" Then Exit Sub
        If sWay = "2" Then
            ' Takes no output name, and the message only names the file checked.
            modBasicFileOperations.CountTabsPerLine(sIn)
            FrFinished("Tabs counted in " & sIn)
        Else
            Dim sOut As String = s_FrSave("Save the line break positions as", sIn & ".breaks.txt") : If sOut = "" Then Exit Sub
            ' The message starts with the count returned by i_ListCRInFile.
            FrFinished(modBasicFileOperations.i_ListCRInFile(sIn, sOut, Me) & " line breaks listed in " & sOut)
        End If
    End Sub

    Private Sub mnuFrCopyColumn_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuFrCopyColumn.Click
        Dim sIn As String = s_FrOpen("File to copy the column from") : If sIn = "" Then Exit Sub
        ' This column is passed as typed, with 1 for the first, because the call below uses it
        ' unconverted.
        Dim iCol As Integer = i_FrCol("Column to copy")
        Dim bHeader1 As Boolean = b_FrYes("Skip its first line?")
        ' The target is chosen with the open dialog because it must already exist.
        Dim sOut As String = s_FrOpen("File to copy the column into (a .bak copy is kept)") : If sOut = "" Then Exit Sub
        ' The target column and its header question are asked inside the call. The column is
        ' passed as typed.
        modBasicFileOperations.CopyFile1ColumnToFile2(sIn, iCol, bHeader1, sOut, i_FrCol("Column to put it in"), b_FrYes("Skip the first line of this file?"))
        FrFinished("Column copied into " & sOut)
    End Sub

    Private Sub mnuFrListFiles_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuFrListFiles.Click
        Dim sFolder As String = s_FrFolder("Folder to list") : If sFolder = "" Then Exit Sub
        Dim sOut As String = s_FrSave("Save the list as", sFolder & "_files.txt") : If sOut = "" Then Exit Sub
        ' Yes lists by pattern and can include subfolders. Any other answer lists every file with
        ' ListFilesInFolderAndSubfolder1.
        If b_FrYes("List the files matching a pattern, with subfolders if wanted (Yes), or just every file of the folder (No)?") Then
            Dim iFiles, iFolders As Integer
            modBasicFileOperations.ListFilesInFolder(sFolder, InputBox("File name pattern", , "*.*"), sOut, b_FrYes("Include subfolders?"), iFiles, iFolders)
            ' iFiles and iFolders are shown as they stand after ListFilesInFolder returns.
            FrFinished(iFiles & " files in " & iFolders & " folders listed in " & sOut)
        Else
            modBasicFileOperations.ListFilesInFolderAndSubfolder1(sFolder, sOut)
            FrFinished("Files listed in " & sOut)
        End If
    End Sub

    Private Sub mnuFrCountStringColumn_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuFrCountStringColumn.Click
        Dim sIn As String = s_FrOpen("Tab-separated file") : If sIn = "" Then Exit Sub
        Dim iCol As Integer = i_FrCol("Column to look in")
        Dim sText As String = InputBox("Text to count") : If sText = "" Then Exit Sub
        Dim sOut As String = s_FrSave("Save as", sIn & ".count.txt") : If sOut = "" Then Exit Sub
        ' The two Yes/No boxes appear in argument order: consecutive copies first, then trimming.
        modBasicFileOperations.AddColumnCountingCharsInColN(sIn, iCol - 1, sText, b_FrYes("Count consecutive copies separately?"), b_FrYes("Trim the value first?"), sOut)
        FrFinished("Saved " & sOut)
    End Sub

    Private Sub mnuFrCrossTab_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuFrCrossTab.Click
        Dim sIn As String = s_FrOpen("Tab-separated file") : If sIn = "" Then Exit Sub
        Dim bCross As Boolean = b_FrYes("Count the values of a column for each value of another (Yes) or count values repeated on consecutive lines (No)?")
        ' The prompt's wording follows the choice above, and this column is passed on as typed.
        Dim iCol As Integer = i_FrCol(If(bCross, "Column to count by", "Column"))
        Dim sOut As String = s_FrSave("Save the table as", sIn & ".freq.txt") : If sOut = "" Then Exit Sub
        If bCross Then
            ' The counted column is asked inside the call with "2" as its second argument. A blank
            ' cut text is passed as "".
            modBasicFileOperations.CountFrequencyOfTextsInColumnNbyColM(sIn, iCol, i_FrCol("Column to count", "2"), InputBox("Cut the counted values at this text (blank for none)"), sOut)
        Else
            modBasicFileOperations.CountFrequencyOfTextsInColumnNWhere2ConsecutiveTextsTheSame(sIn, iCol, sOut)
        End If
        FrFinished("Table saved in " & sOut)
    End Sub

    Private Sub mnuFrStopwords_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuFrStopwords.Click
        Dim sIn As String = s_FrOpen("Tab-separated file") : If sIn = "" Then Exit Sub
        ' Passed on as typed, with 1 for the first, in the call below.
        Dim iCol As Integer = i_FrCol("Text column")
        Dim sStop As String = s_FrOpen("Stopword list (one a line)") : If sStop = "" Then Exit Sub
        Dim sOut As String = s_FrSave("Save as", sIn & ".nostop.txt") : If sOut = "" Then Exit Sub
        ' The lower-case question is asked inside the call, after the save dialog.
        modBasicFileOperations.RemoveStopwordsFromCol(sIn, iCol, b_FrYes("Convert to lower case?"), sStop, sOut)
        FrFinished("Saved " & sOut)
    End Sub

    Private Sub mnuFrFindReplaceFolder_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuFrFindReplaceFolder.Click
        Dim sFolder As String = s_FrFolder("Folder of files") : If sFolder = "" Then Exit Sub
        Dim sFind As String = InputBox("Text to find") : If sFind = "" Then Exit Sub
        Dim sReplace As String = InputBox("Replace with")
        ' New files are named with the extra text, for example the default "_new". That text is
        ' asked inside the call, after the replacement.
        modBasicFileOperations.FindReplaceAllTextInAllFiles(sFolder, sFind, sReplace, InputBox("Text added to the new files' names", , "_new"))
        FrFinished("Replaced in the files of " & sFolder)
    End Sub

    Private Sub mnuFrSortMergeQueries_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuFrSortMergeQueries.Click
        Dim sIn As String = s_FrOpen("Rankings-queries file") : If sIn = "" Then Exit Sub
        Dim bSort As Boolean = b_FrYes("Sort it by query (Yes) or merge all its queries into one (No)?")
        ' The default ending follows the choice: ".sorted.txt" for sorting, ".merged.txt" for
        ' merging.
        Dim sOut As String = s_FrSave("Save as", sIn & If(bSort, ".sorted.txt", ".merged.txt")) : If sOut = "" Then Exit Sub
        ' The query text is asked only when merging. A blank answer is passed on as "".
        If bSort Then modBasicFileOperations.SortLongFile(sIn, sOut) Else modBasicFileOperations.MergeQueriesInLongFile(sIn, InputBox("Query to give every line"), sOut)
        FrFinished("Saved " & sOut)
    End Sub

    Private Sub mnuFrJoinMany_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuFrJoinMany.Click
        Dim sIn As String = s_FrOpen("File 1") : If sIn = "" Then Exit Sub
        ' Each chosen file is joined with file 1 separately, and an empty selection ends the job.
        Dim sFiles() As String = s_FrOpenMany("Files to join with file 1 (each saved as <file>_merged.txt)") : If sFiles.Length = 0 Then Exit Sub
        Dim iCol1 As Integer = i_FrCol("Key column of file 1")
        Dim iCol2 As Integer = i_FrCol("Key column of the other files")
        ' The three Yes/No boxes appear in argument order, with the header question last. Both key
        ' columns are shifted to 0 for the first.
        Dim iFiles As Integer = modBasicFileOperations.i_Match2FilesByColsAllFiles(sIn, sFiles, iCol1 - 1, iCol2 - 1, b_FrYes("Keep the other files' lines that match nothing?"), b_FrYes("Keep file 1's lines that match nothing?"), Me, b_FrYes("Do the files have header lines?"))
        FrFinished(iFiles & " files joined")
    End Sub

    Private Sub mnuFrMatchColumns_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuFrMatchColumns.Click
        Dim sIn1 As String = s_FrOpen("File 1") : If sIn1 = "" Then Exit Sub
        Dim sIn2 As String = s_FrOpen("File 2") : If sIn2 = "" Then Exit Sub
        Dim bRows As Boolean = b_FrYes("Copy file 1 rows whose column holds file 2 values (Yes) or count them (No)?")
        Dim iCol1 As Integer = i_FrCol("Column of file 1")
        Dim sOut As String = s_FrSave("Save as", sIn1 & ".matched.txt") : If sOut = "" Then Exit Sub
        If bRows Then
            ' The file 2 column and the fewest-terms count are asked inside the call. The message
            ' starts with the number of rows returned.
            FrFinished(modBasicFileOperations.i_MatchFile1WithFile2Col(sIn1, sIn2, iCol1 - 1, i_FrCol("Column of file 2") - 1, b_FrYes("Do the files have header lines?"), CInt(Val(InputBox("Fewest terms to match", , "1"))), sOut) & " rows saved in " & sOut)
        Else
            ' The same characters are passed for all three file 2 columns.
            Dim sStrip As String = InputBox("Characters to remove before matching (blank for none)")
            ' Prompts appear in argument order: the three file 2 columns, then ignore case, then
            ' the any-column question.
            modBasicFileOperations.CountContentOfColInFile1With2ColsInFile2(sIn1, iCol1, sIn2, i_FrCol("First column of file 2"), sStrip, i_FrCol("Second column of file 2 (0 for none)", "0"), sStrip, i_FrCol("Third column of file 2 (0 for none)", "0") - 1, sStrip, b_FrYes("Ignore case?"), b_FrYes("Match any of the columns?"), sOut)
            FrFinished("Counts saved in " & sOut)
        End If
    End Sub

    Private Sub mnuFrCocitation_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuFrCocitation.Click
        Dim sIn As String = s_FrOpen("User and resource file (one user<tab>resource a line, grouped by user)") : If sIn = "" Then Exit Sub
        Dim iUser As Integer = i_FrCol("User column")
        Dim iCited As Integer = i_FrCol("Resource column", "2")
        Dim sOut As String = s_FrSave("Save the co-citation counts as", sIn & ".cocitation.txt") : If sOut = "" Then Exit Sub
        ' vbTab is fixed as the separator, so the input must be tab-separated.
        modBasicFileOperations.MakeCocitationCountFromUsersAndResources(sIn, iUser, iCited, vbTab, sOut, Me)
        FrFinished("Co-citation counts saved in " & sOut)
    End Sub

    Private Sub mnuFrHeadTail_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuFrHeadTail.Click
        Dim sIn As String = s_FrOpen("Text file") : If sIn = "" Then Exit Sub
        Dim bFirst As Boolean = b_FrYes("Copy first lines (Yes) or the last line (No)?")
        ' The chosen file receives the lines at its end, as the dialog title says, rather than
        ' being overwritten.
        Dim sOut As String = s_FrSave("Add them to the end of", sIn & ".lines.txt") : If sOut = "" Then Exit Sub
        If bFirst Then
            ' Both numbers go through Val, so a blank answer gives 0 for the first line or for the
            ' count.
            modBasicFileOperations.ExtractFirstLinesOfFile(sIn, CInt(Val(InputBox("First line to copy", , "1"))), CInt(Val(InputBox("Lines to copy", , "10"))), sOut)
        Else
            modBasicFileOperations.ExtractLastLineOfFile(sIn, sOut)
        End If
        FrFinished("Lines added to " & sOut)
    End Sub

    Private Sub mnuFrMaxRows_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuFrMaxRows.Click
        ' Yes and No run two unrelated jobs, each with its own inputs and output.
        If b_FrYes("Keep the first, last, lowest and highest rows of each run of a name (Yes) or match IDs with domains (No)?") Then
            Dim sIn As String = s_FrOpen("Tab-separated file") : If sIn = "" Then Exit Sub
            Dim iName As Integer = i_FrCol("Name column")
            Dim iData As Integer = i_FrCol("Value column", "2")
            Dim sOut As String = s_FrSave("Save as", sIn & ".max.txt") : If sOut = "" Then Exit Sub
            ' Both columns are passed on as typed, with 1 for the first.
            modBasicFileOperations.ExtractRowsWithMaxCol2ForEachSameCol1(sIn, iName, iData, sOut)
            FrFinished("Saved " & sOut)
        Else
            Dim sIDs As String = s_FrOpen("ID<tab>name<tab>domain file") : If sIDs = "" Then Exit Sub
            Dim sDomains As String = s_FrOpen("Domain<space>name file") : If sDomains = "" Then Exit Sub
            Dim sOut As String = s_FrSave("Save the matches as", sIDs & ".matched.txt") : If sOut = "" Then Exit Sub
            modBasicFileOperations.DetroitIDMatch(sIDs, sDomains, sOut)
            FrFinished("Matches saved in " & sOut)
        End If
    End Sub

    Private Sub mnuFrDoiAndFirstRows_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuFrDoiAndFirstRows.Click
        Dim sIn As String = s_FrOpen("Tab-separated file") : If sIn = "" Then Exit Sub
        Dim bDoi As Boolean = b_FrYes("Clean a DOI column (Yes) or split the first and later occurrences of a key (No)?")
        Dim iCol As Integer = i_FrCol(If(bDoi, "DOI column", "Key column"))
        Dim bHeader As Boolean = b_FrYes("Does the file have a header line?")
        ' Both branches offer ".1.txt". When splitting, the later occurrences get a second file
        ' below.
        Dim sOut As String = s_FrSave(If(bDoi, "Save the cleaned file as", "Save the first occurrences as"), sIn & ".1.txt") : If sOut = "" Then Exit Sub
        If bDoi Then
            ' The message starts with the text that s_DOIColumnClean returns. The column is
            ' shifted to 0 for the first.
            FrFinished(modBasicFileOperations.s_DOIColumnClean(sIn, iCol - 1, bHeader, sOut) & " " & sOut)
        Else
            ' Cancelling this second save ends the job before anything is split.
            Dim sOut2 As String = s_FrSave("Save the later occurrences as", sIn & ".2.txt") : If sOut2 = "" Then Exit Sub
            FrFinished(modBasicFileOperations.s_SplitLinesWithColnValueNew(sIn, iCol - 1, bHeader, sOut, sOut2) & " " & sOut)
        End If
    End Sub

    Private Sub mnuFrNgrams_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuFrNgrams.Click
        Dim sWay As String = InputBox("1 = word frequencies, 2 = n-gram frequencies, 3 = longest frequent n-grams", , "1")
        ' AndAlso skips the question for word frequencies, which always read one file.
        Dim bFolder As Boolean = sWay <> "1" AndAlso b_FrYes("All files of a folder (Yes) or one file (No)?")
        ' One variable holds either a folder or a file, depending on bFolder. Either dialog
        ' returning "" ends the job.
        Dim sIn As String = If(bFolder, s_FrFolder("Folder of tab-separated files"), s_FrOpen("Tab-separated file")) : If sIn = "" Then Exit Sub
        ' Shifted here once, so every job below receives a column counting from 0.
        Dim iCol As Integer = i_FrCol("Text column") - 1
        Dim bLower As Boolean = b_FrYes("Convert to lower case?")
        Dim bHeader As Boolean = b_FrYes("Is the first line a header?")
        ' The default name is built the same way for a folder or a file, for example "C:\data"
        ' becomes "C:\data.freq.txt".
        Dim sOut As String = s_FrSave("Save the frequencies as", sIn & ".freq.txt") : If sOut = "" Then Exit Sub
        Select Case sWay
            Case "2"
                Dim iWords As Integer = CInt(Val(InputBox("Words in each n-gram", , "2")))
                If bFolder Then
                    ' Only the folder version takes a lowest frequency, asked inside the call.
                    modBasicFileOperations.CountFreqOfNgramsInColNFolder(sIn, iCol, iWords, bLower, bHeader, CInt(Val(InputBox("Lowest frequency to save", , "2"))), sOut, Me)
                Else
                    modBasicFileOperations.CountFreqOfNgramsInColN(sIn, iCol, iWords, bLower, bHeader, sOut, Me)
                End If
            Case "3"
                Dim iMinLength As Integer = CInt(Val(InputBox("Shortest n-gram (words)", , "2")))
                Dim iMinFreq As Integer = CInt(Val(InputBox("Lowest frequency to save", , "2")))
                If bFolder Then
                    modBasicFileOperations.FindLongestNGramsInColNAllFiles(sIn, iCol, iMinLength, iMinFreq, bLower, bHeader, sOut, Me)
                Else
                    modBasicFileOperations.FindLongestNGramsInColN(sIn, iCol, iMinLength, iMinFreq, bLower, bHeader, sOut, Me)
                End If
                ' The finishing message names a file built from sOut by s_ChopFileNameExtension
                ' with "LongestNgrams.txt" added, not the name chosen in the dialog.
                sOut = s_ChopFileNameExtension(sOut) & "LongestNgrams.txt"
            Case Else
                modBasicFileOperations.CountFreqOfWordsInColN(sIn, iCol, bLower, bHeader, sOut, Me)
        End Select
        FrFinished("Frequencies saved in " & sOut)
    End Sub

    Private Sub mnuFrScopusNgrams_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuFrScopusNgrams.Click
        Dim sFiles() As String = s_FrOpenMany("Scopus files") : If sFiles.Length = 0 Then Exit Sub
        Dim sNgramFile As String = s_FrOpen("N-gram list (one a line)") : If sNgramFile = "" Then Exit Sub
        ' Lines that are empty or only spaces are dropped, so each remaining line is one n-gram.
        Dim sNgrams() As String = System.IO.File.ReadAllLines(sNgramFile).Where(Function(s) s.Trim <> "").ToArray()
        Dim iCol As Integer = i_FrCol("Text column") - 1
        Dim bLower As Boolean = b_FrYes("Convert to lower case?")
        Dim sOut As String = s_FrSave("Save the matching records as", sFiles(0) & ".ngrams.txt") : If sOut = "" Then Exit Sub
        ' The n-grams are passed as an array already read from the file, not as the file's name.
        modBasicFileOperations.CopyScopusApiRecordsMatchingNgrams(sFiles, sNgrams, iCol, bLower, True, sOut, Me)
        FrFinished("Matching records saved in " & sOut)
    End Sub

    Private Sub mnuFrOrderDois_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuFrOrderDois.Click
        Dim sIn As String = s_FrOpen("DOI list") : If sIn = "" Then Exit Sub
        Dim sOut As String = s_FrSave("Save the ordered DOIs as", sIn & ".ordered.txt") : If sOut = "" Then Exit Sub
        ' The job runs while this message is built, and its return value is shown as the smallest
        ' gap in lines between one publisher's DOIs.
        FrFinished("DOIs ordered in " & sOut & "; a publisher's DOIs are " & modBasicFileOperations.i_OrderDoisToWidelySpacePublishers(sIn, sOut) & " or more lines apart")
    End Sub

End Class
