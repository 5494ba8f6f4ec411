' Tests drive the wizard's three diagram paths end to end: each test writes HTML pages under the
' folder named by PELNEREL_WEB_ROOT, builds a wizard over a list file in a private temp folder,
' and calls one private wizard method by reflection. The tests then read the Pajek .net files the
' wizard wrote beside the list file, or at a path set on the wizard, and check vertices, arcs or
' node sizes.
Imports System.Reflection
Imports PelneRel

''' <summary>
''' The wizard's three diagram paths (link network, text co-mention network, web environment
''' network), each through the wizard's own code on a list the test writes and stand-in pages.
''' </summary>
Public Class WizardDiagramTests

    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test gets its own GUID-named folder and
    ''' output files cannot collide.
    ''' </summary>
    Private ReadOnly sTemp As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "wizdiagtests" & Guid.NewGuid().ToString("N"))).FullName

    ''' <summary>
    ''' The URL's host and path become a relative file path under the web root; the folders are
    ''' created first because File.WriteAllText fails when the directory is missing.
    ''' </summary>
    Private Shared Sub WritePage(ByVal sUrlPath As String, ByVal sTitle As String, ByVal sBody As String)
        Dim sFile As String = Path.Combine(Environment.GetEnvironmentVariable("PELNEREL_WEB_ROOT"), sUrlPath)
        Directory.CreateDirectory(Path.GetDirectoryName(sFile))
        File.WriteAllText(sFile, "<html><head><title>" & sTitle & "</title></head><body>" & sBody & "</body></html>")
    End Sub

    ''' <summary>
    ''' The service keys are Shared, so they are set here on every build to keep one test's values
    ''' from leaking into the next.
    ''' </summary>
    Private Shared Function NewWizard(ByVal sListFile As String, ByVal sLines() As String) As frmWizard
        File.WriteAllLines(sListFile, sLines)
        BingCognitiveServices.sgWindowsCognitiveServicesServiceAccountKey = "bing-v7-key"
        GoogleCustomSearch.sgGoogleCustomSearchAPIKey = ""
        Dim frmStart As New frmWizard With {.fgClassicInterfaceForm = New Search}
        ' The wizard reads its input list from the open-file dialog's file name, so no dialog has
        ' to be shown.
        frmStart.ofdOpenFile.FileName = sListFile
        Return frmStart
    End Function

    Private Shared Sub Invoke(ByVal frmStart As frmWizard, ByVal sMethod As String, ByVal ParamArray oArgs() As Object)
        Using dlg As New DialogAnswers
            ' GetMethod returns Nothing for a misspelt name, which would fail here; an empty
            ' argument array is passed as Nothing to match parameterless methods.
            GetType(frmWizard).GetMethod(sMethod, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(frmStart, If(oArgs.Length = 0, Nothing, oArgs))
        End Using
        ' ToList copies OpenForms first, because closing a form changes that collection during
        ' enumeration.
        For Each frmOpened As Network In System.Windows.Forms.Application.OpenForms.OfType(Of Network)().ToList()
            frmOpened.Close()
        Next
        frmStart.fgClassicInterfaceForm.Close()
    End Sub

    <Fact>
    Public Sub LinkNetworkDiagramOfTitleMentionsWritesAPajekFileOfTheSites()
        WritePage("www.zorvel.example/index.html", "Zorvelquist", "Zorvelquist and Pimbrantle together.")
        WritePage("www.pimb.example/index.html", "Pimbrantle", "Pimbrantle and Zorvelquist.")
        ' Each list line is a site name, a tab, and the site's home URL.
        Dim frmStart As frmWizard = NewWizard(Path.Combine(sTemp, "sites.txt"), {"Zorvelquist" & vbTab & "http://www.zorvel.example/", "Pimbrantle" & vbTab & "http://www.pimb.example/"})
        frmStart.optDirectLinks.Checked = True
        frmStart.optTitleMentionSearches.Checked = True
        Invoke(frmStart, "AutomaticNetworkDiagram")
        Dim sNet As String = File.ReadAllText(Path.Combine(sTemp, "sites directTitleSch.net"))
        Assert.Contains("*Vertices 2", sNet)
        Assert.Contains("Zorvelquist", sNet)
        ' Lines before and including the *Arcs header are dropped, and blank lines are removed and
        ' the rest sorted so arc order does not matter; each site's page names the other, giving
        ' one arc each way with weight 1.
        Dim sArcs() As String = File.ReadAllLines(Path.Combine(sTemp, "sites directTitleSch exact.net")).SkipWhile(Function(s) s <> "*Arcs").Skip(1).ToArray()
        Assert.Equal({" 1 2 1 ic Black", " 2 1 1 ic Black"}, sArcs.Where(Function(s) s <> "").OrderBy(Function(s) s).ToArray())
    End Sub

    <Fact>
    Public Sub TextComentionDiagramWritesTheNormalisedPajekFile()
        WritePage("a.comen.example/1.html", "Both", "Frondlewick with Quastermole.")
        WritePage("b.comen.example/2.html", "One", "Frondlewick alone.")
        ' Only the first page has both terms, so just one page co-mentions them.
        Dim frmStart As frmWizard = NewWizard(Path.Combine(sTemp, "terms.txt"), {"Frondlewick", "Quastermole"})
        Invoke(frmStart, "TextComentionDiagram")
        Dim sNet As String = File.ReadAllText(Path.Combine(sTemp, "terms comentionSch_URLCounts_Normalised.net"))
        Assert.Contains("Frondlewick", sNet)
        Assert.Contains("Quastermole", sNet)
    End Sub

    <Fact>
    Public Sub WebEnvironmentNetworkDownloadsThePagesAndWritesTheCoInlinkNetwork()
        WritePage("www.wen-a.example/1.html", "Glinderfoss fan", "Glinderfoss.example.org <a href=""http://www.tgt-one.example/"">1</a> <a href=""http://www.tgt-two.example/"">2</a>")
        WritePage("www.wen-b.example/index.html", "Glinderfoss news", "Glinderfoss.example.org <a href=""http://www.tgt-one.example/"">1</a>")
        Dim frmStart As frmWizard = NewWizard(Path.Combine(sTemp, "unused.txt"), {""})
        Dim sNetFile As String = Path.Combine(sTemp, "W.net")
        ' The web environment path reads its output file and main URL from these private fields
        ' rather than from the list file.
        GetType(frmWizard).GetField("sgSaveNetworkFileName", BindingFlags.Instance Or BindingFlags.NonPublic).SetValue(frmStart, sNetFile)
        GetType(frmWizard).GetField("sgMainURLForWen", BindingFlags.Instance Or BindingFlags.NonPublic).SetValue(frmStart, "http://glinderfoss.example.org/")
        Invoke(frmStart, "AutomaticWebEnvironmentNetwork", False, 0)
        Dim sNet As String = File.ReadAllText(sNetFile)
        Assert.Contains("""www.tgt-one.example"" ellipse ic red x_fact 10.0", sNet) ' linked by both pages, one a home page
        ' This target is linked only from the wen-a page, and it gets half the size factor of
        ' tgt-one.
        Assert.Contains("""www.tgt-two.example"" ellipse ic red x_fact 5.0", sNet)
    End Sub

End Class
