Public Class frmWideInputBox

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        Me.Close()    ' Just leave at the present value
    End Sub

    Private Sub SetAndClose(ByVal fValue As Double)
        ' The caller reads the result from txtInput after the dialog closes. For example, -1 is
        ' stored as "-1.000" and 3 as "3.000".
        Me.txtInput.Text = Format$(fValue, "0.000")
        ' Pending messages are handled so that the new value is painted before the form closes.
        Application.DoEvents()
        Me.Close()
    End Sub

    ''' <summary>
    ''' Both arguments are ByRef, so the caller's string comes back with the padding and line breaks
    ''' added.
    ''' </summary>
    Public Sub LoadTextWithBoldTerms(ByRef sTextToAdd As String, ByRef sBoldWordList() As String)
        'NOTE: This makes fixes to a ChatGPT OpenAI response in JSON format that will make the reply easier to read in the form

        Dim bFoundBoldTerm As Boolean
        Dim x As Integer

        'Put blank lines before each reply separator so that the replies are separated
        Dim sTextDivider As String

        sTextDivider = """, ""refusal"": null}"       'Standard separator as defined by new ChatGPT response
        ' Blank lines go before each reply divider so that separate replies show as separate
        ' paragraphs.
        If sTextToAdd.IndexOf(sTextDivider) > 0 Then sTextToAdd = sTextToAdd.Replace(sTextDivider, vbNewLine & vbNewLine & sTextDivider)
        ' JSON keeps line breaks as the two characters backslash and n, so these become real line
        ' breaks.
        If sTextToAdd.IndexOf("\n") >= 0 Then sTextToAdd = sTextToAdd.Replace("\n", vbNewLine)


        rtbMessage.Clear()

        'Split sText into individual words
        Dim words As String() = sTextToAdd.Split(" "c)

        ' One bold and one regular font for all words; the text box goes on drawing with them, so they are not disposed here
        Dim fntBold As New Font(rtbMessage.Font, FontStyle.Bold), fntRegular As New Font(rtbMessage.Font, FontStyle.Regular)
        'Loop through each word
        For Each word As String In words

            'Default weight each word not in list as normal, bold words in list
            bFoundBoldTerm = False

            ' ... If in the bold list
            For x = 0 To UBound(sBoldWordList)
                ' Words are split on spaces only, so a word with punctuation or a line break
                ' attached will not match. Case is ignored. An empty list never matches, and a
                ' list of Nothing makes UBound throw.
                If word.Equals(sBoldWordList(x), StringComparison.OrdinalIgnoreCase) Then bFoundBoldTerm = True : Exit For
            Next

            ' Add word with formatting
            If bFoundBoldTerm Then
                rtbMessage.SelectionFont = fntBold
                rtbMessage.AppendText(word)                            ' Add bold part
            Else
                rtbMessage.SelectionFont = fntRegular
                rtbMessage.AppendText(word)  ' Add plain text
            End If
            rtbMessage.AppendText(" ")
        Next

        'Return to non-bold text
        rtbMessage.SelectionFont = fntRegular
    End Sub

    Private Sub frmWideInputBox_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' This sets the outer size and replaces the size set in the designer.
        Me.Width = 1380
        Me.Height = 700

    End Sub

    Private Sub cmdEndProg_Click(sender As Object, e As EventArgs) Handles cmdEndProg.Click
        ' Only Yes stops the program. No and Cancel leave the dialog open. End stops everything at
        ' once, without the normal closing of forms.
        If MsgBox("Are you sure you want to close the program?", vbYesNoCancel) = MsgBoxResult.Yes Then
            End
        End If
    End Sub

    Private Sub cmdMinus1_Click(sender As Object, e As EventArgs) Handles cmdMinus1.Click
        SetAndClose(-1.0#)    ' Set to missing data value
    End Sub

    Private Sub cmdOne_Click(sender As Object, e As EventArgs) Handles cmdOne.Click
        SetAndClose(1.0#)
    End Sub

    Private Sub cmdTwo_Click(sender As Object, e As EventArgs) Handles cmdTwo.Click
        SetAndClose(2.0#)
    End Sub

    Private Sub cmdThree_Click(sender As Object, e As EventArgs) Handles cmdThree.Click
        SetAndClose(3.0#)
    End Sub

    Private Sub cmdFour_Click(sender As Object, e As EventArgs) Handles cmdFour.Click
        SetAndClose(4.0#)
    End Sub


End Class
