Option Strict Off
Option Explicit On

Partial Module TextProcessing
    ''' <summary>
    ''' Counts the distinct values of a zero-indexed array, ignoring empty entries.
    ''' </summary>
    Function i_CountUniqueNonEmptyValuesInZeroIndexedArray(ByRef sArray() As String) As Integer
        Dim oSeen As New System.Collections.Generic.HashSet(Of String)
        For Each sValue As String In sArray
            If sValue <> "" Then oSeen.Add(sValue)
        Next
        Return oSeen.Count
    End Function

    ''' <summary>
    ''' Cleans one line of a PeerRead paper text: control characters and tabs become spaces,
    ''' runs of spaces become one, and the ends are trimmed.
    ''' </summary>
    Sub CleanTextOfUnwantedCharactersPeerRead(ByRef sText As String)
        Dim sb As New System.Text.StringBuilder(sText.Length)
        For Each c As Char In sText
            If Char.IsControl(c) Then c = " "c
            If c = " "c AndAlso sb.Length > 0 AndAlso sb(sb.Length - 1) = " "c Then Continue For
            sb.Append(c)
        Next
        sText = sb.ToString.Trim
    End Sub

    ''' <summary>
    ''' Adds a space after each full stop that runs straight into a letter ("end.Next" becomes
    ''' "end. Next"). A full stop before a digit (3.5) and words that are URLs or email addresses
    ''' are left as they are.
    ''' </summary>
    Sub AddSpaceAfterFullStopUnlessNumberOrURL(ByRef sText As String)
        Dim sWords() As String = sText.Split(" "c)
        For i As Integer = 0 To sWords.Length - 1
            Dim sLower As String = sWords(i).ToLower
            If sLower.Contains("://") OrElse sLower.StartsWith("www.") OrElse sLower.Contains("@") Then Continue For
            Dim j As Integer = sWords(i).IndexOf(".")
            While j >= 0 AndAlso j < sWords(i).Length - 1
                If Char.IsLetter(sWords(i)(j + 1)) Then sWords(i) = sWords(i).Insert(j + 1, " ")
                j = sWords(i).IndexOf(".", j + 1)
            End While
        Next i
        sText = String.Join(" ", sWords)
    End Sub
End Module
