Imports Autodesk.Revit.DB
Imports NordeRel

''' <summary>Import job "Import to Update Existing Revit Project": UpdateRevitFromEtabsCommand reading an .EXR
''' that ExportEtabsCommand wrote from the same project.</summary>
Public Class ImportUpdateTests

    ''' <summary>Exports the sample project (or a changed copy of it) to an .EXR and returns the sample's (unchanged) document.</summary>
    Private Shared Function ExportSample(ByRef exr As String, Optional edit As Action = Nothing, Optional changeCopy As Action(Of Document) = Nothing) As Document
        Dim project As String = CommandRun.CopySample()
        exr = Path.ChangeExtension(project, "exr")
        Dim doc As Document = Document.Open(project)
        Dim exported As Document = doc
        If changeCopy IsNot Nothing Then
            exported = Document.Open(project)
            changeCopy(exported)
            exported.Save(Path.Combine(Path.GetDirectoryName(project), "Copy.rvt"))
        End If
        CommandRun.Export(exported, exr, edit)
        Return doc
    End Function

    ''' <summary>Imports the .EXR into the document, answering the open dialog, frmUpdate and the status window.</summary>
    Private Shared Function Update(doc As Document, exr As String, selectedOnly As Boolean, ParamArray selection() As Integer) As CommandRun
        Return New CommandRun().
            Answer("Open EXR File", CommandRun.ChooseFile(exr)).
            Answer("Import to Update Existing Revit Project from ETABS or SAFE", Function(f)
                                                                                    CommandRun.FindControl(Of Windows.Forms.CheckBox)(f, "chkSelection").Checked = selectedOnly
                                                                                    Return CommandRun.Click("cmdOK")(f)
                                                                                End Function).
            Answer("Updating Existing Revit Project From ETABS SAFE or SAP2000", CommandRun.Click("cmdOK")).
            Run(New UpdateRevitFromEtabsCommand(), doc, selection)
    End Function

    Private Shared Sub Change(doc As Document, act As Action)
        Using t As New Transaction(doc, "change")
            t.Start()
            act()
            t.Commit()
        End Using
    End Sub

    Private Shared Function Element(Of T As Element)(doc As Document, id As Integer) As T
        Return DirectCast(doc.GetElement(New ElementId(id)), T)
    End Function

    Private Shared Function Point(doc As Document, id As Integer) As XYZ
        Return DirectCast(doc.GetElement(New ElementId(id)).Location, LocationPoint).Point
    End Function

    ''' <summary>The job: a copy of the project, changed as the analysis program would, is exported and read into the project.
    ''' Elements are matched by id; a removed or added element is only deleted or added when the analysis program marks it
    ''' (see UpdateRestoresSectionsLoadsAndElements), and a version-3 file adds stories rather than moving levels.</summary>
    <Fact>
    Public Sub UpdateTakesTheChangedCopy()
        Dim exr As String = Nothing
        Dim doc = ExportSample(exr, Nothing, Sub(copy) Change(copy, Sub()
                                                                   Element(Of Level)(copy, 2).Elevation = 13
                                                                   copy.GetElement(New ElementId(41)).Location.Move(New XYZ(1, 0, 0))
                                                                   Element(Of FamilyInstance)(copy, 45).Symbol = Element(Of FamilySymbol)(copy, 25)
                                                                   copy.Delete(New List(Of ElementId) From {New ElementId(48)})
                                                                   Wall.Create(copy, Line.CreateBound(New XYZ(0, 0, 0), New XYZ(24, 0, 0)), New ElementId(1), True)
                                                                   Element(Of Autodesk.Revit.DB.Structure.PointLoad)(copy, 70).Parameter(BuiltInParameter.LOAD_FORCE_FZ).Set(-1000.0)
                                                               End Sub))
        Dim run = Update(doc, exr, False)
        Assert.Equal(Autodesk.Revit.UI.Result.Succeeded, run.Result)
        Assert.Empty(run.Messages)
        Assert.Equal(New XYZ(25, 0, 0).ToString(), Point(doc, 41).ToString())
        Assert.Equal("HSS6X6X3/8", Element(Of FamilyInstance)(doc, 45).Symbol.Name)
        Assert.Equal(-1000.0, Element(Of Autodesk.Revit.DB.Structure.PointLoad)(doc, 70).Parameter(BuiltInParameter.LOAD_FORCE_FZ).AsDouble(), 6)
        Dim log As String = File.ReadAllText(Path.ChangeExtension(doc.PathName, "EXRlog"))
        For Each entry In {"Changed Beam section for element 45 from W12X26 to HSS6X6X3/8", "Changed Point Load magnitude for element 70", "41 by 1.00 ft, 0.00ft, 0.50ft"}
            Assert.Contains(entry, log)
        Next
        Assert.DoesNotContain("material", log)
    End Sub

    ''' <summary>What the project changed after the export is set back from the .EXR: a section, a load value;
    ''' and a beam and a wall the analysis program marks as new are added.</summary>
    <Fact>
    Public Sub UpdateRestoresSectionsLoadsAndElements()
        Dim exr As String = Nothing
        ' The analysis program's marks: beam 47 as one of its new lines (id -1), the wall as a new wall (id -10000); both are deleted in the project.
        Dim doc = ExportSample(exr, Sub()
                                        modExport.RevitProjectLines(Array.FindIndex(modExport.RevitProjectLines, Function(l) l.ID = 47)).ID = -1
                                        modExport.RevitProjectWalls(1).ID = -10000
                                    End Sub)
        Change(doc, Sub()
                        Dim column = Element(Of FamilyInstance)(doc, 41)
                        column.Symbol = DirectCast(column.Symbol.Duplicate("W10X60"), FamilySymbol)
                        Element(Of Autodesk.Revit.DB.Structure.PointLoad)(doc, 70).Parameter(BuiltInParameter.LOAD_FORCE_FZ).Set(-1000.0)
                        doc.Delete(New List(Of ElementId) From {New ElementId(47), New ElementId(50)})
                    End Sub)
        Dim run = Update(doc, exr, False)
        Assert.Equal(Autodesk.Revit.UI.Result.Succeeded, run.Result)
        Assert.Equal("W10X49", Element(Of FamilyInstance)(doc, 41).Symbol.Name)
        Assert.Equal(-145939.0, Element(Of Autodesk.Revit.DB.Structure.PointLoad)(doc, 70).Parameter(BuiltInParameter.LOAD_FORCE_FZ).AsDouble(), 0)
        Dim beams = New FilteredElementCollector(doc).OfClass(GetType(FamilyInstance)).ToElementIds().Select(Function(i) Element(Of FamilyInstance)(doc, i.IntegerValue)).
            Where(Function(f) f.StructuralType = Autodesk.Revit.DB.Structure.StructuralType.Beam).ToList()
        Assert.Equal(4, beams.Count)
        Assert.Contains("Added Beam", File.ReadAllText(Path.ChangeExtension(doc.PathName, "EXRlog")))
        Assert.Contains("Added Wall", File.ReadAllText(Path.ChangeExtension(doc.PathName, "EXRlog")))
        Assert.Single(New FilteredElementCollector(doc).OfClass(GetType(Wall)).ToElementIds())
    End Sub

    ''' <summary>Cancel in the open dialog or in frmUpdate changes nothing; a selected-only update moves only the selected elements back.</summary>
    <Fact>
    Public Sub UpdateOfSelectionAndCancel()
        Dim exr As String = Nothing
        Dim doc = ExportSample(exr)
        Change(doc, Sub()
                        doc.GetElement(New ElementId(40)).Location.Move(New XYZ(2, 0, 0))
                        doc.GetElement(New ElementId(41)).Location.Move(New XYZ(2, 0, 0))
                    End Sub)
        Dim cancelled = New CommandRun().
            Answer("Open EXR File", CommandRun.ChooseFile(exr)).
            Answer("Import to Update Existing Revit Project from ETABS or SAFE", CommandRun.Click("cmdCancel")).
            Run(New UpdateRevitFromEtabsCommand(), doc)
        Assert.Equal(Autodesk.Revit.UI.Result.Cancelled, cancelled.Result)
        cancelled = New CommandRun().Answer("Open EXR File", CommandRun.Click("Cancel")).Run(New UpdateRevitFromEtabsCommand(), doc)
        Assert.Equal(Autodesk.Revit.UI.Result.Cancelled, cancelled.Result)
        Assert.Equal(2.0, Point(doc, 40).X, 6)
        Dim run = Update(doc, exr, True, 40)
        Assert.Equal(Autodesk.Revit.UI.Result.Succeeded, run.Result)
        Assert.Equal(0.0, Point(doc, 40).X, 6)
        Assert.Equal(26.0, Point(doc, 41).X, 6)
    End Sub

End Class
