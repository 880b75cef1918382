Imports System.Windows.Forms
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports NordeRel

''' <summary>Smaller jobs: the About box and licence information, CountElementsCommand and ClassTest (which no
''' manifest of the program names), and the family-name mapping file beside NordeRel.dll.</summary>
Public Class SmallJobsTests
    Private Const ExportTitle As String = "Export to Update Existing ETABS SAFE or SAP2000 Model"

    ''' <summary>Clicks a button after the answer returns, for one that opens a dialog of its own.</summary>
    Private Shared Function ClickLater(name As String) As Func(Of Form, Boolean)
        Return Function(f)
                   Dim b = CommandRun.FindControl(Of Button)(f, name)
                   f.BeginInvoke(New MethodInvoker(AddressOf b.PerformClick))
                   Return True
               End Function
    End Function

    ''' <summary>A project of a level (1), a rebar (2) and a wall (3).</summary>
    Private Shared Function RebarProject() As String
        Dim project As String = Path.Combine(CommandRun.NewFolder(), "Rebar.rvt")
        IO.File.WriteAllText(project, "<RevitProject><Level Id=""1"" Name=""Level 1""/><Rebar Id=""2""/><Wall Id=""3"" LevelId=""1""/></RevitProject>")
        Return project
    End Function

    <Fact>
    Public Sub AboutBoxShowsTheRefusedLicence()
        Dim shown As String = ""
        Dim run = New CommandRun().
            Answer(ExportTitle, ClickLater("cmdAbout")).
            Answer("About CydeRen", ClickLater("cmdLicense")).
            Answer("License Info", Function(f)
                                       shown = String.Join(" ", {"lblLicense", "lblVersion", "lblDays"}.Select(Function(n) CommandRun.FindControl(Of Label)(f, n).Text))
                                       Return CommandRun.Click("cmdOK")(f)
                                   End Function).
            Answer("About CydeRen", CommandRun.Click("cmdOK")).
            Answer(ExportTitle, CommandRun.Click("cmdCancel")).
            Run(New ExportEtabsCommand(), Document.Open(CommandRun.CopySample()))
        Assert.Equal("CydeRen 2019.0 0", shown)
        Assert.Equal(Result.Cancelled, run.Result)
        Assert.Empty(run.Messages)
    End Sub

    <Theory>
    <InlineData("", Result.Cancelled, "")>
    <InlineData("2", Result.Succeeded, "")>
    <InlineData("3", Result.Cancelled, "Not a  valid host")>
    Public Sub ClassTestWantsOneRebar(selection As String, expected As Result, message As String)
        Dim ids = selection.Split({","c}, StringSplitOptions.RemoveEmptyEntries).Select(AddressOf Integer.Parse).ToArray()
        Dim run = New CommandRun().Run(New ClassTest(), Document.Open(RebarProject()), ids)
        Assert.Equal(expected, run.Result)
        Assert.Equal(message, String.Join(" | ", run.Messages))
    End Sub

    <Fact>
    Public Sub CountElementsCommandSucceeds()
        Assert.Equal(Result.Succeeded, New CommandRun().Run(New CountElementsCommand(), Document.Open(CommandRun.CopySample())).Result)
    End Sub

    <Fact>
    Public Sub HostStartsCommandsOfAHandWrittenManifest()
        Dim manifest As String = Path.Combine(Path.GetDirectoryName(ManifestTests.ManifestPath), "SmallJobsTests.addin")
        Dim dll As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "NordeRel.dll")
        IO.File.WriteAllText(manifest, "<RevitAddIns>" & String.Concat({"ClassTest", "CountElementsCommand"}.Select(Function(c) "<AddIn Type=""Command""><Text>" & c & "</Text><Assembly>" & dll & "</Assembly><FullClassName>NordeRel." & c & "</FullClassName></AddIn>")) & "</RevitAddIns>")
        Try
            Dim project As String = RebarProject()
            Assert.Contains("Result: Succeeded", ManifestTests.RunMono("RevitHost.exe", """" & project & """ ClassTest --select 2"))
            Assert.Contains("Result: Cancelled", ManifestTests.RunMono("RevitHost.exe", """" & project & """ NordeRel.ClassTest --select 1,2"))
            Assert.Contains("Result: Succeeded", ManifestTests.RunMono("RevitHost.exe", """" & project & """ CountElementsCommand"))
        Finally
            IO.File.Delete(manifest)
        End Try
    End Sub

    ''' <summary>Writes the mapping file beside NordeRel.dll, starts the export (answering its prompts with their
    ''' first button, Ok) and cancels at its options form: a valid file's names map, an invalid one prompts and maps none.</summary>
    <Theory>
    <InlineData("'Höhe' = 'DEPTH'", "")>
    <InlineData("no header", " is not a valid family name mapping file. Proceed anyway?")>
    <InlineData("CydeRen Family Name Mapping File", " is not a recognized internal version. Proceed anyway?")>
    <InlineData("CydeRen Family Name Mapping File Internal version 2.0", " is not a recognized internal version. Proceed anyway?")>
    <InlineData("CydeRen Family Name Mapping File Internal version one", " is not a recognized internal version. Proceed anyway?")>
    Public Sub MappingFileRules(content As String, prompt As String)
        Dim file As String = Path.Combine(Path.GetDirectoryName(GetType(ClassTest).Assembly.Location), "CydeRen Family Name Mapping.txt")
        IO.File.WriteAllText(file, If(content.StartsWith("'"), "CydeRen Family Name Mapping File Internal version 1.0" & vbLf & content & vbLf & "Breite = WIDTH" & vbLf, content & vbLf & "'Stärke' = 'THICKNESS'" & vbLf))
        Try
            Dim run = New CommandRun().Answer(ExportTitle, CommandRun.Click("cmdCancel")).Run(New ExportEtabsCommand(), Document.Open(CommandRun.CopySample()))
            Assert.Equal(Result.Cancelled, run.Result)
            If prompt = "" Then
                Assert.Equal({"Breite = WIDTH" & vbCrLf & " is not a correct assignment"}, run.Messages)
                Assert.Equal("DEPTH", RevitDBUtils.ImperialFamilyOrParameterName("HÖHE"))
            Else
                Assert.Equal({file & vbCrLf & prompt}, run.Messages)
                Assert.Equal("Stärke", RevitDBUtils.ImperialFamilyOrParameterName("Stärke"))
            End If
        Finally
            IO.File.Delete(file)
        End Try
    End Sub

End Class
