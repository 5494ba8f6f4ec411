' Compares actual article scores with AI-predicted scores, split by first-author gender and by
' other groupings, and writes tab-delimited summaries. ScopusAiActualVsPredicted reads a folder of
' per-paper prediction files, maps score classes 1 to 3 onto weights, and hands each file to
' ScopusAiActualVsPredictedFile for each enabled grouping and to ScopusAiActualVsPredictedGender,
' which tallies articles per group and per gender from i_FirstScopusGender.
' ScopusAiSummariseCountryInstitutionAllFiles_Gender works one level up: it reads summary files,
' takes each file's AI method from its name through i_AiMethodOfFile, and sums columns per country
' and method before writing averages to GenderSum.txt. Countries, methods and groups live in
' parallel arrays indexed by positions from Trie.i_GetTriePositionForString, passed by reference
' so each reader adds to the caller's totals.
Option Strict Off
Option Explicit On

Imports System.IO

Partial Module WoSandScopus

    ''' <summary>
    ''' Sums every matching file in the folder into country-by-method-by-gender totals, then divides
    ''' by article counts and writes one row per country and method pair. A row's F-M prediction
    ''' gain is the female gain minus the male gain, for example (0.600 - 0.500) - (0.550 - 0.500) =
    ''' 0.050.
    ''' </summary>
    Sub ScopusAiSummariseCountryInstitutionAllFiles_Gender(ByRef sScopusMergedPredictionFolderInclSubfolders As String)
        '10 Page 516-525
        ' makes 1 file, GenderSum.txt, from the files in one folder
        ' that end in _predIdsScopByG.txt,
        ' results concatenated together (one for each
        ' subject category - useful Scopus sorts)

        Dim sScopusSummaryFile() As String
        Dim iScusSummaryFileMax As Integer

        ' Directory.GetFiles with a pattern and no search option looks only in this folder, not in
        ' its subfolders.
        sScopusSummaryFile = Directory.GetFiles(sScopusMergedPredictionFolderInclSubfolders, "*_predIdsScopByG.txt")

        ' With no matching files the routine returns before GenderSum.txt is created.
        If UBound(sScopusSummaryFile) < 0 Then
            Exit Sub
        End If

        iScusSummaryFileMax = UBound(sScopusSummaryFile) + 1

        ' Index 0 is left unused, because the output loops read positions 1 through the count; the
        ' readers end the program once the country count reaches 200, so at most 199 countries are
        ' kept.
        Dim iCountriesMax As Integer = 200
        Dim sCountry(iCountriesMax) As String
        Dim iCountryMorePtr(iCountriesMax) As Integer
        Dim iCountryLessPtr(iCountriesMax) As Integer
        Dim iCountryCount As Integer

        ' Methods use the same layout: index 0 is unused and i_AiMethodOfFile ends the program
        ' when a position reaches 40.
        Dim iAiMethodsMax As Integer = 40
        Dim sAiMethod(iAiMethodsMax) As String
        Dim iAiMethodMorePtr(iAiMethodsMax) As Integer
        Dim iAiMethodLessPtr(iAiMethodsMax) As Integer
        Dim iAiMethodCount As Integer

        ' fScorePredicted(i_CountryPos, i_AiMethodPos, Gender)
        ' fScoreActual(i_CountryPos, i_AiMethodPos, Gender)
        Dim fPredictedScore(iCountriesMax, iAiMethodsMax, 2) As Double, fActualScore(iCountriesMax, iAiMethodsMax, 2) As Double
        ' The last dimension is indexed by igFemaleGender and igMaleGender, so both constants must
        ' fall within 0 to 2.
        Dim iArticles(iCountriesMax, iAiMethodsMax, 2) As Integer, iFieldAdvantages(iCountriesMax, iAiMethodsMax, 2) As Integer

        ' All files add into the same arrays, so a country that appears under one method in
        ' several files has its sums and article counts combined.
        For i As Integer = 0 To UBound(sScopusSummaryFile)
            ScopusAiSummariseCountryInstitutionAllFilesGenderReadScores(sScopusSummaryFile(i), sCountry, iCountryLessPtr, iCountryMorePtr, iCountryCount, iCountriesMax, sAiMethod, iAiMethodLessPtr, iAiMethodMorePtr, iAiMethodCount, iAiMethodsMax, fPredictedScore, fActualScore, iArticles, iFieldAdvantages)
        Next i

        ' StreamWriter overwrites any existing GenderSum.txt in the folder.
        Dim swOut As New StreamWriter(sScopusMergedPredictionFolderInclSubfolders & "\GenderSum.txt")
        swOut.WriteLine("Country" & vbTab & "Method" & vbTab & "F articles" & vbTab & "F av actual score" & vbTab & "F av predicted score" & vbTab & "F prediction gain" & vbTab & "F advantage fields" & vbTab & "M articles" & vbTab & "M av actual score" & vbTab & "M av predicted score" & vbTab & "M prediction gain" & vbTab & "M advantage fields" & vbTab & "F-M prediction gain")

        ' Every pair is written, including pairs that never occurred together in a file; their
        ' counts are 0.
        For i_CountryPos As Integer = 1 To iCountryCount
            For i_AiMethodPos As Integer = 1 To iAiMethodCount
                ' The averages overwrite the totals in place, so after this block the arrays hold
                ' averages, not sums. A gender with 0 articles divides by zero in Double
                ' arithmetic, which gives NaN rather than an exception.
                fActualScore(i_CountryPos, i_AiMethodPos, igFemaleGender) = fActualScore(i_CountryPos, i_AiMethodPos, igFemaleGender) / iArticles(i_CountryPos, i_AiMethodPos, igFemaleGender)
                fPredictedScore(i_CountryPos, i_AiMethodPos, igFemaleGender) = fPredictedScore(i_CountryPos, i_AiMethodPos, igFemaleGender) / iArticles(i_CountryPos, i_AiMethodPos, igFemaleGender)

                fActualScore(i_CountryPos, i_AiMethodPos, igMaleGender) = fActualScore(i_CountryPos, i_AiMethodPos, igMaleGender) / iArticles(i_CountryPos, i_AiMethodPos, igMaleGender)
                fPredictedScore(i_CountryPos, i_AiMethodPos, igMaleGender) = fPredictedScore(i_CountryPos, i_AiMethodPos, igMaleGender) / iArticles(i_CountryPos, i_AiMethodPos, igMaleGender)

                ' Gain is the average predicted score minus the average actual score, so a
                ' positive value means the predictions scored that gender above its actual scores.
                Dim fGainM As Double = fPredictedScore(i_CountryPos, i_AiMethodPos, igMaleGender) - fActualScore(i_CountryPos, i_AiMethodPos, igMaleGender)
                Dim fGainF As Double = fPredictedScore(i_CountryPos, i_AiMethodPos, igFemaleGender) - fActualScore(i_CountryPos, i_AiMethodPos, igFemaleGender)
                swOut.WriteLine(sCountry(i_CountryPos) & vbTab & sAiMethod(i_AiMethodPos) & vbTab & CStr(iArticles(i_CountryPos, i_AiMethodPos, igFemaleGender)) & vbTab & Format(fActualScore(i_CountryPos, i_AiMethodPos, igFemaleGender), "0.000") & vbTab & Format(fPredictedScore(i_CountryPos, i_AiMethodPos, igFemaleGender), "0.000") & vbTab & Format(fGainF, "0.000") & vbTab & CStr(iFieldAdvantages(i_CountryPos, i_AiMethodPos, igFemaleGender)) & vbTab & CStr(iArticles(i_CountryPos, i_AiMethodPos, igMaleGender)) & vbTab & Format(fActualScore(i_CountryPos, i_AiMethodPos, igMaleGender), "0.000") & vbTab & Format(fPredictedScore(i_CountryPos, i_AiMethodPos, igMaleGender), "0.000") & vbTab & Format(fGainM, "0.000") & vbTab & CStr(iFieldAdvantages(i_CountryPos, i_AiMethodPos, igMaleGender)) & vbTab & Format(fGainF - fGainM, "0.000"))
            Next i_AiMethodPos
        Next i_CountryPos


        swOut.Close()

    End Sub

    ''' <summary>
    ''' Two-dimensional version of the gender reader: it needs at least 9 fields per row and sums
    ''' column 4 as predicted, column 3 as actual and column 2 as articles into one country and
    ''' method cell.
    ''' </summary>
    Private Sub ScopusAiSummariseCountryInstitutionAllFiles_CountryReadScores(ByRef sCountrySummaryFile As String, ByRef sCountry() As String, ByRef iCountryLessPtr() As Integer, ByRef iCountryMorePtr() As Integer, ByRef iCountryCount As Integer, ByRef iCountriesMax As Integer, ByRef sAiMethod() As String, ByRef iAiMethodLessPtr() As Integer, ByRef iAiMethodMorePtr() As Integer, ByRef iAiMethodCount As Integer, ByRef iAiMethodsMax As Integer, ByRef fScorePredicted(,) As Double, ByRef fScoreActual(,) As Double, ByRef iArticles(,) As Integer, ByRef iFieldAdvantages(,) As Integer)
        ' gets the data from a tab-delimited file which contains the ouputs of the Ai summary

        Dim i_CountryPos As Integer

        ' The method comes from the file name, not from the rows, so every row of the file lands
        ' in the same method column.
        Dim i_AiMethodPos As Integer = i_AiMethodOfFile(sCountrySummaryFile, sAiMethod, iAiMethodLessPtr, iAiMethodMorePtr, iAiMethodCount, iAiMethodsMax)

        Dim srIn As New StreamReader(sCountrySummaryFile)
        Dim sLine As String = srIn.ReadLine
        ' The first line is a header and is skipped; an empty file leaves the totals unchanged.
        If sLine IsNot Nothing Then sLine = srIn.ReadLine
        While sLine IsNot Nothing
            Dim sLineEnds() As String = Split(sLine, vbTab)
            If UBound(sLineEnds) >= 8 Then
                ' The country count is passed by reference, so the caller's count grows as new
                ' countries are met and the check below sees the new value.
                i_CountryPos = Trie.i_GetTriePositionForString(sLineEnds(0), sCountry, iCountryLessPtr, iCountryMorePtr, iCountryCount, False)
                ' End stops the whole application after the message, not just this routine, so
                ' nothing read so far is written out.
                If iCountryCount = iCountriesMax Then
                    MsgBox("too many countries! " & CStr(iCountryCount) & " " & s_ConvertArrayToList(sCountry, 1, iCountryCount, ","))
                    srIn.Close()
                    End
                End If

                ' Val returns 0 for text that does not start with a number, so malformed cells add
                ' nothing instead of failing.
                fScorePredicted(i_CountryPos, i_AiMethodPos) += Val(sLineEnds(4))
                fScoreActual(i_CountryPos, i_AiMethodPos) += Val(sLineEnds(3))
                iArticles(i_CountryPos, i_AiMethodPos) += Val(sLineEnds(2))
                ' The field-advantage tally moves by one per row, whatever the size of the value:
                ' +1 for a positive column 8, -1 for a negative one, unchanged for 0.
                Select Case Val(sLineEnds(8))
                    Case Is > 0
                        iFieldAdvantages(i_CountryPos, i_AiMethodPos) += 1
                    Case Is < 0
                        iFieldAdvantages(i_CountryPos, i_AiMethodPos) -= 1
                End Select
            End If

            sLine = srIn.ReadLine

        End While
        srIn.Close()

    End Sub

    ''' <summary>
    ''' The columns read match the layout written by ScopusAiActualVsPredictedGender: female
    ''' articles, actual total and predicted total in columns 2 to 4, male ones in 9 to 11, and
    ''' average gains in 8 and 15. Rows with fewer than 12 fields are skipped.
    ''' </summary>
    Private Sub ScopusAiSummariseCountryInstitutionAllFilesGenderReadScores(ByRef sGenderSummaryFile As String, ByRef sCountry() As String, ByRef iCountryLessPtr() As Integer, ByRef iCountryMorePtr() As Integer, ByRef iCountryCount As Integer, ByRef iCountriesMax As Integer, ByRef sAiMethod() As String, ByRef iAiMethodLessPtr() As Integer, ByRef iAiMethodMorePtr() As Integer, ByRef iAiMethodCount As Integer, ByRef iAiMethodsMax As Integer, ByRef fScorePredicted(,,) As Double, ByRef fScoreActual(,,) As Double, ByRef iArticles(,,) As Integer, ByRef iFieldAdvantages(,,) As Integer)
        ' gets the data from a tab-delimited file which contains the ouputs of the Ai summary
        ' These are added to fScorePredicted, fScoreActual, iArticles and iFieldAdvantages for each gender

        Dim i_CountryPos As Integer

        ' As in the country reader, one file maps to one method position, found once before any
        ' row is read.
        Dim i_AiMethodPos As Integer = i_AiMethodOfFile(sGenderSummaryFile, sAiMethod, iAiMethodLessPtr, iAiMethodMorePtr, iAiMethodCount, iAiMethodsMax)

        Dim srIn As New StreamReader(sGenderSummaryFile)
        Dim sLine As String = srIn.ReadLine
        If sLine IsNot Nothing Then sLine = srIn.ReadLine
        While sLine IsNot Nothing
            Dim sLineEnds() As String = Split(sLine, vbTab)
            If UBound(sLineEnds) >= 11 Then
                i_CountryPos = Trie.i_GetTriePositionForString(sLineEnds(0), sCountry, iCountryLessPtr, iCountryMorePtr, iCountryCount, False)
                ' The same limit as in the country reader: reaching iCountriesMax ends the
                ' program.
                If iCountryCount = iCountriesMax Then
                    MsgBox("too many countries! " & CStr(iCountryCount) & " " & s_ConvertArrayToList(sCountry, 1, iCountryCount, ","))
                    srIn.Close()
                    End
                End If

                ' Male totals come from columns 9 to 11 and female totals from columns 2 to 4,
                ' added into the gender slice of the same country and method cell.
                fScorePredicted(i_CountryPos, i_AiMethodPos, igMaleGender) += Val(sLineEnds(11))
                fScoreActual(i_CountryPos, i_AiMethodPos, igMaleGender) += Val(sLineEnds(10))
                iArticles(i_CountryPos, i_AiMethodPos, igMaleGender) += Val(sLineEnds(9))
                fScorePredicted(i_CountryPos, i_AiMethodPos, igFemaleGender) += Val(sLineEnds(4))
                fScoreActual(i_CountryPos, i_AiMethodPos, igFemaleGender) += Val(sLineEnds(3))
                iArticles(i_CountryPos, i_AiMethodPos, igFemaleGender) += Val(sLineEnds(2))


                ' Each row gives one field-advantage point to the gender with the larger average
                ' gain. For example, female 0.10 against male 0.04 adds 1 to the female tally, a
                ' tie adds to neither, and the two tallies never go down.
                Select Case Val(sLineEnds(8)) - Val(sLineEnds(15)) 'avLimDiffFem, avLimDiffMale
                    Case Is > 0
                        iFieldAdvantages(i_CountryPos, i_AiMethodPos, igFemaleGender) += 1
                    Case Is < 0
                        iFieldAdvantages(i_CountryPos, i_AiMethodPos, igMaleGender) += 1
                End Select
            End If

            sLine = srIn.ReadLine

        End While
        srIn.Close()

    End Sub

    ''' <summary>
    ''' Returns the position of the file's AI method in the shared method arrays.
    ''' </summary>
    Private Function i_AiMethodOfFile(ByRef sFilename As String, ByRef sAiMethod() As String, ByRef iAiMethodLessPtr() As Integer, ByRef iAiMethodMorePtr() As Integer, ByRef iAiMethodCount As Integer, ByRef iAiMethodsMax As Integer) As Integer
        'prediction files called __ai_Method_.filename

        Dim sAiMethodName As String = s_AiMethodOfFile(sFilename)
        Dim i_AiMethodPos As Integer = Trie.i_GetTriePositionForString(sAiMethodName, sAiMethod, iAiMethodLessPtr, iAiMethodMorePtr, iAiMethodCount, False)
        ' As with countries, hitting the limit shows the known methods and ends the whole program.
        If iAiMethodsMax = i_AiMethodPos Then
            MsgBox("Too many different Ai methods!" & vbNewLine & TextProcessing.s_ListArrayElementsSmall(sAiMethod, iAiMethodCount))
            End
        End If

        i_AiMethodOfFile = i_AiMethodPos
    End Function

    ''' <summary>
    ''' Passes the file name from s_FileNameOfFile to s_TextInMiddle with "_" and " " as the
    ''' bounding strings; files whose names give the same text share one method position.
    ''' </summary>
    Function s_AiMethodOfFile(ByRef sFilename As String) As String
        'prediction files called __ai_Method_.filename

        s_AiMethodOfFile = s_TextInMiddle(s_FileNameOfFile(sFilename), "_", " ")

    End Function

    ''' <summary>
    ''' For each file matching sPattern in sSourceFolder, writes group comparisons to shared report
    ''' files in that folder, plus a per-file ByC.txt when a paper key column is set. Column indices
    ''' are 0-based throughout.
    ''' </summary>
    Sub ScopusAiActualVsPredicted(ByRef sSourceFolder As String, ByRef sPattern As String, bShowWarning As Boolean, ByRef frmSearch As Search)
        'reads a folder of ScopusAi results files and compares prediction scores of groups so no prediction
        'Scores at paper level (hence not total score only) 10 page at 179
        '*_predictions.txt 

        Dim sSourceFile() As String = Directory.GetFiles(sSourceFolder, sPattern)
        If UBound(sSourceFile) < 0 Then Exit Sub
        ' Defaults for one column layout; -1 switches a grouping off, and its report file is then
        ' neither created nor closed.
        Dim iFirstNameCol As Integer = 15, iInterdisciplinaryCol As Integer = -1, iRequiresAuthorContrib As Integer = -1, iActualScoreCol As Integer = 24, iPredictedScoreCol As Integer = 25, iPaperKeyCol As Integer = 20, iInstitutionKeyCol As Integer = 19, iEcrCol As Integer = -1
        ' IndexOf > 0 means the text must be found after the first character of the path; a match
        ' at position 0 keeps the default layout.
        If sSourceFolder.ToLower.IndexOf("rutra") > 0 Then
            'Scopus December 2020 updated
            iActualScoreCol = 80
            iPredictedScoreCol = 81
            iPaperKeyCol = -1
            iEcrCol = 78
            iInterdisciplinaryCol = 58
            iRequiresAuthorContrib = 68
            iInstitutionKeyCol = 33
            ' These later assignments are the ones in effect, so this layout reads actual scores
            ' from column 81 and predicted scores from column 82. Its paper key is -1, so the
            ' gender comparison below puts every article into the single group "All".
            iActualScoreCol = 81
            iPredictedScoreCol = 82
        End If

        ' The prompts show 1-based column numbers and store them 0-based. For example, entering 82
        ' gives index 81, and a blank answer gives Val("") - 1 = -1, which turns that grouping
        ' off.
        If bShowWarning = True Then
            Dim sColHeaders As String = TextProcessing.s_ColumnHeaders(sSourceFile(0), 0, 13, 150)
            iActualScoreCol = Val(InputBox("Actual value column" & sColHeaders, , CStr(iActualScoreCol + 1))) - 1
            iPredictedScoreCol = Val(InputBox("Predicted value column" & sColHeaders, , CStr(iPredictedScoreCol + 1))) - 1
            iInstitutionKeyCol = Val(InputBox("Institution name column" & sColHeaders, , CStr(iInstitutionKeyCol + 1))) - 1
            iInterdisciplinaryCol = Val(InputBox("Interdisciplinary flag column" & sColHeaders, , CStr(iInterdisciplinaryCol + 1))) - 1
            iEcrCol = Val(InputBox("Early career researcher flag column" & sColHeaders, , CStr(iEcrCol + 1))) - 1
            iRequiresAuthorContrib = Val(InputBox("Author prediction column" & sColHeaders, , CStr(iRequiresAuthorContrib + 1))) - 1
        End If

        ' Indexed by score class: class 1 keeps the default 0, class 2 weighs 0.25 and class 3
        ' weighs 1.0. Index 0 is never used, because only classes 1 to 3 are accepted.
        Dim fScoreValues(3) As Double
        fScoreValues(2) = 0.25
        fScoreValues(3) = 1.0#


        ' One gender report serves the whole folder; each file adds its own rows, tagged with the
        ' source file path in the last column.
        Dim swOutGender As New StreamWriter(sSourceFolder & "\GenderDiffPredictions.txt")
        swOutGender.WriteLine("Group" & vbTab & "Group info" & vbTab & "Articles F" & vbTab & "Actual score F" & vbTab & "Predicted score F" & vbTab & "Prediction gain F" & vbTab & "Actual score average F" & vbTab & "Predicted score average F" & vbTab & "Prediction gain average F" & vbTab & "Articles M" & vbTab & "Actual score M" & vbTab & "Predicted score M" & vbTab & "Prediction gain M" & vbTab & "Actual score average M" & vbTab & "Predicted score average M" & vbTab & "Prediction gain average M" & vbTab & "Sourcefile")

        Dim swOutHeis As StreamWriter
        ' Each optional report is opened only when its column is set, and closed below under the
        ' same test, so the writer is never touched when the column is -1.
        If iInstitutionKeyCol >= 0 Then
            swOutHeis = New StreamWriter(sSourceFolder & "\HeiDiffPredictions.txt")
            swOutHeis.WriteLine("HEI" & vbTab & "Blank" & vbTab & "Articles" & vbTab & "Actual score" & vbTab & "Predicted score" & vbTab & "Prediction gain" & vbTab & "Actual score average" & vbTab & "Predicted score average" & vbTab & "Prediction gain average" & vbTab & "File (Note: score 1 for 3, .25 for 2 and 0 for 1.)")
        End If

        Dim swOutEcrs As StreamWriter
        If iEcrCol >= 0 Then
            swOutEcrs = New StreamWriter(sSourceFolder & "\EcrDiffPredictions.txt")
            swOutEcrs.WriteLine("IsEcr" & vbTab & "Blank" & vbTab & "Articles" & vbTab & "Actual score" & vbTab & "Predicted score" & vbTab & "Prediction gain" & vbTab & "Actual score average" & vbTab & "Predicted score average" & vbTab & "Prediction gain average" & vbTab & "File (Note: score 1 for 3, .25 for 2 and 0 for 1.)")
        End If

        Dim swOutInterdisc As StreamWriter
        If iInterdisciplinaryCol >= 0 Then
            swOutInterdisc = New StreamWriter(sSourceFolder & "\InterdiscDiffPredictions.txt")
            swOutInterdisc.WriteLine("IsInterdisciplinary" & vbTab & "Blank" & vbTab & "Articles" & vbTab & "Actual score" & vbTab & "Predicted score" & vbTab & "Prediction gain" & vbTab & "Actual score average" & vbTab & "Predicted score average" & vbTab & "Prediction gain average" & vbTab & "File (Note: score 1 for 3, .25 for 2 and 0 for 1.)")
        End If

        Dim swOutAuthorContribs As StreamWriter
        If iRequiresAuthorContrib >= 0 Then
            swOutAuthorContribs = New StreamWriter(sSourceFolder & "\AuthorContribDiffPredictions.txt")
            swOutAuthorContribs.WriteLine("RequiresAuthorContributionStatement" & vbTab & "Blank" & vbTab & "Articles" & vbTab & "Actual score" & vbTab & "Predicted score" & vbTab & "Prediction gain" & vbTab & "Actual score average" & vbTab & "Predicted score average" & vbTab & "Prediction gain average" & vbTab & "File (Note: score 1 for 3, .25 for 2 and 0 for 1.)")
        End If


        ' Each file is passed once per enabled grouping, so it is read again from disk for every
        ' grouping.
        For iFileNum As Integer = 0 To UBound(sSourceFile)
            LookBusyDoingArray(iFileNum, sSourceFile, frmSearch)

            ' The paper-key comparison writes to its own file named after the source file, with
            ' Nothing as the writer.
            If iPaperKeyCol > 0 Then ScopusAiActualVsPredictedFile(sSourceFile(iFileNum), iActualScoreCol, iPredictedScoreCol, iPaperKeyCol, -1, fScoreValues, 3, s_ChopFileNameExtension(sSourceFile(iFileNum)) & "ByC.txt", Nothing)             'GroupSummary

            ' The institution comparison also passes the paper key column, while the other
            ' groupings pass -1 there.
            If iInstitutionKeyCol > 0 Then ScopusAiActualVsPredictedFile(sSourceFile(iFileNum), iActualScoreCol, iPredictedScoreCol, iInstitutionKeyCol, iPaperKeyCol, fScoreValues, 3, "", swOutHeis)    'hei
            If iEcrCol > 0 Then ScopusAiActualVsPredictedFile(sSourceFile(iFileNum), iActualScoreCol, iPredictedScoreCol, iEcrCol, -1, fScoreValues, 3, "", swOutEcrs)

            If iInterdisciplinaryCol > 0 Then ScopusAiActualVsPredictedFile(sSourceFile(iFileNum), iActualScoreCol, iPredictedScoreCol, iInterdisciplinaryCol, -1, fScoreValues, 3, "", swOutInterdisc)

            If iRequiresAuthorContrib > 0 Then
                ScopusAiActualVsPredictedFile(sSourceFile(iFileNum), iActualScoreCol, iPredictedScoreCol, iRequiresAuthorContrib, -1, fScoreValues, 3, "", swOutAuthorContribs)
                LookBusyDoingArray(iFileNum, sSourceFile, frmSearch)
            End If


            ' The gender comparison always runs and groups by the paper key column; sResultsFile
            ' is empty, so rows go to the shared gender writer.
            ScopusAiActualVsPredictedGender(sSourceFile(iFileNum), iFirstNameCol, iActualScoreCol, iPredictedScoreCol, iPaperKeyCol, -1, fScoreValues, 3, "", swOutGender)
        Next iFileNum

        swOutGender.Close()
        If iInstitutionKeyCol >= 0 Then swOutHeis.Close()
        If iEcrCol >= 0 Then swOutEcrs.Close()
        If iInterdisciplinaryCol >= 0 Then swOutInterdisc.Close()
        If iRequiresAuthorContrib >= 0 Then swOutAuthorContribs.Close()
    End Sub

    ''' <summary>
    ''' Reads one predictions file and writes, per group, female and male article counts, weighted
    ''' actual and predicted totals, gains and averages. The row goes to swOut, or to a new
    ''' sResultsFile when that name is not empty.
    ''' </summary>
    Private Sub ScopusAiActualVsPredictedGender(ByRef sPredictionsScopusFile As String, iFirstNameCol As Integer, iActualCol As Integer, iPredictedCol As Integer, iGroupCol As Integer, iGroupInfoCol As Integer, ByRef fClassWeights() As Double, iClassMax As Integer, ByRef sResultsFile As String, ByRef swOut As StreamWriter)
        '10 Page at 179
        'compares the actual and predicted scores of female and male first authors in each group

        Dim iGroupCount As Integer

        Static bReadfFirstRun As Boolean = True

        ' The group arrays start at 100000 entries and double whenever the group count reaches the
        ' current size, so the count is never limited.
        Dim iArraySize As Integer = 100000
        Dim sGroup(iArraySize) As String, sGroupInfo(iArraySize) As String, iGroupLessPtr(iArraySize) As Integer, iGroupMorePtr(iArraySize) As Integer, iArticlesM(iArraySize) As Integer, iArticlesF(iArraySize) As Integer
        Dim fActualScoreF(iArraySize) As Double, fActualScoreM(iArraySize) As Double, fPredictedScoreF(iArraySize) As Double, fPredictedScoreM(iArraySize) As Double

        Dim iFirstGender As Integer     ' 1 = female, -1 = male, 0 = unknown ('cos that column could be blank )
        Dim iActualScore As Integer, iPredictedScore As Integer
        Dim srIn As New StreamReader(sPredictionsScopusFile)
        Dim sLine As String = srIn.ReadLine
        ' The header line is skipped before any row is counted.
        If sLine IsNot Nothing Then sLine = srIn.ReadLine
        While Not sLine Is Nothing
            Dim sLineEnds() As String = Split(sLine, vbTab)
            If UBound(sLineEnds) >= iPredictedCol Then


                ' Rows must have enough fields to reach the predicted column; the gender and
                ' actual columns are read at lower indices in both layouts set above.
                iFirstGender = i_FirstScopusGender(sLineEnds(iFirstNameCol))
                iPredictedScore = Val(sLineEnds(iPredictedCol))
                iActualScore = Val(sLineEnds(iActualCol))

                ' Val's Double is narrowed to Integer under Option Strict Off. Only rows with both
                ' scores in 1 to 3 and a known gender are counted, so each score can index
                ' fClassWeights.
                If iActualScore > 0 And iPredictedScore > 0 And iActualScore <= 3 And iPredictedScore <= 3 And iFirstGender <> 0 Then

                    Dim sInst As String
                    ' With no group column, every qualifying article goes into the single group
                    ' "All".
                    If iGroupCol < 0 Then
                        sInst = "All"
                    Else
                        sInst = TextProcessing.s_ChopBeforeFirstString(sLineEnds(iGroupCol), "|")
                    End If

                    If sInst <> "" Then
                        ' The arrays grow before the lookup so that a new group added at position
                        ' iGroupCount + 1 still fits.
                        If iGroupCount = iArraySize Then
                            iArraySize = iArraySize * 2
                            ReDim Preserve sGroup(iArraySize)
                            ReDim Preserve sGroupInfo(iArraySize)
                            ReDim Preserve iGroupLessPtr(iArraySize)
                            ReDim Preserve iGroupMorePtr(iArraySize)
                            ReDim Preserve iArticlesF(iArraySize)
                            ReDim Preserve fActualScoreF(iArraySize)
                            ReDim Preserve fPredictedScoreF(iArraySize)
                            ReDim Preserve iArticlesM(iArraySize)
                            ReDim Preserve fActualScoreM(iArraySize)
                            ReDim Preserve fPredictedScoreM(iArraySize)
                        End If
                        Dim i_GroupPos As Integer, bNewAddition As Boolean = False
                        ' Returns the group's position; iGroupCount is passed by reference and
                        ' rises when a group is added.
                        i_GroupPos = Trie.i_GetTriePositionForString(sInst, sGroup, iGroupLessPtr, iGroupMorePtr, iGroupCount, bNewAddition)
                        ' Group info is stored only when the position equals the current count,
                        ' that is, for the most recently added group, and only if a group info
                        ' column is given.
                        If i_GroupPos = iGroupCount And iGroupInfoCol >= 0 Then sGroupInfo(i_GroupPos) = TextProcessing.s_ChopBeforeFirstString(sLineEnds(iGroupInfoCol), "|")

                        ' Each article adds 1 to its gender's count and the class weights of its
                        ' scores to the totals. For example, predicted 3 and actual 2 add 1.0 and
                        ' 0.25, a gain of 0.75.
                        If iFirstGender = -1 Then
                            iArticlesM(i_GroupPos) += 1
                            fPredictedScoreM(i_GroupPos) += fClassWeights(iPredictedScore)
                            fActualScoreM(i_GroupPos) += fClassWeights(iActualScore)
                        ElseIf iFirstGender = 1 Then
                            iArticlesF(i_GroupPos) += 1
                            fPredictedScoreF(i_GroupPos) += fClassWeights(iPredictedScore)
                            fActualScoreF(i_GroupPos) += fClassWeights(iActualScore)
                        End If
                    End If
                End If
            End If

            sLine = srIn.ReadLine

        End While
        srIn.Close()

        ' When a results file name is given, swOut is replaced by reference with a new writer, and
        ' it is closed at the end of this routine.
        If sResultsFile <> "" Then
            swOut = New StreamWriter(sResultsFile)
            swOut.WriteLine("Group" & vbTab & "Group info" & vbTab & "Articles F" & vbTab & "Actual score F" & vbTab & "Predicted score F" & vbTab & "Prediction gain F" & vbTab & "Actual score average F" & vbTab & "Predicted score average F" & vbTab & "Prediction gain average F" & vbTab & "Articles M" & vbTab & "Actual score M" & vbTab & "Predicted score M" & vbTab & "Prediction gain M" & vbTab & "Actual score average M" & vbTab & "Predicted score average M" & vbTab & "Prediction gain average M" & vbTab & "Sourcefile")
        End If

        For i_GroupPos As Integer = 1 To iGroupCount
            Dim fActualScoreAverageF As Double, fActualScoreAverageM As Double
            ' A group whose articles are all one gender divides by zero for the other gender,
            ' which in Double arithmetic gives NaN instead of an exception.
            fActualScoreAverageF = fActualScoreF(i_GroupPos) / iArticlesF(i_GroupPos)
            Dim fPredictedScoreAverageF As Double
            fPredictedScoreAverageF = fPredictedScoreF(i_GroupPos) / iArticlesF(i_GroupPos)
            Dim fPredGainAverageF As Double = fPredictedScoreAverageF - fActualScoreAverageF

            fActualScoreAverageM = fActualScoreM(i_GroupPos) / iArticlesM(i_GroupPos)
            Dim fPredictedScoreAverageM As Double
            fPredictedScoreAverageM = fPredictedScoreM(i_GroupPos) / iArticlesM(i_GroupPos)
            Dim fPredGainAverageM As Double = fPredictedScoreAverageM - fActualScoreAverageM

            ' Totals, total gain and averages are written with six decimals, followed by the full
            ' path of the source file.
            swOut.WriteLine(sGroup(i_GroupPos) & vbTab & sGroupInfo(i_GroupPos) & vbTab & CStr(iArticlesF(i_GroupPos)) & vbTab & Format(fActualScoreF(i_GroupPos), "0.000000") & vbTab & Format(fPredictedScoreF(i_GroupPos), "0.000000") & vbTab & Format(fPredictedScoreF(i_GroupPos) - fActualScoreF(i_GroupPos), "0.000000") & vbTab & Format(fActualScoreAverageF, "0.000000") & vbTab & Format(fPredictedScoreAverageF, "0.000000") & vbTab & Format(fPredGainAverageF, "0.000000") & vbTab & CStr(iArticlesM(i_GroupPos)) & vbTab & Format(fActualScoreM(i_GroupPos), "0.000000") & vbTab & Format(fPredictedScoreM(i_GroupPos), "0.000000") & vbTab & Format(fPredictedScoreM(i_GroupPos) - fActualScoreM(i_GroupPos), "0.000000") & vbTab & Format(fActualScoreAverageM, "0.000000") & vbTab & Format(fPredictedScoreAverageM, "0.000000") & vbTab & Format(fPredGainAverageM, "0.000000") & vbTab & sPredictionsScopusFile)

        Next i_GroupPos


        If sResultsFile <> "" Then swOut.Close()
    End Sub

    ''' <summary>
    ''' Only the character right after the first "[" decides the result, and the match is
    ''' case-sensitive. For example, "Lee[F|Ann]" gives 1, while a lowercase letter there gives 0.
    ''' </summary>
    Function i_FirstScopusGender(ByRef sFirstNameColContents As String) As Integer
        'Gender is in the format :"surname[male|name, name|email]"
        'function chops to the gender.
        'Returns 0 for blank or unknown, -1 for M and 1 for F
        'the name could have a bracket in it - damn

        If sFirstNameColContents Is Nothing OrElse sFirstNameColContents.Length < 3 Then Return 0

        'Get the first "[" bracket which should be followed by "M" or "F|" and return 0 if this is not the case
        Dim iSquareBrackStartPos As Integer = sFirstNameColContents.IndexOf("[")
        ' A missing "[" or one that is the last character gives 0, so the Substring call below
        ' always has one character to read.
        If iSquareBrackStartPos < 0 OrElse iSquareBrackStartPos > sFirstNameColContents.Length - 2 Then Return 0
        Dim iFirstNamesCommaPos As Integer = sFirstNameColContents.IndexOf("|")
        ' A "|" before the first "[" means that bracket comes after a "|" and is not read as a
        ' gender tag, so 0 is returned; a "|" at position 0 does not trigger this.
        If iFirstNamesCommaPos > 0 AndAlso iFirstNamesCommaPos < iSquareBrackStartPos Then Return 0
        Select Case sFirstNameColContents.Substring(iSquareBrackStartPos + 1, 1)
            Case "M" : Return -1
            Case "F" : Return 1
            Case Else : Return 0
        End Select

    End Function

End Module
