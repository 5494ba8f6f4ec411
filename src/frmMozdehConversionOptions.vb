' A Windows Forms dialog that collects conversion settings: the column number of each field, an
' optional year range, a duplicate filter choice with its text-stripping options, and lists of
' names and labels to extract. The dialog stores nothing itself, and on OK the settings stay in
' its controls. Event handlers keep the controls consistent: filter choices enable or disable
' dependent boxes, column boxes turn red past igColCount, and the data type list or preset buttons
' fill in column numbers.
Option Explicit On

Imports System.ComponentModel

Public Class frmMozdehConversionOptions

    ''' <summary>
    ''' Highest column number accepted without a warning. A column box is coloured red when its
    ''' value exceeds this, so "150" turns red with the default of 100. Being public, it can be set
    ''' before Load runs the first colour check.
    ''' </summary>
    Public igColCount As Integer = 100

    Private Sub cmdOK_Click(sender As Object, e As EventArgs) Handles cmdOK.Click



        ' With the year filter off, both years are stored as "0", which the year validators'
        ' message treats as ignoring the range.
        If Not chkFilterByYear.Checked Then
            txtFirstYear.Text = "0"
            txtLastYear.Text = "0"
        End If

        ' Strips every space, so "a, b" becomes "a,b".
        If txtTweetersToExtract.Text <> "" Then
            txtTweetersToExtract.Text = txtTweetersToExtract.Text.Replace(" ", "")
        End If

        Me.Close()
    End Sub

    Private Sub optFilterIdenticalTweetsFromSameTweeter_CheckedChanged(sender As Object, e As EventArgs) Handles optFilterIdenticalTweetsFromSameTweeter.CheckedChanged
        EnableFilterOptions()
        LabelWarning()
    End Sub

    ''' <summary>
    ''' The three stripping options only matter when a duplicate filter is chosen, so they are
    ''' enabled only for the two filtering choices.
    ''' </summary>
    Private Sub EnableFilterOptions()
        Dim bolEnable As Boolean = False

        If optFilterIdenticalTweets.Checked OrElse optFilterIdenticalTweetsFromSameTweeter.Checked = True Then
            bolEnable = True
        End If
        chkRemoveAtNames.Enabled = bolEnable
        chkRemoveHashtags.Enabled = bolEnable
        chkRemoveLinks.Enabled = bolEnable

    End Sub

    Private Sub optFilterIdenticalTweets_CheckedChanged(sender As Object, e As EventArgs) Handles optFilterIdenticalTweets.CheckedChanged
        EnableFilterOptions()
        LabelWarning()
    End Sub

    Private Sub optDontFilterTweets_CheckedChanged(sender As Object, e As EventArgs) Handles optDontFilterTweets.CheckedChanged
        EnableFilterOptions()
        LabelWarning()
    End Sub

    Private Sub chkFilterByYear_CheckedChanged(sender As Object, e As EventArgs) Handles chkFilterByYear.CheckedChanged
        txtFirstYear.Enabled = chkFilterByYear.Checked
        txtLastYear.Enabled = chkFilterByYear.Checked
    End Sub

    ''' <summary>
    ''' Val never throws on text: it reads the leading number, so "20x" gives 20 and "abc" gives 0.
    ''' Only CInt can fail, with an overflow on a value outside the Integer range such as
    ''' "3000000000", and that keeps focus in the box.
    ''' </summary>
    Private Sub txtFirstYear_Validating(sender As Object, e As CancelEventArgs) Handles txtFirstYear.Validating
        Try
            Dim a As Integer = CInt(Val(txtFirstYear.Text))
        Catch ex As Exception
            MsgBox("Sorry, you must enter a valid number. Enter 0 to ignore the year range.")
            e.Cancel = True
        End Try
    End Sub
    Private Sub txtLastYear_Validating(sender As Object, e As CancelEventArgs) Handles txtLastYear.Validating
        Try
            Dim a As Integer = CInt(Val(txtLastYear.Text))
        Catch ex As Exception
            MsgBox("Sorry, you must enter a valid number. Enter 0 to ignore the year range.")
            e.Cancel = True
        End Try
    End Sub

    Private Sub txtLabelsToExtract_Validating(sender As Object, e As CancelEventArgs) Handles txtLabelsToExtract.Validating
        LabelWarning()
    End Sub

    Private Sub chkIgnoreTweetsWithDifferentLabel_CheckedChanged(sender As Object, e As EventArgs) Handles chkIgnoreTweetsWithDifferentLabel.CheckedChanged
        LabelWarning()
    End Sub
    ''' <summary>
    ''' The warning appears only when labels are listed and either a duplicate filter is active or
    ''' tweets with other labels are ignored.
    ''' </summary>
    Private Sub LabelWarning()
        If chkIgnoreTweetsWithDifferentLabel.Checked = True Or optDontFilterTweets.Checked = False Then
            If txtLabelsToExtract.Text <> "" Then
                MsgBox("Warning! Duplicate removal occurs BEFORE all label checks so a valid label tweet might be removed if it is identical to a tweet with a different label", vbOKOnly)
            End If
        End If
    End Sub


    ''' <summary>
    ''' No item is selected here, so no preset is applied until the user picks a data type. The
    ''' colour check covers the designer's default values.
    ''' </summary>
    Private Sub frmMozdehConversionOptions_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        cboDataType.Items.Add("Twitter")
        cboDataType.Items.Add("Patents")
        WarningColours()

    End Sub
    Private Sub WarningColours()
        ' Errors during colouring are swallowed so that a failed check never stops the form.
        Try
            WarningColours(txtAuthorCol, igColCount)
            WarningColours(txtTweetLabelCol, igColCount)
            WarningColours(txtTweetDateCol, igColCount)
            WarningColours(txtTweetTextCol, igColCount)
            WarningColours(txtTweetNameCol, igColCount)
            WarningColours(txtTweetRetweetCol, igColCount)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Val ignores trailing text and gives 0 for empty text, so "-1" and "" both stay black.
    ''' </summary>
    Private Sub WarningColours(ByRef txtText As TextBox, iMaxCol As Integer)
        If Val(txtText.Text) > iMaxCol Then
            txtText.ForeColor = Drawing.Color.Red
        Else
            txtText.ForeColor = Drawing.Color.Black
        End If
    End Sub

    Private Sub txtTweetLabelCol_TextChanged(sender As Object, e As EventArgs) Handles txtTweetLabelCol.TextChanged
        WarningColours()
    End Sub

    Private Sub txtTweetAuthorCol_TextChanged(sender As Object, e As EventArgs) Handles txtAuthorCol.TextChanged
        WarningColours()
    End Sub

    Private Sub txtTweetDateCol_TextChanged(sender As Object, e As EventArgs) Handles txtTweetDateCol.TextChanged
        WarningColours()
    End Sub

    Private Sub txtTweetTextCol_TextChanged(sender As Object, e As EventArgs) Handles txtTweetTextCol.TextChanged
        WarningColours()
    End Sub

    Private Sub txtTweetNameCol_TextChanged(sender As Object, e As EventArgs) Handles txtTweetNameCol.TextChanged
        WarningColours()
    End Sub

    Private Sub txtTweetRetweetCol_TextChanged(sender As Object, e As EventArgs) Handles txtTweetRetweetCol.TextChanged
        WarningColours()
    End Sub

    ''' <summary>
    ''' Each assignment also raises TextChanged and recolours the boxes. The final call repeats the
    ''' check once after all six values are set.
    ''' </summary>
    Private Sub cboDataType_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboDataType.SelectedIndexChanged
        Select Case cboDataType.Text
            Case "Twitter"
                txtTweetLabelCol.Text = "1"
                lblLabel.Text = "Column containing label of tweet"
                txtAuthorCol.Text = "8"
                txtTweetDateCol.Text = "3"
                txtTweetTextCol.Text = "4"
                txtTweetNameCol.Text = "9"
                txtTweetRetweetCol.Text = "11"
            Case "Patents"
                txtTweetLabelCol.Text = "4"
                lblLabel.Text = "Column containing label of patent"
                txtAuthorCol.Text = "1"
                txtTweetDateCol.Text = "3"
                txtTweetTextCol.Text = "2"
                txtTweetNameCol.Text = "4"
                txtTweetRetweetCol.Text = "7"
        End Select
        WarningColours()

    End Sub

    Private Sub txtTweetLabelCol_Validating(sender As Object, e As CancelEventArgs) Handles txtTweetLabelCol.Validating
        Try
            ' Empty or non-numeric text gives 0 through Val and is rejected, which keeps focus in
            ' the box. Negative numbers pass.
            If Val(txtTweetLabelCol.Text) = 0 Then
                MsgBox("Sorry, the label must be a valid number")
                e.Cancel = True
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub cmdTwitterSettings_Click(sender As Object, e As EventArgs) Handles cmdTwitterSettings.Click
        ' These are the same column numbers as the Twitter entry in the data type list, but the
        ' label caption is not changed.
        txtTweetLabelCol.Text = "1"
        txtAuthorCol.Text = "8"
        txtTweetDateCol.Text = "3"
        txtTweetTextCol.Text = "4"
        txtTweetNameCol.Text = "9"
        txtTweetRetweetCol.Text = "11"
    End Sub

    Private Sub cmdPatents_Click(sender As Object, e As EventArgs) Handles cmdPatents.Click
        ' These values differ from the Patents entry in the data type list, for example label
        ' column 1 here against 4 there. The retweet column is set to -1.
        txtTweetLabelCol.Text = "1"
        txtAuthorCol.Text = "1"
        txtTweetDateCol.Text = "4"
        txtTweetTextCol.Text = "5"
        txtTweetNameCol.Text = "3"
        txtTweetRetweetCol.Text = "-1"
    End Sub
End Class
