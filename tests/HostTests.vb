Imports System.Diagnostics
Imports System.Windows.Forms

''' <summary>The start of every add-in job (host stand-in reading the manifest), and the add-in's windows.</summary>
Public Class HostTests

    Private Shared Function RunHost(arguments As String, ByRef exitCode As Integer) As String
        Dim info As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "RevitHost.exe") & """ " & arguments) With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        Using p As Process = Process.Start(info)
            Dim output As String = p.StandardOutput.ReadToEnd() & p.StandardError.ReadToEnd()
            p.WaitForExit()
            exitCode = p.ExitCode
            Return output
        End Using
    End Function

    <Fact>
    Public Sub HostListsTheManifestCommandsAndRefusesUnknownOnes()
        ManifestTests.RunMono("XMLPlugInFile.exe", AppDomain.CurrentDomain.BaseDirectory)
        Dim code As Integer
        Dim listing As String = RunHost("", code)
        Assert.Equal(0, code)
        For Each name In {"NordeRel.ExportNewEtabsCommand", "NordeRel.ExportEtabsCommand", "NordeRel.clsZENLELIXNewModel", "NordeRel.UpdateRevitFromEtabsCommand"}
            Assert.Contains(name, listing)
        Next

        Dim unknown As String = RunHost("""" & CommandRun.CopySample() & """ NoSuchCommand", code)
        Assert.Equal(2, code)
        Assert.DoesNotContain("   at ", unknown)

        Dim folderAsProject As String = RunHost("""" & CommandRun.NewFolder() & """ NordeRel.ExportEtabsCommand", code)
        Assert.Equal(2, code)
        Assert.DoesNotContain("   at ", folderAsProject)
    End Sub

    <Fact>
    Public Sub EveryFormOfTheAddInLoadsItsResources()
        Dim formTypes = GetType(NordeRel.FrmStatus).Assembly.GetTypes().Where(Function(t) GetType(Form).IsAssignableFrom(t) AndAlso Not t.IsAbstract).ToList()
        Assert.True(formTypes.Count >= 11)
        Dim failures As New List(Of String)
        Dim ui As New Threading.Thread(Sub()
                                           For Each t In formTypes
                                               Try
                                                   ' The designer's InitializeComponent loads the form's resources (its icon).
                                                   DirectCast(Activator.CreateInstance(t, True), Form).Dispose()
                                               Catch ex As Exception When TypeOf ex.GetBaseException() Is Resources.MissingManifestResourceException
                                                   failures.Add(t.Name & ": " & ex.Message)
                                               Catch ex As Exception
                                               End Try
                                           Next
                                       End Sub)
        ui.SetApartmentState(Threading.ApartmentState.STA)
        ui.Start()
        ui.Join()
        Assert.Empty(failures)
    End Sub

End Class
