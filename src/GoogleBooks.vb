Option Strict Off
Option Explicit On

''' <summary>
''' Google Books and Gale book lists: cleaning book titles before they go into queries or names.
''' </summary>
Partial Module GoogleBooks

    ''' <summary>
    ''' Removes the punctuation that would break a quoted title query (quotes, colons, brackets and
    ''' the like), keeping words, hyphens, apostrophes and "|", and leaves single spaces between
    ''' the words: "The Art of War: A "New" Translation" becomes "The Art of War A New Translation".
    ''' </summary>
    Public Sub RemoveUnwantedCharactersFromBookTitle(ByRef sTitle As String)
        If sTitle Is Nothing Then Exit Sub
        Dim sb As New System.Text.StringBuilder(sTitle.Length)
        For Each c As Char In sTitle
            If """:;,.?!()[]{}<>/\&+*=_~#".IndexOf(c) >= 0 OrElse Char.IsControl(c) Then
                sb.Append(" "c)
            Else
                sb.Append(c)
            End If
        Next
        sTitle = s_SingleSpacedText(sb.ToString)
    End Sub

    ''' <summary>
    ''' Keeps only letters, digits, hyphens and apostrophes, with single spaces between the words,
    ''' so that a Gale book title can be matched, queried or used in a file name.
    ''' </summary>
    Public Sub CleanTextOfUnwantedCharactersGaleBooks(ByRef sText As String)
        If sText Is Nothing Then Exit Sub
        Dim sb As New System.Text.StringBuilder(sText.Length)
        For Each c As Char In sText
            If Char.IsLetterOrDigit(c) OrElse c = "-"c OrElse c = "'"c Then
                sb.Append(c)
            Else
                sb.Append(" "c)
            End If
        Next
        sText = s_SingleSpacedText(sb.ToString)
    End Sub

    Private Function s_SingleSpacedText(ByVal sText As String) As String
        Do While sText.IndexOf("  ") >= 0
            sText = sText.Replace("  ", " ")
        Loop
        Return sText.Trim
    End Function

End Module
