Imports System.Diagnostics
Imports System.Xml

''' <summary>XMLPlugInFile: the manifest writer, run as a user runs it.</summary>
Public Class ManifestTests

    Friend Shared ReadOnly ManifestPath As String =
        Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Autodesk/Revit/Addins/2019/CydeRen.addin")

    ''' <summary>Runs a program of the build output under Mono and returns what it printed.</summary>
    Friend Shared Function RunMono(exe As String, arguments As String) As String
        Dim info As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, exe) & """ " & arguments) With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardInput = True}
        Using p As Process = Process.Start(info)
            Dim output As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return output
        End Using
    End Function

    <Fact>
    Public Sub WritesManifestForFolderWithSpace()
        Dim output As String = RunMono("XMLPlugInFile.exe", "/tmp/My AddIns/")
        Assert.Contains("Done!", output)

        Dim xml As New XmlDocument()
        xml.Load(ManifestPath)
        Dim entries As XmlNodeList = xml.SelectNodes("/RevitAddIns/AddIn")
        Assert.Equal(4, entries.Count)
        Assert.Equal({"NordeRel.ExportNewEtabsCommand", "NordeRel.ExportEtabsCommand", "NordeRel.clsZENLELIXNewModel", "NordeRel.UpdateRevitFromEtabsCommand"},
                     entries.Cast(Of XmlNode).Select(Function(e) e("FullClassName").InnerText).ToArray())
        Assert.All(entries.Cast(Of XmlNode), Sub(e) Assert.Equal("/tmp/My AddIns\NordeRel.dll", e("Assembly").InnerText))
    End Sub

End Class
