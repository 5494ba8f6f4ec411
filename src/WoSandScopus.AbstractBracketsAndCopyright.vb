Option Strict On

Imports PelneRel.CommonFunctions

Partial Module WoSandScopus

    ''' <summary>
    ''' Works in two passes. The first walks forward from Pos, removing citation-like brackets. The
    ''' second repeatedly removes the first (Fig span it finds. Any exception inside a removal is
    ''' swallowed, so that bracket stays in the text.
    ''' </summary>
    Public Sub CleanRoundBracketsFromAbstract(ByRef sAbstract As String)
        '-> remove ( ... ) that likely contain publication years
        '-> remove any brackets that start with the phrase (Fig, as these are likely references to figures in the main text

        Dim Pos As Integer = 0
        Dim BracketPos1 As Integer
        Dim BracketPos2 As Integer
        Dim L0 As Integer

        Do
            L0 = sAbstract.Length

            BracketPos1 = sAbstract.IndexOf("(", Pos)
            If BracketPos1 < 0 Then Exit Do
            BracketPos2 = i_MatchingEndBracketFind(sAbstract, "(", ")", BracketPos1)
            ' An unmatched opening bracket ends the first pass, so brackets after it are never
            ' examined.
            If BracketPos2 < 0 Then Exit Do

            ' The test is a plain substring search from the opening bracket: 20 is tried first,
            ' then 19 if 20 is missing or lies past the closing bracket. So (Smith 2001) and
            ' (1998) are cut, and so is any bracket holding those digits, such as (n = 120).
            Dim YearPos As Integer = sAbstract.IndexOf("20", BracketPos1)
            If YearPos < 0 OrElse YearPos > BracketPos2 Then YearPos = sAbstract.IndexOf("19", BracketPos1)

            If YearPos > 0 AndAlso YearPos < BracketPos2 Then 'remove from string
                Try
                    If CInt(BracketPos2 > sAbstract.Length) = 3 Then
                        sAbstract = sAbstract.Substring(0, BracketPos1 - 1).Trim
                    End If
                    ' An opening bracket at index 0 or 1 drops everything before it along with the
                    ' bracket. Otherwise the text before and after the span is joined with the
                    ' spaces at the join trimmed.
                    If BracketPos1 < 2 Then
                        sAbstract = sAbstract.Substring(BracketPos2 + 1).Trim
                    Else
                        sAbstract = sAbstract.Substring(0, BracketPos1).TrimEnd + sAbstract.Substring(BracketPos2 + 1).Trim
                    End If
                Catch ex As Exception

                End Try
            Else
                ' A kept bracket is skipped whole, so brackets nested inside it are not tested on
                ' their own. After a removal Pos is not moved, because the removed text is gone.
                Pos = BracketPos2
            End If

            Pos += 1
            ' The pass stops when five or fewer characters remain from Pos, e.g. at Pos 95 in a
            ' 100-character text, so a bracket in the last few characters is not tested.
            If Pos >= sAbstract.Length - 5 Then Exit Do

        Loop

        ' Each iteration removes at most one (Fig span. The loop ends when an iteration fails to
        ' shorten the text, which also stops it if a removal throws.
        Do
            L0 = sAbstract.Length

            ' The search is case-sensitive on the literal (Fig, so (Figure matches but (fig does
            ' not. The end is the first ) found from three characters on, with no depth counting.
            BracketPos1 = sAbstract.IndexOf("(Fig")
            If BracketPos1 < 0 Then Return
            BracketPos2 = sAbstract.IndexOf(")", BracketPos1 + 3)
            If BracketPos2 < 0 Then Return

            Try
                If CInt(BracketPos2 > sAbstract.Length) = 3 Then
                    sAbstract = sAbstract.Substring(0, BracketPos1 - 1).Trim
                End If
                If BracketPos1 < 2 Then
                    sAbstract = sAbstract.Substring(BracketPos2 + 1).Trim
                Else
                    sAbstract = sAbstract.Substring(0, BracketPos1).TrimEnd + sAbstract.Substring(BracketPos2 + 1).Trim
                End If
            Catch ex As Exception

            End Try

        Loop Until sAbstract.Length >= L0

    End Sub

    ''' <summary>
    ''' Returns the index of the bracket closing the one at iFirstStartBracket, or -1. If no other
    ''' opening bracket comes before the first closing one, that closing one is returned at once;
    ''' otherwise depth is counted character by character. Example: in "a (b (c) d) e" from index 2,
    ''' the first ) is at 7 but a ( sits at 5, so depth goes to 2 at 5, 1 at 7 and 0 at 10,
    ''' returning 10. The scan compares single characters, so only one-character brackets can match
    ''' there.
    ''' </summary>
    Public Function i_MatchingEndBracketFind(ByRef sText As String, ByRef sStartBracket As String, ByRef sEndBracket As String, ByVal iFirstStartBracket As Integer) As Integer

        Dim endBracketPos As Integer = sText.IndexOf(sEndBracket, iFirstStartBracket)
        If endBracketPos < 0 Then Return -1
        Dim NextBracketPos As Integer = sText.IndexOf(sStartBracket, iFirstStartBracket + 1)
        If NextBracketPos < 0 OrElse NextBracketPos > endBracketPos Then Return endBracketPos

        Dim i As Integer
        Dim Depth As Integer = 1
        For i = iFirstStartBracket + 1 To sText.Length - 1
            Select Case sText.Substring(i, 1)

                Case sStartBracket
                    Depth += 1

                Case sEndBracket
                    Depth -= 1
                    If Depth = 0 Then Return i

            End Select

        Next
        Return -1
    End Function

    ''' <summary>
    ''' Starts at the first sStartBracket found from iSearchStart, with depth 1. The character after
    ''' sEscapeChar is not treated as a bracket. While any sStartBracket2 is open, the primary
    ''' brackets are ignored.
    ''' </summary>
    Function i_MatchingEndBracketFindCarefully(ByRef sText As String, ByVal iSearchStart As Integer, ByRef sStartBracket As String, ByRef sEndBracket As String, ByRef sStartBracket2 As String, ByRef sEndBracket2 As String, ByRef sEscapeChar As String) As Integer
        'ENHANCED: to cope with <TAG>s found within <script> code...

        Dim BracketPos As Integer = sText.IndexOf(sStartBracket, iSearchStart)
        If BracketPos < 0 Then Return -1

        Dim Pos As Integer = BracketPos + 1
        Dim TestChar As String
        Dim Quoted As Boolean
        Dim Depth As Integer = 1
        Dim Depth2 As Integer

        Do While Pos < sText.Length
            TestChar = sText.Substring(Pos, 1)
            If Quoted = False Then
                Select Case TestChar
                    Case sStartBracket
                        If Depth2 = 0 Then Depth += 1
                    Case sEndBracket
                        If Depth2 = 0 Then
                            Depth -= 1
                            If Depth <= 0 Then Return Pos
                        End If
                    Case sStartBracket2
                        Depth2 += 1
                    Case sEndBracket2
                        Depth2 -= 1
                        ' Flooring at zero means a stray closing second bracket cannot leave
                        ' Depth2 nonzero and so disable primary matching.
                        If Depth2 < 0 Then Depth2 = 0
                End Select

            End If
            ' Quoted is set from the current character even when that character was itself
            ' escaped. So with escape e, in "ee(" the ( is still treated as escaped.
            If TestChar = sEscapeChar Then Quoted = True Else Quoted = False

            Pos += 1
        Loop
        Return -1

    End Function

    ''' <summary>
    ''' Works the same way with a single bracket pair: depth starts at 1 at the first sStartBracket
    ''' from iSearchStart, escaped characters are skipped, and the result is -1 if the text ends
    ''' first.
    ''' </summary>
    Function i_MatchingEndBracketFindCarefully(ByRef sText As String, ByVal iSearchStart As Integer, ByRef sStartBracket As String, ByRef sEndBracket As String, ByRef sEscapeChar As String) As Integer

        Dim BracketPos As Integer = sText.IndexOf(sStartBracket, iSearchStart)
        If BracketPos < 0 Then Return -1

        Dim Pos As Integer = BracketPos + 1
        Dim TestChar As String
        Dim Quoted As Boolean
        Dim Depth As Integer = 1


        Do While Pos < sText.Length
            TestChar = sText.Substring(Pos, 1)
            If Quoted = False Then
                Select Case TestChar
                    Case sStartBracket
                        Depth += 1
                    Case sEndBracket
                        Depth -= 1
                        If Depth <= 0 Then Return Pos
                End Select
            End If
            If TestChar = sEscapeChar Then Quoted = True Else Quoted = False

            Pos += 1
        Loop
        Return -1

    End Function

    Function i_MatchingEndBracketFindCarefully_Unfinished(ByRef sText As String, ByVal iSearchStart As Integer, ByRef sStartBracket As String, ByRef sEndBracket As String, ByRef sStartBracket2 As String, ByRef sEndBracket2 As String, ByRef sEscapeChar As String) As Integer

        Dim StartPos As Integer = sText.IndexOf(sStartBracket, iSearchStart)
        If StartPos < 0 Then Return -1

        Dim s_i As Integer = StartPos + 1
        Dim Depth As Integer = 1

        While StartPos < sText.Length

            Dim t1 As Integer = sText.IndexOf(sStartBracket, s_i)
            Do While t1 >= 0 AndAlso sText.Substring(t1 - 1, 1) = sEscapeChar AndAlso t1 + 1 <> sText.Length
                t1 = sText.IndexOf(sStartBracket, t1 + 1)
            Loop

            Dim t2 As Integer = sText.IndexOf(sEndBracket, s_i)
            Do While t2 >= 0 AndAlso sText.Substring(t2 - 1, 1) = sEscapeChar AndAlso t2 + 1 <> sText.Length
                t2 = sText.IndexOf(sEndBracket, t2 + 1)
            Loop

            Dim t3 As Integer = sText.IndexOf(sStartBracket2, s_i)
            Do While t3 >= 0 AndAlso sText.Substring(t3 - 1, 1) = sEscapeChar AndAlso t3 + 1 <> sText.Length
                t3 = sText.IndexOf(sStartBracket2, t3 + 1)
            Loop

            Dim t4 As Integer = sText.IndexOf(sEndBracket2, s_i)
            Do While t4 >= 0 AndAlso sText.Substring(t4 - 1, 1) = sEscapeChar AndAlso t4 + 1 <> sText.Length
                t4 = sText.IndexOf(sEndBracket2, t4 + 1)
            Loop

        End While

        Return 0

    End Function

    ''' <summary>
    ''' Runs the quick remover. While checking is on, it shows before and after text when an
    ''' abstract over 300 characters loses more than half its length, unless it mentions Royal
    ''' Botanic Gardens. Example: 400 characters cut to 150 is below 200 and prompts.
    ''' </summary>
    Sub RemoveAbstractCopyrightStatement(ByRef sAbstract As String)

        ' Static, so answering No turns prompting off for every later call in the run.
        Static AskToCheck As Boolean = True
        Dim OldAbstract As String = Nothing

        If AskToCheck Then OldAbstract = sAbstract

        RemoveAbstractCopyrightStatement_Quick(sAbstract)

        ' This exit must come before the length test, since OldAbstract is only captured while
        ' checking is on.
        If AskToCheck = False Then Exit Sub

        If OldAbstract.Length > 300 Then
            If sAbstract.Length < OldAbstract.Length / 2.0 Then
                If OldAbstract.IndexOf("Royal Botanic Gardens") < 0 Then
                    Select Case MsgBox("Big copyright removal change!" & vbNewLine & vbNewLine & OldAbstract & vbNewLine & vbNewLine & sAbstract, MsgBoxStyle.YesNoCancel, "Show message again? [cancel to quit]")
                        Case MsgBoxResult.Yes
                            ' Yes reruns the removal on the saved copy only. sAbstract keeps the
                            ' already cleaned text, and prompting continues.
                            RemoveAbstractCopyrightStatement_Quick(OldAbstract)

                        Case MsgBoxResult.No
                            AskToCheck = False

                        ' Cancel ends the whole program at once.
                        Case MsgBoxResult.Cancel
                            End

                    End Select
                End If
            End If
        End If
    End Sub

    Sub RemoveAbstractCopyrightStatement_Quick(ByRef sAbstract As String)

        If sAbstract.IndexOf("Copyright ©") > 0 Then sAbstract = sAbstract.Replace("Copyright ©", "©")
        If sAbstract.IndexOf("Copyrighr ©") > 0 Then sAbstract = sAbstract.Replace("Copyrighr ©", "©")
        If sAbstract.IndexOf("Copyright©") > 0 Then sAbstract = sAbstract.Replace("Copyright©", "©")
        If sAbstract.IndexOf("This journal is ©") > 0 Then sAbstract = sAbstract.Replace("This journal is ©", "©")

        RemoveAbstractNonEnglishHalf(sAbstract)
        RemoveCopyrightFromNonPublisherTerms(sAbstract)
        RemovePsycInfoCopyright(sAbstract)

        If b_RemoveCopyrightStatementWithC(sAbstract) = False Then
            b_RemoveCopyrightStatementWithOutC(sAbstract)
        Else
            b_RemoveCopyrightStatementWithC(sAbstract)
        End If

        b_RemovePublisherStatement(sAbstract)
        RemoveMiscTexts(sAbstract)
        If sAbstract.IndexOf("All rights Received. ") >= 0 Then sAbstract = sAbstract.Replace("All rights Received. ", " ")
        AbstractExtraSpacesTrim(sAbstract)

    End Sub

    Private Sub RemoveAbstractNonEnglishHalf(ByRef sAbstract As String)

        ' Keeps only the text before the marker, and only when the marker lies at or past one
        ' third of the length. Example: a 900-character abstract with Resumo: at 450 (past 300)
        ' keeps its first 450 characters. This cut also requires the Kew text and then skips the
        ' second check.
        Dim UnderPos As Integer = sAbstract.IndexOf("Resumo: ")
        If UnderPos > 0 Then
            If UnderPos >= sAbstract.Length / 3.0 Then
                If sAbstract.IndexOf("Royal Botanic Gardens, Kew") >= 0 Then
                    sAbstract = sAbstract.Substring(0, UnderPos)
                    Exit Sub
                End If
            End If
        End If

        ' The same one-third rule applies to this notice, which needs no other marker.
        UnderPos = sAbstract.IndexOf("(© 2009 WILEY-VCH Verlag GmbH")
        If UnderPos > 0 Then
            If UnderPos >= sAbstract.Length / 3.0 Then
                sAbstract = sAbstract.Substring(0, UnderPos)
            End If
        End If

    End Sub

    Private Sub RemoveCopyrightFromNonPublisherTerms(ByRef sAbstract As String)

        'because these mess up other copyright matching that catches the last ©
        '... Copyright protected, unregistered trademarks in this abstract: Biolure©... Patents(s);RPM©...

        If sAbstract.IndexOf("(Wiley Registry MSMS, John Wiley and Sons, Hoboken, NJ, USA)") >= 0 Then sAbstract = sAbstract.Replace("(Wiley Registry MSMS, John Wiley and Sons, Hoboken, NJ, USA)", "")

        ' The Wiley Registry phrase above is removed even without a ©. Every later replacement
        ' needs a ©, so the sub exits early when none exists.
        Dim CopyrightPos As Integer = sAbstract.IndexOf("©")
        If CopyrightPos < 0 Then Exit Sub

        ' Each replacement takes the © off a product name or a known non-notice spot while keeping
        ' the surrounding words.
        If sAbstract.IndexOf("Biolure©") >= 0 Then sAbstract = sAbstract.Replace("Biolure©", "Biolure")
        If sAbstract.IndexOf("RPM©") >= 0 Then sAbstract = sAbstract.Replace("RPM©", "RPM")
        If sAbstract.IndexOf("HOBO©") >= 0 Then sAbstract = sAbstract.Replace("HOBO©", "HOBO")
        If sAbstract.IndexOf("HYPROP©") >= 0 Then sAbstract = sAbstract.Replace("HYPROP©", "HYPROP")
        If sAbstract.IndexOf("Profile©") >= 0 Then sAbstract = sAbstract.Replace("Profile©", "Profile")
        If sAbstract.IndexOf("©When") >= 0 Then sAbstract = sAbstract.Replace("©When", "When")
        If sAbstract.IndexOf("ADCRISP©") >= 0 Then sAbstract = sAbstract.Replace("ADCRISP©", "ADCRISP")
        If sAbstract.IndexOf("Promoter©") >= 0 Then sAbstract = sAbstract.Replace("Promoter©", "Promoter")
        If sAbstract.IndexOf("Triton©") >= 0 Then sAbstract = sAbstract.Replace("Triton©", "Triton")
        If sAbstract.IndexOf("EnSite©") >= 0 Then sAbstract = sAbstract.Replace("EnSite©", "EnSite")
        If sAbstract.IndexOf("SINPE©") >= 0 Then sAbstract = sAbstract.Replace("SINPE©", "SINPE")
        If sAbstract.IndexOf("© Airborne Doppler radar") >= 0 Then sAbstract = sAbstract.Replace("© Airborne Doppler radar", "Airborne Doppler radar")
        If sAbstract.IndexOf("0.002).© The") >= 0 Then sAbstract = sAbstract.Replace("0.002).© The", "0.002). The")
        If sAbstract.IndexOf("Excel ©") >= 0 Then sAbstract = sAbstract.Replace("Excel ©", "Excel ")
        If sAbstract.IndexOf("Hebei Province. © The") >= 0 Then sAbstract = sAbstract.Replace("Hebei Province. © The", "Hebei Province. The")
        If sAbstract.IndexOf("6âŒ©112̄0âŒ") >= 0 Then sAbstract = sAbstract.Replace("6âŒ©112̄0âŒ", "")
        If sAbstract.IndexOf("(©2005 SurveyMonkey.com)") >= 0 Then sAbstract = sAbstract.Replace("(©2005 SurveyMonkey.com)", "")
        If sAbstract.IndexOf("(©2005 SurveyMonkey.com)") >= 0 Then sAbstract = sAbstract.Replace("(©2005 SurveyMonkey.com)", "")
        If sAbstract.IndexOf("1.16.2©") >= 0 Then sAbstract = sAbstract.Replace("1.16.2©", "1.16.2")

    End Sub

    Private Sub AbstractExtraSpacesTrim(ByRef sAbstract As String)

        'to clean up what's left...

        If sAbstract.IndexOf(".") = 0 Then sAbstract = sAbstract.TrimStart("."c)
        ' Leading dots go first, so a space they leave is caught by this trim, which also clears
        ' trailing spaces. The loop repeats because Replace works on non-overlapping pairs: three
        ' spaces become two on one pass and one on the next.
        If sAbstract.IndexOf(" ") = 0 Then sAbstract = sAbstract.Trim(" "c)
        Do While sAbstract.IndexOf("  ") >= 0
            sAbstract = sAbstract.Replace("  ", " ")
        Loop

    End Sub

    Private Sub RemovePsycInfoCopyright(ByRef sAbstract As String)

        ' The last occurrence of each marker is taken, tried in this order.
        Dim CopyPos As Integer = sAbstract.LastIndexOf("(PsycINFO")
        If CopyPos < 0 Then CopyPos = sAbstract.LastIndexOf(" PsycINFO Database")
        If CopyPos < 0 Then CopyPos = sAbstract.LastIndexOf("(PsycINFO Database")
        ' Cuts only if the marker is past half the length, or anywhere after index 0 in abstracts
        ' under 100 characters. Example: a marker at 750 in 800 characters keeps the first 750.
        If CopyPos > 0 AndAlso (CopyPos > sAbstract.Length / 2.0 OrElse sAbstract.Length < 100) Then
            ' Spaces before the marker are dropped too, so "end. (PsycINFO" leaves "end.".
            sAbstract = sAbstract.Substring(0, CopyPos).TrimEnd
        End If

    End Sub

End Module
