Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports NordeRel

''' <summary>Export jobs: ExportEtabsCommand and ExportNewEtabsCommand on the sample project, read back through
''' the import's own reader.</summary>
Public Class ExportTests
    Private Const UpdateTitle As String = "Export to Update Existing ETABS SAFE or SAP2000 Model"
    Private Const NewTitle As String = "Export to Create New ETABS SAFE or SAP2000 Model"
    Private Const StatusTitle As String = "Exporting to Create New ETABS SAFE or SAP2000 Model"

    ''' <summary>Runs an export on a copy of the sample with the given selection, pressing <paramref name="cancelAt"/>'s
    ''' Cancel (frmOptions, the status form or the save dialog) or, with "", OK all through.</summary>
    Private Shared Function Export(update As Boolean, ByRef project As String, Optional cancelAt As String = "", Optional selection As Integer() = Nothing) As CommandRun
        project = CommandRun.CopySample()
        Dim title = If(update, UpdateTitle, NewTitle)
        Dim run As New CommandRun()
        For Each window In {title, StatusTitle}
            run.Answer(window, CommandRun.Click(If(window = cancelAt, "cmdCancel", "cmdOK")))
            If window = cancelAt Then Exit For
        Next
        If cancelAt = "" Then run.Answer("Save EXR File", CommandRun.ChooseFile(Exr(project)))
        If cancelAt = "Save EXR File" Then run.Answer(cancelAt, CommandRun.Click("Cancel"))
        Dim doc = Document.Open(project)
        Dim before = Saved(doc, project)
        run.Run(If(update, New ExportEtabsCommand(), New ExportNewEtabsCommand()), doc, If(selection, {}))
        Assert.Equal(before, Saved(doc, project & ".after"))
        Return run
    End Function

    ''' <summary>The .EXR beside the project, named apart so that reading it back logs apart.</summary>
    Private Shared Function Exr(project As String) As String
        Return Path.Combine(Path.GetDirectoryName(project), "Model.exr")
    End Function

    Private Shared Function Saved(doc As Document, file As String) As String
        doc.Save(file)
        Return IO.File.ReadAllText(file)
    End Function

    ''' <summary>Reads an .EXR back through the "Import to Create New" command's own path (its open dialog, then
    ''' OpenAutoDeskModel), taking the model it hands to its options form, and cancels there.</summary>
    Private Shared Function ReadExr(exr As String) As modVer3.S_AutoDeskModel
        Dim model As modVer3.S_AutoDeskModel = Nothing
        Dim run = New CommandRun().
            Answer("Open EXR File", CommandRun.ChooseFile(exr)).
            Answer("Import to Create New Revit Project from ETABS/SAFE/SAP2000",
                   Function(f)
                       model = DirectCast(f, frmUpdate).m_AutoDeskModel
                       Return CommandRun.Click("cmdCancel")(f)
                   End Function).
            Run(New clsZENLELIXNewModel(), New Document())
        Assert.Equal(Result.Cancelled, run.Result)
        Return model
    End Function

    Private Shared Function P(x As Double, y As Double, z As Double) As String
        Return String.Format(Globalization.CultureInfo.InvariantCulture, "{0:0.###},{1:0.###},{2:0.###}", x, y, z)
    End Function

    Private Shared Function Outline(xs As Double(), ys As Double(), zs As Double(), n As Integer) As String
        Return String.Join(" ", Enumerable.Range(1, n).Select(Function(i) P(xs(i), ys(i), zs(i))).Distinct())
    End Function

    ''' <summary>Every record of the sample as the export writes it (lengths in ft, loads in kip and ft).</summary>
    Private Shared Sub AssertSample(m As modVer3.S_AutoDeskModel)
        Assert.Equal({"Level 1 0", "Sample 0", "Level 2 12"}, m.RevitLevels.Skip(1).Select(Function(l) l.Name & " " & l.Elevation))
        Assert.Equal({"A 0,-5,0 0,25,0", "B 24,-5,0 24,25,0", "1 -5,0,0 29,0,0", "2 -5,20,0 29,20,0"},
                     m.RevitGrids.Skip(1).Select(Function(g) g.Name & " " & P(g.StartPointX, g.StartPointY, g.StartPointZ) & " " & P(g.EndPointX, g.EndPointY, g.EndPointZ)))
        Assert.Equal({"40 0,0,0 0,0,12 W10X49 1", "41 24,0,0 24,0,12 W10X49 1", "42 24,20,0 24,20,12 W10X49 1", "43 0,20,0 0,20,12 W10X49 1",
                      "44 0,0,12 24,0,12 W12X26 1", "45 24,0,12 24,20,12 W12X26 1", "46 24,20,12 0,20,12 W12X26 1", "47 0,20,12 0,0,12 W12X26 1",
                      "48 0,0,0 24,0,12 HSS6X6X3/8 1"},
                     m.RevitLines.Skip(1).Select(Function(l) l.ID & " " & P(l.x1, l.y1, l.z1) & " " & P(l.x2, l.NodeY2, l.z2) & " " & l.Section.Name & " " & l.Section.MatNo))
        Dim w = m.RevitWalls(1)
        Assert.Equal("50 0,20,0 24,20,0 24,20,12 0,20,12 0.6667 13", w.ID & " " & Outline(w.Areas(1).Ptx, w.Areas(1).Pty, w.Areas(1).Ptz, w.Areas(1).NumberPoints) & " " & w.Thickness & " " & w.Section.LayerMaterialID(1))
        Assert.Equal({"51 0,0,12 24,0,12 24,20,12 0,20,12 Generic - 6"" 0.5 13 False", "52 8,6,12 12,6,12 12,10,12 8,10,12  0 0 True"},
                     m.RevitFloors.Skip(1).Select(Function(f) f.ID & " " & Outline(f.X, f.y, f.z, f.NumberPoints) & " " & f.Section.Name & " " & f.Thickness & " " & f.Section.LayerMaterialID(1) & " " & f.IsOpening))
        Assert.Equal({"11 Steel ASTM A992 2", "13 Concrete 4000 psi 1"}, m.RevitMaterials.Skip(1).Select(Function(x) x.ID & " " & x.MaterialName & " " & x.MaterialType))
        Assert.Equal(2038907737.6, m.RevitMaterials(1).YoungsModulus(1) / 10, 0) ' kgf/m²: 200 GPa
        Assert.Equal({"DL1", "LL1"}, m.RevitLoadCases.Skip(1).Select(Function(c) c.Name))
        Dim combo = m.RevitLoadCombos(1)
        Assert.Equal("1.2DL+1.6LL DL1 1.2 LL1 1.6", combo.Name & " " & combo.LoadCases(1) & " " & combo.Factors(1) & " " & combo.LoadCases(2) & " " & combo.Factors(2))
        Dim pl = m.RevitPointLoads(1), ll = m.RevitLineLoads(1), al = m.RevitAreaLoads(1)
        Assert.Equal("LL1 12,10,12 0,0,-10", pl.LoadCaseName & " " & P(pl.X, pl.Y, pl.Z) & " " & P(pl.Fx, pl.Fy, pl.Fz))
        Assert.Equal("DL1 0,0,12 24,0,12 0,0,-1 0,0,-1", ll.LoadCaseName & " " & P(ll.StartX, ll.StartY, ll.StartZ) & " " & P(ll.EndX, ll.EndY, ll.EndZ) & " " &
                     P(ll.StartForceX, ll.StartForceY, ll.StartForceZ) & " " & P(ll.EndForceX, ll.EndForceY, ll.EndForceZ))
        Assert.Equal("LL1 0,0,12 24,0,12 24,20,12 0,20,12 480 0,0,-0.05", al.LoadCaseName & " " & Outline(al.CurvePointX, al.CurvePointY, al.CurvePointz, al.NumberCurvePoints) & " " & al.area & " " & P(al.LoadX, al.LoadY, al.LoadZ))
    End Sub

    <Theory>
    <InlineData(True)>
    <InlineData(False)>
    Public Sub ExportWritesTheProjectLogAndReport(update As Boolean)
        Dim project As String = Nothing
        Dim run = Export(update, project)
        Assert.Equal(Result.Succeeded, run.Result)
        Assert.Empty(run.Messages)
        Dim m = ReadExr(Exr(project))
        Assert.Equal({3, If(update, -1, 0), 0}, {m.VersionNo, m.IsUpdatingETABSModel, m.SelectedObjectOnly})
        AssertSample(m)
        Assert.Contains("""Sample.rvt"" exported to " & If(update, "update", "create new"), File.ReadAllText(Path.ChangeExtension(project, "EXRlog")))
        Assert.Contains("<Frame>5</Frame>", File.ReadAllText(Path.ChangeExtension(project, "xml")))
    End Sub

    ''' <summary>Only the selected beam and point load are written; a new model also gets the levels and load cases.</summary>
    <Theory>
    <InlineData(True, "0 0")>
    <InlineData(False, "3 2")>
    Public Sub SelectionOnlyExportWritesTheSelectionAndWhatItNeeds(update As Boolean, levelsAndCases As String)
        Dim project As String = Nothing
        Dim run = Export(update, project, selection:={45, 70})
        Assert.Equal(Result.Succeeded, run.Result)
        Dim m = ReadExr(Exr(project))
        Assert.Equal(-1, m.SelectedObjectOnly)
        Assert.Equal(levelsAndCases, m.NumberRevitLevels & " " & m.NumberRevitLoadCases)
        Assert.Equal("1 45 1 70 0 0 0 0 0 1", String.Join(" ", m.NumberRevitLines, m.RevitLines(1).ID, m.NumberRevitPointLoads, m.RevitPointLoads(1).ID,
                                                       m.NumberRevitWalls, m.NumberRevitFloors, m.NumberRevitGrids, m.NumberRevitLineLoads, m.NumberRevitAreaLoads, m.NumberRevitMaterials))
    End Sub

    ''' <summary>A beam's end offset is its own, and a floor with an edge drawn the other way keeps its outline in order.</summary>
    <Fact>
    Public Sub ExportWritesElementsAsDrawn()
        Dim project As String = CommandRun.CopySample()
        Dim doc = Document.Open(project)
        Using t As New Transaction(doc, "draw")
            t.Start()
            doc.GetElement(New ElementId(45)).Parameter(BuiltInParameter.STRUCTURAL_BEAM_END1_ELEVATION).Set(0.5)
            Dim profile As New CurveArray()
            For Each ends In {({30, 0, 40, 0}), ({40, 10, 40, 0}), ({40, 10, 30, 10}), ({30, 10, 30, 0})}
                profile.Append(Line.CreateBound(New XYZ(ends(0), ends(1), 12), New XYZ(ends(2), ends(3), 12)))
            Next
            doc.Create.NewFloor(profile, DirectCast(doc.GetElement(New ElementId(51)), Floor).FloorType,
                                DirectCast(doc.GetElement(New ElementId(2)), Level), True, XYZ.BasisZ)
            t.Commit()
        End Using
        CommandRun.Export(doc, Exr(project))
        Dim m = ReadExr(Exr(project))
        Dim offsets = m.RevitLines.Single(Function(l) l.ID = 45).AutoSections(0).Parameters
        Assert.Equal({0.0, 0.5}, {offsets(2).DValue, offsets(3).DValue})
        Dim a = m.RevitFloors(m.NumberRevitFloors).Areas(1)
        Assert.Equal("30,0,12 40,0,12 40,0,12 40,10,12 40,10,12 30,10,12 30,10,12 30,0,12",
                     String.Join(" ", Enumerable.Range(1, a.NumberPoints).Select(Function(i) P(a.Ptx(i), a.Pty(i), a.Ptz(i)))))
    End Sub

    <Theory>
    <InlineData(UpdateTitle)>
    <InlineData(StatusTitle)>
    <InlineData("Save EXR File")>
    Public Sub CancelWritesNoExr(cancelAt As String)
        Dim project As String = Nothing
        Dim run = Export(True, project, cancelAt)
        Assert.Equal(Result.Cancelled, run.Result)
        Assert.DoesNotContain(Directory.GetFiles(Path.GetDirectoryName(project)), Function(f) f.EndsWith(".exr", StringComparison.OrdinalIgnoreCase))
    End Sub

End Class
