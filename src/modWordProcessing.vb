Option Strict Off
Option Explicit On

''' <summary>
''' Word processing for the text analyses: the Porter (1980) stemmer.
''' </summary>
Partial Module modWordProcessing

    ' The word being stemmed: its letters in cB(0 To iK); iJ marks the end of the stem that a
    ' suffix test leaves.
    Private cB() As Char
    Private iK As Integer
    Private iJ As Integer

    ''' <summary>
    ''' Replaces a lower-case word by its stem, by the steps of Porter's suffix-stripping algorithm:
    ''' "connections" and "connected" both become "connect", "generalization" becomes "gener".
    ''' Words of one or two letters, and words holding anything but a to z, are left as they are.
    ''' </summary>
    Public Sub PorterAlgorithm(ByRef sWord As String)
        If sWord Is Nothing OrElse sWord.Length <= 2 Then Exit Sub
        For Each c As Char In sWord
            If c < "a"c OrElse c > "z"c Then Exit Sub
        Next
        ReDim cB(sWord.Length + 1)
        sWord.CopyTo(0, cB, 0, sWord.Length)
        iK = sWord.Length - 1
        PorterStep1ab()
        If iK > 0 Then
            PorterStep1c()
            PorterStep2()
            PorterStep3()
            PorterStep4()
            PorterStep5()
        End If
        sWord = New String(cB, 0, iK + 1)
    End Sub

    ' True when cB(i) is a consonant: not a, e, i, o or u, and y only after a vowel or at the start.
    Private Function b_PorterConsonant(ByVal i As Integer) As Boolean
        Select Case cB(i)
            Case "a"c, "e"c, "i"c, "o"c, "u"c
                Return False
            Case "y"c
                If i = 0 Then Return True
                Return Not b_PorterConsonant(i - 1)
            Case Else
                Return True
        End Select
    End Function

    ' The number of vowel-consonant sequences in the stem cB(0 To iJ).
    Private Function i_PorterMeasure() As Integer
        Dim n As Integer = 0
        Dim i As Integer = 0
        Do
            If i > iJ Then Return n
            If Not b_PorterConsonant(i) Then Exit Do
            i += 1
        Loop
        i += 1
        Do
            Do
                If i > iJ Then Return n
                If b_PorterConsonant(i) Then Exit Do
                i += 1
            Loop
            i += 1
            n += 1
            Do
                If i > iJ Then Return n
                If Not b_PorterConsonant(i) Then Exit Do
                i += 1
            Loop
            i += 1
        Loop
    End Function

    Private Function b_PorterVowelInStem() As Boolean
        For i As Integer = 0 To iJ
            If Not b_PorterConsonant(i) Then Return True
        Next i
        Return False
    End Function

    ' True when cB(i - 1) and cB(i) are the same consonant.
    Private Function b_PorterDoubleConsonant(ByVal i As Integer) As Boolean
        If i < 1 Then Return False
        If cB(i) <> cB(i - 1) Then Return False
        Return b_PorterConsonant(i)
    End Function

    ' True when cB(i - 2), cB(i - 1), cB(i) are consonant-vowel-consonant and the last is not w, x
    ' or y, as in "hop" (then "hoping" gives "hope").
    Private Function b_PorterCvc(ByVal i As Integer) As Boolean
        If i < 2 OrElse Not b_PorterConsonant(i) OrElse b_PorterConsonant(i - 1) OrElse Not b_PorterConsonant(i - 2) Then Return False
        Select Case cB(i)
            Case "w"c, "x"c, "y"c
                Return False
        End Select
        Return True
    End Function

    ' True when the word ends with sSuffix; iJ is then the end of the stem before it.
    Private Function b_PorterEnds(ByVal sSuffix As String) As Boolean
        Dim iLength As Integer = sSuffix.Length
        If iLength > iK + 1 Then Return False
        For i As Integer = 0 To iLength - 1
            If cB(iK - iLength + 1 + i) <> sSuffix.Chars(i) Then Return False
        Next i
        iJ = iK - iLength
        Return True
    End Function

    ' Puts sEnding after the stem cB(0 To iJ).
    Private Sub PorterSetTo(ByVal sEnding As String)
        For i As Integer = 0 To sEnding.Length - 1
            cB(iJ + 1 + i) = sEnding.Chars(i)
        Next i
        iK = iJ + sEnding.Length
    End Sub

    Private Sub PorterReplaceIfMeasured(ByVal sEnding As String)
        If i_PorterMeasure() > 0 Then PorterSetTo(sEnding)
    End Sub

    ' Plurals and -ed or -ing: caresses -> caress, ponies -> poni, agreed -> agree, hopping -> hop.
    Private Sub PorterStep1ab()
        If cB(iK) = "s"c Then
            If b_PorterEnds("sses") Then
                iK -= 2
            ElseIf b_PorterEnds("ies") Then
                PorterSetTo("i")
            ElseIf cB(iK - 1) <> "s"c Then
                iK -= 1
            End If
        End If
        If b_PorterEnds("eed") Then
            If i_PorterMeasure() > 0 Then iK -= 1
        ElseIf (b_PorterEnds("ed") OrElse b_PorterEnds("ing")) AndAlso b_PorterVowelInStem() Then
            iK = iJ
            If b_PorterEnds("at") Then
                PorterSetTo("ate")
            ElseIf b_PorterEnds("bl") Then
                PorterSetTo("ble")
            ElseIf b_PorterEnds("iz") Then
                PorterSetTo("ize")
            ElseIf b_PorterDoubleConsonant(iK) Then
                iK -= 1
                Select Case cB(iK)
                    Case "l"c, "s"c, "z"c
                        iK += 1
                End Select
            Else
                iJ = iK
                If i_PorterMeasure() = 1 AndAlso b_PorterCvc(iK) Then PorterSetTo("e")
            End If
        End If
    End Sub

    ' A final y after a vowel in the stem becomes i: happy -> happi.
    Private Sub PorterStep1c()
        If b_PorterEnds("y") AndAlso b_PorterVowelInStem() Then cB(iK) = "i"c
    End Sub

    ' Double suffixes to single ones: relational -> relate, hopefulness -> hopeful.
    Private Sub PorterStep2()
        Dim sPairs() As String = {"ational", "ate", "tional", "tion", "enci", "ence", "anci", "ance", "izer", "ize",
                                  "bli", "ble", "alli", "al", "entli", "ent", "eli", "e", "ousli", "ous",
                                  "ization", "ize", "ation", "ate", "ator", "ate", "alism", "al", "iveness", "ive",
                                  "fulness", "ful", "ousness", "ous", "aliti", "al", "iviti", "ive", "biliti", "ble",
                                  "logi", "log"}
        PorterReplaceFirstEnding(sPairs)
    End Sub

    ' -ic-, -full, -ness and the like: triplicate -> triplic, goodness -> good.
    Private Sub PorterStep3()
        Dim sPairs() As String = {"icate", "ic", "ative", "", "alize", "al", "iciti", "ic", "ical", "ic",
                                  "ful", "", "ness", ""}
        PorterReplaceFirstEnding(sPairs)
    End Sub

    ' The first ending of the list that the word has is replaced, when the stem before it has a
    ' measure above 0.
    Private Sub PorterReplaceFirstEnding(ByRef sPairs() As String)
        If iK < 1 Then Exit Sub
        For i As Integer = 0 To UBound(sPairs) Step 2
            If b_PorterEnds(sPairs(i)) Then
                PorterReplaceIfMeasured(sPairs(i + 1))
                Exit Sub
            End If
        Next i
    End Sub

    ' Removes -ant, -ence and the like where the stem has a measure above 1: revival -> reviv.
    Private Sub PorterStep4()
        If iK < 1 Then Exit Sub
        Dim sEndings() As String = {"al", "ance", "ence", "er", "ic", "able", "ible", "ant", "ement", "ment",
                                    "ent", "ion", "ou", "ism", "ate", "iti", "ous", "ive", "ize"}
        For Each sEnding As String In sEndings
            If b_PorterEnds(sEnding) Then
                ' -ion goes only after s or t: adoption -> adopt, but not onion.
                If sEnding = "ion" AndAlso Not (iJ >= 0 AndAlso (cB(iJ) = "s"c OrElse cB(iJ) = "t"c)) Then Continue For
                If i_PorterMeasure() > 1 Then iK = iJ
                Exit Sub
            End If
        Next
    End Sub

    ' Removes a final -e and makes a final -ll single where the stem is long enough: probate ->
    ' probat, controll -> control.
    Private Sub PorterStep5()
        iJ = iK
        If cB(iK) = "e"c Then
            Dim iMeasure As Integer = i_PorterMeasure()
            If iMeasure > 1 OrElse (iMeasure = 1 AndAlso Not b_PorterCvc(iK - 1)) Then iK -= 1
        End If
        If cB(iK) = "l"c AndAlso b_PorterDoubleConsonant(iK) AndAlso i_PorterMeasure() > 1 Then iK -= 1
    End Sub

End Module
