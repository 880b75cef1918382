' Gathers structural data from the active Revit document into module-level arrays by walking a set
' of element ids and handing each one to a per-kind export routine, chosen by Revit element type
' and gated by user option flags. FillDataFromRevitApplication first calls
' InitializeForMaxNumberOfEntities, which sizes every array from the Max* capacities and zeroes
' the Number* counters, so the capacities and Export* flags must be set before it is called. It
' then registers the XML main element kinds and runs the dispatch loop, showing progress in
' sForm.lstActivity. After the loop, a selection-only export that is not an update can pull in
' every level and load case of the document when the selection held none.
#If CSiAPIv1 Then
Imports CSiAPIv1
#End If
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Structure
Imports Autodesk.Revit.UI
Imports REX.ContentGenerator.Converters
Imports REX.ContentGenerator.Families
Imports REX.Framework
Imports System.IO
Imports System.Security

Partial Module modExport
    ''' <summary>
    ''' Option flags read only by the dispatch loop in FillDataFromRevitApplication; each one gates
    ''' one element kind. Openings are exported when either ExportFloors or ExportWalls is set, and
    ''' load cases have no flag of their own: they follow the load and combo flags.
    ''' </summary>
    Friend ExportWalls, ExportGrids, ExportFrames, ExportFloors, ExportFootings, ExportLoadCombos As Boolean
    Friend ExportPointLoads, ExportLineLoads, ExportAreaLoads As Boolean
    ''' <summary>
    ''' Counts of entries stored so far, one per kind. InitializeForMaxNumberOfEntities resets them
    ''' all to zero, and after the loop the fill routine reads the level, load case, load and combo
    ''' counts to decide whether levels or load cases must be fetched from the whole document.
    ''' </summary>
    Friend NumberRevitProjectLevels As Integer
    Friend NumberRevitProjectLines As Integer
    Friend NumberRevitProjectWalls As Integer
    Friend NumberRevitProjectGrids As Integer
    Friend NumberRevitProjectFloors As Integer
    Friend NumberRevitProjectFootings As Integer
    Friend NumberRevitProjectArcs As Integer
    Friend NumberRevitProjectLoadCases As Integer
    Friend NumberRevitProjectLoadCombos As Integer
    Friend NumberRevitProjectPointLoads As Integer
    Friend NumberRevitProjectLineLoads As Integer
    Friend NumberRevitProjectAreaLoads As Integer
    Friend NumberRevitProjectMaterials As Integer

#Region ""
    ''' <summary>
    ''' Storage arrays, one per element kind, reallocated by InitializeForMaxNumberOfEntities with
    ''' an upper bound equal to the matching Max* value. Only entries 1 to Max have their GUID
    ''' strings blanked there. Footings share the rvtFloors structure with floors.
    ''' </summary>
    Friend RevitProjectLevels() As rvtLevels
    Friend RevitProjectLines() As rvtLines
    Friend RevitProjectWalls() As rvtWalls
    Friend RevitProjectGrids() As rvtGrids
    Friend RevitProjectFloors() As rvtFloors
    Friend RevitProjectFootings() As rvtFloors
    Friend RevitProjectArcs() As rvtArcs
    Friend RevitProjectLoadCases() As rvtLoadCases
    Friend RevitProjectLoadCombos() As rvtLoadCombos
    Friend RevitProjectPointLoads() As rvtPointLoads
    Friend RevitProjectLineLoads() As rvtLineLoads
    Friend RevitProjectAreaLoads() As rvtAreaLoads
    Friend RevitProjectMaterials() As rvtMaterials
#End Region

    ''' <summary>
    ''' Capacities used as array upper bounds. They must be assigned before
    ''' FillDataFromRevitApplication runs; a value of zero or less gives an array with upper bound
    ''' 1.
    ''' </summary>
    Friend MaxRevitLevels As Integer
    Friend MaxRevitLines As Integer
    Friend MaxRevitWalls As Integer
    Friend MaxRevitGrids As Integer
    Friend MaxRevitFloors As Integer
    Friend MaxRevitFootings As Integer
    Friend MaxRevitArcs As Integer
    Friend MaxRevitLoadCases As Integer
    Friend MaxRevitLoadCombos As Integer
    Friend MaxRevitPointLoads As Integer
    Friend MaxRevitLineLoads As Integer
    Friend MaxRevitAreaLoads As Integer
    Friend MaxRevitMaterials As Integer

    ''' <summary>
    ''' Family converter created lazily on the first fill and then kept for later calls. It stays
    ''' bound to the document that was active when it was created.
    ''' </summary>
    Private rexConverter As RVTFamilyConverter

