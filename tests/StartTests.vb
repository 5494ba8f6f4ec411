' Drives the application's start-up outside a normal launch: reflection calls the non-public
' OnCreateMainForm on a fresh MyApplication and reads MainForm back, which must be a Search. Once
' shown, that form must own a start wizard, and closing the wizard must leave it visible. Test
' parallelism is off for the whole assembly.
Imports System.Reflection
Imports PelneRel

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class StartTests

    <Fact>
    Public Sub TheStartMakesTheClassicInterface()
        ' Other tests may have used the form's default instance: the start makes a new one.
        PelneRel.My.MyProject.Forms.Search = Nothing
        Dim appStart As New PelneRel.My.MyApplication
        GetType(PelneRel.My.MyApplication).GetMethod("OnCreateMainForm", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(appStart, Nothing)
        Dim frmSearch As Search = Assert.IsType(Of Search)(GetType(PelneRel.My.MyApplication).GetProperty("MainForm", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(appStart))
        frmSearch.Show()
        Assert.Equal("Ready", frmSearch.sbrStatusBar.Text)
        ' Single throws unless exactly one open wizard points back at this Search, so a stray
        ' second wizard fails the test.
        Dim frmStart As frmWizard = System.Windows.Forms.Application.OpenForms.OfType(Of frmWizard)().Single(Function(f) f.fgClassicInterfaceForm Is frmSearch)
        Assert.Same(frmSearch, frmStart.fgClassicInterfaceForm)
        Using dlg As New DialogAnswers
            frmStart.Close()
        End Using
        Assert.True(frmSearch.Visible)
        frmSearch.Close()
    End Sub

End Class
