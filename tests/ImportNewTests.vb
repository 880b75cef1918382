Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Structure
Imports Autodesk.Revit.UI
Imports NordeRel

''' <summary>Import job: clsZENLELIXNewModel reads an .EXR, here one exported from the sample project, into an empty project.</summary>
Public Class ImportNewTests

    ''' <summary>Exports the sample; edit, when given, changes the records just before they are written.</summary>
    Private Shared Function Export(Optional edit As Action = Nothing) As String
        Dim project As String = CommandRun.CopySample()
        Dim exr As String = Path.Combine(Path.GetDirectoryName(project), "Model.EXR")
        CommandRun.Export(Document.Open(project), exr, edit)
        Return exr
    End Function

    Private Shared Function Import(doc As Document, exr As String, Optional button As String = "cmdOK") As CommandRun
        Return New CommandRun().
            Answer("Open EXR File", If(exr Is Nothing, CommandRun.Click("Cancel"), CommandRun.ChooseFile(exr))).
            Answer("Import to Create New Revit Project from ETABS/SAFE/SAP2000", CommandRun.Click(button)).
            Run(New clsZENLELIXNewModel(), doc)
    End Function

    Private Shared Function All(Of T As Element)(doc As Document) As List(Of T)
        Return New FilteredElementCollector(doc).OfClass(GetType(T)).ToElementIds().Select(Function(id) DirectCast(doc.GetElement(id), T)).ToList()
    End Function

    Private Shared Function Ends(e As Element) As String
        Dim c = DirectCast(e.Location, LocationCurve).Curve
        Return c.GetEndPoint(0).ToString() & c.GetEndPoint(1).ToString()
    End Function

    <Fact>
    Public Sub ImportsTheExportedProjectIntoAnEmptyOne()
        Dim exr As String = Export()
        Dim doc As Document = RevitHost.Program.OpenProject(Path.Combine(Path.GetDirectoryName(exr), "New.rvt"))
        Dim run = Import(doc, exr)
        doc.Save(doc.PathName)
        Assert.Equal(Result.Succeeded, run.Result)
        Assert.Contains("Data transfer complete.", run.Messages)

        Assert.Equal({"A", "B", "1", "2"}, All(Of Grid)(doc).Select(Function(g) g.Name))
        Assert.Equal(New XYZ(24, -5, 0).ToString() & New XYZ(24, 25, 0).ToString(), All(Of Grid)(doc)(1).Curve.GetEndPoint(0).ToString() & All(Of Grid)(doc)(1).Curve.GetEndPoint(1).ToString())
        Assert.Equal({"Level 1 0", "Level 2 12"}, All(Of Level)(doc).Select(Function(l) l.Name & " " & l.Elevation))
        Assert.Equal({"Steel ASTM A992", "Concrete 4000 psi"}, All(Of Material)(doc).Skip(2).Select(Function(m) m.Name))
        Dim wall = All(Of Wall)(doc).Single()
        Assert.Equal("Generic - 8"" " & Ends(wall), wall.WallType.Name & " " & New XYZ(0, 20, 0).ToString() & New XYZ(24, 20, 0).ToString())
        Dim floor = All(Of Floor)(doc).Single()
        Assert.Equal("Generic - 6""", floor.FloorType.Name)
        Assert.Equal(New XYZ(8, 6, 12).ToString(), All(Of Opening)(doc).Single().BoundaryCurves.Cast(Of Curve)().First().GetEndPoint(0).ToString())
        Assert.Equal(New XYZ(0, 0, -729.7).ToString(), All(Of AreaLoad)(doc).Single().ForceVector1.ToString())
        Dim frames = All(Of FamilyInstance)(doc)
        Assert.Equal({"W10X49", "W10X49", "W10X49", "W10X49", "W12X26", "W12X26", "W12X26", "W12X26", "HSS6X6X3/8"}, frames.Select(Function(f) f.Symbol.Name))
        Assert.Equal(New XYZ(24, 20, 0).ToString(), DirectCast(frames(2).Location, LocationPoint).Point.ToString())
        Assert.Equal(StructuralType.Beam, frames(5).StructuralType)
        Assert.Equal(New XYZ(24, 0, 12).ToString() & New XYZ(24, 20, 12).ToString(), Ends(frames(5)))
        Assert.Equal(StructuralType.Brace, frames(8).StructuralType)
        Assert.Equal(New XYZ(0, 0, 0).ToString() & New XYZ(24, 0, 12).ToString(), Ends(frames(8)))

        Assert.Equal({"DL1", "LL1"}, All(Of LoadCase)(doc).Select(Function(c) c.Name))
        Dim combo = All(Of LoadCombination)(doc).Single()
        Assert.Equal("1.2DL+1.6LL", combo.Name)
        Assert.Equal({1.2, 1.6}, combo.GetComponents().Select(Function(c) c.Factor))
        Assert.Equal(New XYZ(12, 10, 12).ToString(), All(Of PointLoad)(doc).Single().Point.ToString())
        Assert.Equal(New XYZ(0, 0, -14594).ToString(), All(Of LineLoad)(doc).Single().ForceVector1.ToString())

        For Each written In {"ModelSharedParametersFile.txt", "Model.EXRlog", "Model.xml"}
            Assert.True(File.Exists(Path.Combine(Path.GetDirectoryName(exr), written)), written)
        Next
    End Sub

    ''' <summary>A section no library has is imported with the default type of its kind, and the log says so.</summary>
    <Fact>
    Public Sub UnknownSectionsTakeTheDefaultType()
        Dim exr As String = Export(Sub()
                                       modExport.RevitProjectLines(1).Section.Name = "W99X999"
                                       modExport.RevitProjectLines(9).Section.Name = "XYZ99"
                                       modExport.RevitProjectLines(5).Section.Name = "C&S 12""X24"""
                                   End Sub)
        Dim doc As Document = RevitHost.Program.OpenProject(Path.Combine(Path.GetDirectoryName(exr), "New.rvt"))
        Assert.Equal(Result.Succeeded, Import(doc, exr).Result)
        Dim frames = All(Of FamilyInstance)(doc)
        Assert.Equal({"12 x 18", "W10X49", "12 x 24"}, {frames(0).Symbol.Name, frames(1).Symbol.Name, frames(8).Symbol.Name})
        Dim log As String = File.ReadAllText(Path.ChangeExtension(exr, "EXRlog"))
        Assert.Contains("Replacing unavailable 'W99X999' with default  type '12 x 18'", log)
        Assert.Contains("Replacing unavailable 'XYZ99' with default  type '12 x 24'", log)
        ' The report (Model.xml) holds the warning's text as it is.
        Assert.Contains("Replacing unavailable 'C&S 12""X24""' with default  type '12 x 24'",
                        Xml.Linq.XDocument.Load(Path.ChangeExtension(exr, "xml")).Descendants("Issue").Select(Function(e) e.Value))
    End Sub

    ''' <summary>A beam rotated in the file is rotated (its cross-section rotation, which the export reads).</summary>
    <Fact>
    Public Sub RotatedBeamKeepsItsRotation()
        Dim exr As String = Export(Sub() modExport.RevitProjectLines(6).OrientationAngle = 0.5)
        Dim doc As Document = RevitHost.Program.OpenProject(Path.Combine(Path.GetDirectoryName(exr), "New.rvt"))
        Assert.Equal(Result.Succeeded, Import(doc, exr).Result)
        Assert.Equal(0.5, All(Of FamilyInstance)(doc)(5).Parameter(BuiltInParameter.STRUCTURAL_BEND_DIR_ANGLE).AsDouble(), 6)
    End Sub

    ''' <summary>Cancel in the open dialog or in the options form, or a file that isn't an .EXR, leaves the project as it was.</summary>
    <Fact>
    Public Sub NoExrLeavesTheProjectUnchanged()
        Dim folder As String = CommandRun.NewFolder()
        Dim notExr As String = Path.Combine(folder, "Notes.EXR")
        File.WriteAllText(notExr, "These are notes, not a model." & vbNewLine)
        For Each exr In {Nothing, notExr, Export()}
            Dim doc As Document = Document.Open(CommandRun.CopySample())
            doc.Save(Path.Combine(folder, "Before.rvt"))
            Dim run = Import(doc, exr, "cmdCancel")
            Assert.Equal(Result.Cancelled, run.Result)
            If exr Is notExr Then Assert.Contains("not compatible with the present version", run.Messages.Single())
            doc.Save(Path.Combine(folder, "After.rvt"))
            Assert.Equal(File.ReadAllText(Path.Combine(folder, "Before.rvt")), File.ReadAllText(Path.Combine(folder, "After.rvt")))
        Next
    End Sub

End Class