#Region ""
    Dim RectangularSectionParameters As New List(Of String)(New String() {"B", "H"})
    Dim RectangularTubeSectionParameters As New List(Of String)(New String() {"B", "H", "T"})
    Dim PrecastRectangularSectionParameters As New List(Of String)(New String() {"B", "H", "CHAMFER"})
    Dim PrecastRectangularCutEndSectionParameters As New List(Of String)(New String() {"WIDTH", "DEPTH"})
    Dim SquareOrRoundSectionParameters As New List(Of String)(New String() {"B"})
    Dim RoundBarSectionParameters As New List(Of String)(New String() {"D"})
    Dim RoundTubeSectionParameters As New List(Of String)(New String() {"B", "T"})
    Dim PlateSectionParameters As New List(Of String)(New String() {"B", "D"})
    Dim PrecastConeShapedParameters As New List(Of String)(New String() {"TOP WIDTH", "BOTTOM WIDTH", "DEPTH"})
    Dim SteelISectionParameters As New List(Of String)(New String() {"D", "BF", "TW", "TF"})
    Dim PrecastIShapedBeamParameters As New List(Of String)(New String() {"B1", "B2", "B3", "D1", "D2", "D3", "D4", "D5", "D6"})
    Dim PrecastGirderIParallelConstantParameters As New List(Of String)(New String() {"B3", "B4", "B5", "B6", "D1", "D3", "D4", "D5", "D6"})
    Dim PrecastDoubleTeeParameters As New List(Of String)(New String() {"WIDTH", "TEE WIDTH", "STEM WIDTH", "SLAB DEPTH", "DEPTH"})
    Dim PrecastDoubleTeesParameters As New List(Of String)(New String() {"BUR", "BUL", "HU", "DEPTH", "A", "CL", "CR", "SLOPE DIM"})
    Dim PrecastLShapedTeeOrInvertedTeeParameters As New List(Of String)(New String() {"B", "H", "SEAT", "H1"})
    Dim PrecastSingleTeeParameters As New List(Of String)(New String() {"WIDTH", "DEPTH", "STEM WIDTH", "SLAB DEPTH"})
    Dim RexPrecastSingleTeeParameters As New List(Of String)(New String() {"WIDTH", "DEPTH", "STEM WIDTH", "SLAB DEPTH", "TEE WIDTH"})
    Dim PrecastGirderTeeParallelParameters As New List(Of String)(New String() {"B1", "B2", "D1", "D2", "D3"})
    Dim PrecastSlabParameters As New List(Of String)(New String() {"WIDTH", "DEPTH"})
    Dim RectangularWoodSectionParameters As New List(Of String)(New String() {"B", "D"})
    Dim WoodOpenJoistSectionParameters As New List(Of String)(New String() {"CHORD WIDTH", "DEPTH"})
