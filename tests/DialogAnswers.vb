Imports System.Reflection
Imports System.Windows.Forms

''' <summary>
''' Answers the modal dialogs that a job opens while a test runs it, as a user would: a file dialog
''' takes the next of FileNames (Cancel when none is left), an input box the next of Texts, a message
''' box with Yes/No buttons the next of Replies ("Yes", "No", "Cancel"; Yes when none is left), and
''' a message box with only OK is closed. The text of each message box is kept in Messages.
''' Make it on the test's thread before the job runs; the job's own dialogs pump its timer.
''' </summary>
Public Class DialogAnswers
    Implements IDisposable

    Private WithEvents tmrAnswer As New Timer With {.Interval = 50}
    Public ReadOnly FileNames As New Queue(Of String)
    Public ReadOnly Texts As New Queue(Of String)
    Public ReadOnly Replies As New Queue(Of String)
    Public ReadOnly Messages As New List(Of String)

    Public Sub New()
        tmrAnswer.Start()
    End Sub

    Private Sub tmrAnswer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles tmrAnswer.Tick
        Dim frmDialog As Form = Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(f) f.Modal)
        If frmDialog Is Nothing Then Exit Sub
        Dim sType As String = frmDialog.GetType().FullName
        If sType.Contains("CommonDialog") Then
            Dim sFile As String = If(FileNames.Count > 0, FileNames.Dequeue(), "")
            For Each ctlControl As Control In AllControls(frmDialog).OfType(Of ComboBox)()
                If CType(ctlControl, ComboBox).DropDownStyle <> ComboBoxStyle.DropDownList Then ctlControl.Text = sFile
            Next
            ClickButton(frmDialog, If(sFile = "", {"Cancel"}, {"Open", "Save", "OK"}))
        ElseIf sType.Contains("MessageBox") Then
            Dim fiText As FieldInfo = frmDialog.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic)
            Messages.Add(If(fiText Is Nothing, frmDialog.Text, CStr(fiText.GetValue(frmDialog))))
            Dim sReply As String = "Yes"
            If AllControls(frmDialog).Any(Function(c) c.Text.Replace("&", "") = "Yes") AndAlso Replies.Count > 0 Then sReply = Replies.Dequeue()
            ClickButton(frmDialog, {sReply, "Yes", "OK"})
        Else
            Dim txtAnswer As TextBox = AllControls(frmDialog).OfType(Of TextBox)().FirstOrDefault()
            If txtAnswer IsNot Nothing Then txtAnswer.Text = If(Texts.Count > 0, Texts.Dequeue(), "")
            ClickButton(frmDialog, {"OK"})
        End If
    End Sub

    Private Shared Sub ClickButton(ByVal frmDialog As Form, ByVal sCaptions() As String)
        For Each sCaption As String In sCaptions
            For Each btnButton As Button In AllControls(frmDialog).OfType(Of Button)()
                If btnButton.Text.Replace("&", "") = sCaption Then btnButton.PerformClick() : Exit Sub
            Next
        Next
        If frmDialog.AcceptButton IsNot Nothing Then frmDialog.AcceptButton.PerformClick() Else frmDialog.DialogResult = DialogResult.OK
    End Sub

    Private Shared Function AllControls(ByVal ctlParent As Control) As List(Of Control)
        Dim lControls As New List(Of Control)
        For Each ctlChild As Control In ctlParent.Controls
            lControls.Add(ctlChild)
            lControls.AddRange(AllControls(ctlChild))
        Next
        Return lControls
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        tmrAnswer.Stop()
        tmrAnswer.Dispose()
    End Sub
End Class