#End Region

    ''' <summary>
    ''' Collects the elements in elements into the module arrays, resetting all previous storage
    ''' first. When updating is True, the follow-up that adds missing levels and load cases for a
    ''' selection-only export is skipped.
    ''' </summary>
    Friend Sub FillDataFromRevitApplication(ByRef AutodeskModel As S_AutoDeskModel, ByVal elements As ICollection(Of ElementId), ByVal updating As Boolean)
        ' Taken outside the Try so that the follow-up block after it can still look elements up,
        ' even when the loop ended with an exception.
        Dim doc As Autodesk.Revit.DB.Document = pApplication.ActiveUIDocument.Document
        Try
            If (rexConverter Is Nothing) Then
                rexConverter = New RVTFamilyConverter(pApplication.ActiveUIDocument.Document, True)
            End If

            'Fill StudFrame with data from Revit Application

            InitializeForMaxNumberOfEntities()

            ' Item 0 shows the file path and item 1 the title. Item 1 is later overwritten by the
            ' running "Processing" text. The counters were just reset, so each total line reads
            ' (0/Max) at this point.
            sForm.lstActivity.Items.Clear()
            sForm.lstActivity.Items.Add("File name = " & pApplication.ActiveUIDocument.Document.PathName)
            sForm.lstActivity.Items.Add("Title = " & pApplication.ActiveUIDocument.Document.Title)
            sForm.lstActivity.Items.Add("  Total Levels Processed...(" + Trim(Str(NumberRevitProjectLevels)) + "/" + Trim(Str(MaxRevitLevels)) & ")")
            sForm.lstActivity.Items.Add("  Total Grids Processed...(" + Trim(Str(NumberRevitProjectGrids)) + "/" + Trim(Str(MaxRevitGrids)) & ")")
            sForm.lstActivity.Items.Add("  Total Frames Processed...(" + Trim(Str(NumberRevitProjectLines)) + "/" + Trim(Str(MaxRevitLines)) & ")")
            sForm.lstActivity.Items.Add("  Total Walls Processed...(" + Trim(Str(NumberRevitProjectWalls)) + "/" + Trim(Str(MaxRevitWalls)) & ")")
            sForm.lstActivity.Items.Add("  Total Floors Processed...(" + Trim(Str(NumberRevitProjectFloors)) + "/" + Trim(Str(MaxRevitFloors)) & ")")
            sForm.lstActivity.Items.Add("  Total Footings Processed...(" + Trim(Str(NumberRevitProjectFootings)) + "/" + Trim(Str(MaxRevitFootings)) & ")")
            sForm.lstActivity.Items.Add("  Total Load Cases Processed...(" + Trim(Str(NumberRevitProjectLoadCases)) + "/" + Trim(Str(MaxRevitLoadCases)) & ")")
            sForm.lstActivity.Items.Add("  Total Point Loads Processed...(" + Trim(Str(NumberRevitProjectPointLoads)) + "/" + Trim(Str(MaxRevitPointLoads)) & ")")
            sForm.lstActivity.Items.Add("  Total Line Loads Processed...(" + Trim(Str(NumberRevitProjectLineLoads)) + "/" + Trim(Str(MaxRevitLineLoads)) & ")")
            sForm.lstActivity.Items.Add("  Total Area Loads Processed...(" + Trim(Str(NumberRevitProjectAreaLoads)) + "/" + Trim(Str(MaxRevitAreaLoads)) & ")")
            sForm.lstActivity.Items.Add("  Total Load Combos Processed...(" + Trim(Str(NumberRevitProjectLoadCombos)) + "/" + Trim(Str(MaxRevitLoadCombos)) & ")")
            sForm.lstActivity.Refresh()

            ' Registers the thirteen main element kinds with ids "1" to "13" before any element is
            ' exported. This includes kinds such as InPlaceFamily that the loop below does not
            ' dispatch directly.
            XMLMainElementAdd("Level", "1", 0, Nothing, Nothing)
            XMLMainElementAdd("Wall", "2", 0, Nothing, Nothing)
            XMLMainElementAdd("Grid", "3", 0, Nothing, Nothing)
            XMLMainElementAdd("Floor", "4", 0, Nothing, Nothing)
            XMLMainElementAdd("Frame", "5", 0, Nothing, Nothing)
            XMLMainElementAdd("Footing", "6", 0, Nothing, Nothing)
            XMLMainElementAdd("InPlaceFamily", "7", 0, Nothing, Nothing)
            XMLMainElementAdd("Opening", "8", 0, Nothing, Nothing)
            XMLMainElementAdd("LoadCase", "9", 0, Nothing, Nothing)
            XMLMainElementAdd("LoadCombo", "10", 0, Nothing, Nothing)
            XMLMainElementAdd("PointLoad", "11", 0, Nothing, Nothing)
            XMLMainElementAdd("LineLoad", "12", 0, Nothing, Nothing)
            XMLMainElementAdd("AreaLoad", "13", 0, Nothing, Nothing)

            ' Load cases are exported whenever any load kind or load combos are enabled, because
            ' no separate flag exists for them.
            Dim anyLoads As Boolean = (ExportPointLoads Or ExportLineLoads Or ExportAreaLoads Or ExportLoadCombos)

            ' Iterate over elements.
            Dim numrvtElements = elements.Count
            ' One-based count of visited ids that drives the progress text. With 60 elements, the
            ' text updates at k = 1, 25, 50 and 60: the first, every 25th and the last.
            Dim k As Integer = 0
            For Each elemId As ElementId In elements
                ' Cancelling stops the loop but not the rest of the routine. The "Done" line is
                ' still added, and the level and load case follow-up still runs.
                If GetFormCancelled() Then
                    Exit For
                End If

                ' Filter elements of this particular category
                Dim e As Element = doc.GetElement(elemId)
                k += 1
                If k = 1 Or (k Mod 25 = 0) Or k = numrvtElements Then
                    sForm.lstActivity.Items.Item(1) = ("Processing...(" + Trim(Str(k)) + "/" + Trim(Str(numrvtElements)) + ")")
                    sForm.lstActivity.Refresh()
                End If

                ' Branches are tested in order and only the first matching type is handled. Levels
                ' are exported unconditionally; every other kind checks its option flag.
                If TypeOf e Is Level Then
                    ExportOneLevel(TryCast(e, Level))
                ElseIf TypeOf e Is Wall Then
                    If ExportWalls = True Then
                        ExportOneWall(TryCast(e, Wall))
                    End If
                ElseIf TypeOf e Is Grid Then
                    If ExportGrids = True Then
                        ' Routine name used exactly as declared elsewhere.
                        ExortOneGrid(TryCast(e, Grid))
                    End If
                ElseIf TypeOf e Is Floor Then
                    If ExportFloors = True Then
                        ExportOneFloor(TryCast(e, Floor))
                    End If
                ElseIf TypeOf (e) Is FamilyInstance Then
                    Dim fI As FamilyInstance = TryCast(e, FamilyInstance)
                    If Not (fI Is Nothing) Then
                        ' Family instances are split by structural type. Columns, beams and braces
                        ' go to the frame exporter, footings go to the footing exporter, and any
                        ' other structural type is ignored.
                        Select Case fI.StructuralType
                            Case StructuralType.Column, StructuralType.Beam, StructuralType.Brace
                                If ExportFrames Then ' Check to see if exporting this type of element is user-optioned.
                                    ExportOneFrameModel(fI)
                                End If
                            Case StructuralType.Footing
                                If ExportFootings Then ' Check to see if exporting this type of element is user-optioned.
                                    ExportOneFootingModel(fI)
                                End If
                            Case Else
                        End Select
                    End If
                ElseIf TypeOf (e) Is Opening Then
                    ' Openings can belong to walls or floors, so either flag is enough to export
                    ' them.
                    If ExportFloors Or ExportWalls Then
                        ExportOneOpening(TryCast(e, Opening))
                    End If
                ElseIf TypeOf (e) Is LoadCase Then
                    ' Uses the flag combination computed before the loop, not a per-kind flag.
                    If anyLoads = True Then
                        ExportOneLoadCase(TryCast(e, LoadCase))
                    End If
                ElseIf TypeOf (e) Is LoadCombination Then
                    If ExportLoadCombos = True Then
                        ExportOneLoadCombo(TryCast(e, LoadCombination))
                    End If
                ElseIf TypeOf (e) Is AreaLoad Then ' Floor loads
                    If ExportAreaLoads = True Then
                        ExportOneAreaLoad(TryCast(e, AreaLoad))
                    End If
                ElseIf TypeOf (e) Is LineLoad Then
                    If ExportLineLoads = True Then
                        ExportOneLineLoad(TryCast(e, LineLoad))
                    End If
                ElseIf TypeOf (e) Is PointLoad Then
                    If ExportPointLoads = True Then
                        ExportOnePointLoad(TryCast(e, PointLoad))
                    End If
                End If
                ' Yielding to the message loop every 25 elements keeps the form repainting and
                ' lets a cancel request reach GetFormCancelled during long runs.
                If k Mod 25 = 0 Then
                    System.Windows.Forms.Application.DoEvents()
                End If
            Next

            sForm.lstActivity.Items.Add("Done...Press 'OK' to continue.")

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

        ' A selection-only first export may contain loads or frames but no levels or load cases.
        ' This block then exports every level in the document if none were stored, and every load
        ' case if loads or combos were stored without any case.
        If DoRevitSelectedItemsOnly And Not updating Then
            If NumberRevitProjectLevels = 0 Then
                Dim collector = RevitDBUtils.GetElementsOfClass(GetType(Level), False)
                For Each elemId As ElementId In collector
                    Dim level As Level = TryCast(doc.GetElement(elemId), Level)
                    If Not level Is Nothing Then
                        ExportOneLevel(level)
                    End If
                Next
            End If

            ' Load cases are added only when at least one load or combo was actually stored. An
            ' enabled load flag alone does not trigger this fetch.
            If (NumberRevitProjectPointLoads > 0 Or NumberRevitProjectLineLoads > 0 Or NumberRevitProjectAreaLoads > 0 Or NumberRevitProjectLoadCombos > 0) And NumberRevitProjectLoadCases = 0 Then
                Dim collector = RevitDBUtils.GetElementsOfClass(GetType(LoadCase), False)
                For Each elemId As ElementId In collector
                    ' The variable name is reused from the level block but holds a LoadCase.
                    Dim level As LoadCase = TryCast(doc.GetElement(elemId), LoadCase)
                    If Not level Is Nothing Then
                        ExportOneLoadCase(level)
                    End If
                Next
            End If
        End If

    End Sub

    ''' <summary>
    ''' Prepares storage for one fill. Each array is reallocated without Preserve, so all earlier
    ''' contents are discarded. Each entry from 1 to Max then gets empty ETABS and Revit GUID
    ''' strings, and finally every counter is zeroed. For example, MaxRevitWalls = 3 gives indices 0
    ''' to 3 with entries 1 to 3 blanked, while index 0 keeps the default value set by ReDim.
    ''' </summary>
    Private Sub InitializeForMaxNumberOfEntities()
        Dim iA As Integer

        If MaxRevitLevels > 0 Then
            ReDim RevitProjectLevels(MaxRevitLevels)
            For iA = 1 To MaxRevitLevels
                With RevitProjectLevels(iA).GUIDS
                    .ETABSGUID = ""
                    .RevitGUID = ""
                End With
            Next iA
        Else
            ReDim RevitProjectLevels(1)
        End If

        If MaxRevitLines > 0 Then
            ReDim RevitProjectLines(MaxRevitLines)
            For iA = 1 To MaxRevitLines
                With RevitProjectLines(iA).GUIDS
                    .ETABSGUID = ""
                    .RevitGUID = ""
                End With
            Next iA
        Else
            ReDim RevitProjectLines(1)
        End If

        If MaxRevitWalls > 0 Then
            ReDim RevitProjectWalls(MaxRevitWalls)
            For iA = 1 To MaxRevitWalls
                With RevitProjectWalls(iA).GUIDS
                    .ETABSGUID = ""
                    .RevitGUID = ""
                End With
            Next iA
        Else
            ReDim RevitProjectWalls(1)
        End If

        If MaxRevitGrids > 0 Then
            ReDim RevitProjectGrids(MaxRevitGrids)
            For iA = 1 To MaxRevitGrids
                With RevitProjectGrids(iA).GUIDS
                    .ETABSGUID = ""
                    .RevitGUID = ""
                End With
            Next iA
        Else
            ReDim RevitProjectGrids(1)
        End If

        If MaxRevitFloors > 0 Then
            ReDim RevitProjectFloors(MaxRevitFloors)
            For iA = 1 To MaxRevitFloors
                With RevitProjectFloors(iA).GUIDS
                    .ETABSGUID = ""
                    .RevitGUID = ""
                End With
            Next iA
        Else
            ReDim RevitProjectFloors(1)
        End If

        If MaxRevitFootings > 0 Then
            ReDim RevitProjectFootings(MaxRevitFootings)
            For iA = 1 To MaxRevitFootings
                With RevitProjectFootings(iA).GUIDS
                    .ETABSGUID = ""
                    .RevitGUID = ""
                End With
            Next iA
        Else
            ReDim RevitProjectFootings(1)
        End If

        ' Arcs are only reallocated. Their entries keep the default values set by ReDim instead of
        ' having GUID strings set.
        If MaxRevitArcs > 0 Then
            ReDim RevitProjectArcs(MaxRevitArcs)
        Else
            ReDim RevitProjectArcs(1)
        End If

        If MaxRevitLoadCases > 0 Then
            ReDim RevitProjectLoadCases(MaxRevitLoadCases)
            For iA = 1 To MaxRevitLoadCases
                With RevitProjectLoadCases(iA).GUIDS
                    .ETABSGUID = ""
                    .RevitGUID = ""
                End With
            Next iA
        Else
            ReDim RevitProjectLoadCases(1)
        End If

        If MaxRevitPointLoads > 0 Then
            ReDim RevitProjectPointLoads(MaxRevitPointLoads)
            For iA = 1 To MaxRevitPointLoads
                With RevitProjectPointLoads(iA).GUIDS
                    .ETABSGUID = ""
                    .RevitGUID = ""
                End With
            Next iA
        Else
            ReDim RevitProjectPointLoads(1)
        End If
        If MaxRevitLineLoads > 0 Then
            ReDim RevitProjectLineLoads(MaxRevitLineLoads)
            For iA = 1 To MaxRevitLineLoads
                With RevitProjectLineLoads(iA).GUIDS
                    .ETABSGUID = ""
                    .RevitGUID = ""
                End With
            Next iA
        Else
            ReDim RevitProjectLineLoads(1)
        End If

        If MaxRevitAreaLoads > 0 Then
            ReDim RevitProjectAreaLoads(MaxRevitAreaLoads)
            For iA = 1 To MaxRevitAreaLoads
                With RevitProjectAreaLoads(iA).GUIDS
                    .ETABSGUID = ""
                    .RevitGUID = ""
                End With
            Next iA
        Else
            ReDim RevitProjectAreaLoads(1)
        End If

        If MaxRevitLoadCombos > 0 Then
            ReDim RevitProjectLoadCombos(MaxRevitLoadCombos)
            For iA = 1 To MaxRevitLoadCombos
                With RevitProjectLoadCombos(iA).GUIDS
                    .ETABSGUID = ""
                    .RevitGUID = ""
                End With
            Next iA
        Else
            ReDim RevitProjectLoadCombos(1)
        End If

        If MaxRevitMaterials > 0 Then
            ReDim RevitProjectMaterials(MaxRevitMaterials)
            For iA = 1 To MaxRevitMaterials
                With RevitProjectMaterials(iA).GUIDS
                    .ETABSGUID = ""
                    .RevitGUID = ""
                End With
            Next iA
        Else
            ReDim RevitProjectMaterials(1)
        End If

        ' The counters are cleared here, so a second fill starts counting from zero and does not
        ' add to the totals of an earlier run.
        NumberRevitProjectArcs = 0
        NumberRevitProjectLevels = 0
        NumberRevitProjectLines = 0
        NumberRevitProjectWalls = 0
        NumberRevitProjectGrids = 0
        NumberRevitProjectFloors = 0
        NumberRevitProjectFootings = 0
        NumberRevitProjectMaterials = 0
        NumberRevitProjectLoadCases = 0
        NumberRevitProjectPointLoads = 0
        NumberRevitProjectLineLoads = 0
        NumberRevitProjectAreaLoads = 0
        NumberRevitProjectLoadCombos = 0

    End Sub

End Module
