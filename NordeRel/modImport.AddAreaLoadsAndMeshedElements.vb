' Creates Revit area loads and structural members from an imported model and checks existing Revit
' walls against it. An import stage picks items that are not yet in Revit, either by an ID of -1
' for file versions below 5 or by absence from a set of indices already in Revit. It then creates
' one element per item and logs each one. For area loads, the boundary becomes a single CurveLoop,
' built from arcs for horizontal loads that have arc data and from straight edges otherwise. The
' meshed routines run only when their flags are set, and each piece of a meshed group becomes a
' separate element. All stages share the activity list line at currentListIndex, the cancel check,
' warnings and the change log, while UpdateOneRevitWall reports its decision through ByRef flags.
#Region "Imports"
Option Strict On

Imports System.Windows.Forms
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Structure
Imports NordeRel.CydeRenGeom
Imports RevitElementId = Autodesk.Revit.DB.ElementId
Imports RevitPoint = Autodesk.Revit.DB.XYZ
Imports RevitLine = Autodesk.Revit.DB.Line
Imports RevitWall = Autodesk.Revit.DB.Wall

#End Region

Partial Module modImport

#Region "Form definitions"


#End Region

#Region "Public variables"

#End Region


#Region "Private Variables"

#End Region

#Region "Add area load"

    ''' <summary>
    ''' Works in two passes over the 1-based load list. The first pass counts the qualifying loads
    ''' so the progress line can show added/total. The second pass creates them, and it must apply
    ''' the same skip and selection tests so that both passes pick the same loads.
    ''' </summary>
    Private Sub AddNewAreaLoads(
        AutodeskModel As S_AutoDeskModel,
        ByRef currentListIndex As Integer,
        etabsAreaLoadsInRevit As SortedSet(Of Integer),
        areaLoadsToReplaceIds As SortedDictionary(Of Integer, RevitElementId))

        Dim newAreaLoadCount As Integer = 0
        For i = 1 To AutodeskModel.NumberRevitAreaLoads
            If AreaLoadIsZeroMagnitude(AutodeskModel.RevitAreaLoads(i)) Then
                Continue For
            End If
            ' A load qualifies by one of two rules. For file versions below 5, it qualifies when
            ' its ID is -1. For later versions, it qualifies when its index is missing from
            ' etabsAreaLoadsInRevit. For example, in version 5 with the set {1, 3}, loads 2 and 4
            ' are added.
            If If(EXRFileVersionNumber < 5,
                 AutodeskModel.RevitAreaLoads(i).ID = -1,
                 Not etabsAreaLoadsInRevit.Contains(i)) Then

                newAreaLoadCount += 1
            End If
        Next

        ' Returning early means the XML section is written only when at least one load will be
        ' created, and currentListIndex stays unchanged.
        If newAreaLoadCount = 0 Then
            Return
        End If

        XMLMainElementAdd("Add-New-AreaLoad", "19", 0, Nothing, Nothing)

        Dim count As Integer
        count = 0
        For i = 1 To AutodeskModel.NumberRevitAreaLoads
            ' Cancelling leaves the loop with currentListIndex not advanced, so the next stage
            ' writes over this progress line.
            If GetFormCancelled() Then Exit Sub
            If AreaLoadIsZeroMagnitude(AutodeskModel.RevitAreaLoads(i)) Then
                Continue For
            End If
            If If(EXRFileVersionNumber < 5,
                 (AutodeskModel.RevitAreaLoads(i).ID = -1),
                 Not etabsAreaLoadsInRevit.Contains(i)) Then


                Dim revitAreaLoadId = AddOneCSIAreaLoad(
                AutodeskModel.RevitAreaLoads(i), AutodeskModel.RevitArcs)
                ' A failed creation is not counted but the progress line is still updated. The
                ' final count can therefore stay below newAreaLoadCount.
                If revitAreaLoadId <> RevitElementId.InvalidElementId Then
                    count += 1
                    Dim changeDetails As String = ""
                    ' When this index replaces an earlier import, the log entry names the element
                    ' it replaces.
                    If areaLoadsToReplaceIds.ContainsKey(i) Then
                        changeDetails = "to replace " & areaLoadsToReplaceIds(i).ToString()
                    End If
                    modLogFile.LogChange("Added Area Load", revitAreaLoadId, changeDetails)
                End If
                sForm.lstActivity.Items(currentListIndex) =
                    "  Total Area Loads Added...(" _
                    & Trim(Str(count)) & "/" & Trim(Str(newAreaLoadCount)) & ")"

                sForm.lstActivity.Refresh()

                ' The UI message pump runs once every 25 created loads, so the form stays
                ' responsive without paying for a DoEvents call on every load.
                If count Mod 25 = 0 Then Application.DoEvents()

            End If
        Next

        ' Moves to a new activity line only when something was added. Otherwise the next stage
        ' reuses the same line.
        If count > 0 Then
            currentListIndex += 1
        End If

    End Sub

    ''' <summary>
    ''' Returns the new element's id. It returns InvalidElementId when there are fewer than three
    ''' boundary points, and also when any step throws, in which case a warning is added instead.
    ''' </summary>
    Friend Function AddOneCSIAreaLoad(
        CSIAreaLoad As rvtAreaLoads,
        csiarcs As rvtArcs()) As RevitElementId

        Try

            ' Points are 1-based, so a count of 2 is only a segment and cannot enclose an area.
            If CSIAreaLoad.NumberCurvePoints <= 2 Then
                Return RevitElementId.InvalidElementId
            End If
            Dim CSILoadPatternID = FindLoadCaseIdFromName(CSIAreaLoad.LoadCaseName)

            Dim revitAreaLoad As AreaLoad = Nothing

            Dim CSILoadZ = CSIAreaLoad.LoadZ
            ' The load counts as horizontal when the first reference Z component is within 0.01 of
            ' +1 or -1. For example, -0.995 gives |0.995 - 1| = 0.005, which is horizontal.
            Dim areLoadIsHorizontal = Math.Abs(Math.Abs(CSIAreaLoad.RefPointZ(1)) - 1) < 0.01
            Dim clockwiseSignPositive = True
            ' A reference pointing down (Z near -1) flips the vertical load and records that the
            ' clockwise sign is negative. The arc branch compares against this recorded sign
            ' later.
            If Math.Abs(CSIAreaLoad.RefPointZ(1) + 1) <= 0.01 Then
                CSILoadZ = -CSILoadZ
                clockwiseSignPositive = False
            End If

            ' The plane area carries a per-vertex arc number, which CountAreaArcs uses to find
            ' arcs belonging to this boundary.
            Dim planearea = GetAreaLoadPlaneArea(CSIAreaLoad)

            Dim begArc, endArc As Integer
            Dim revitAreaLoadCurves As List(Of Curve)
            ' The arc-aware boundary is used only when arcs are found and the load is horizontal.
            ' Because And does not short-circuit, CountAreaArcs always runs.
            If CountAreaArcs(planearea, csiarcs, begArc, endArc) > 0 And areLoadIsHorizontal Then
                Dim clockwiseSectionIsPositive = True
                ' After this call, the Z load is flipped again whenever clockwiseSectionIsPositive
                ' differs from the sign taken from the reference point. This keeps the load
                ' direction consistent with the orientation of the built curves.
                revitAreaLoadCurves = CreateRevitFloorCurvesList(
                    CSIAreaLoad.NumberCurvePoints,
                    planearea,
                    CSIAreaLoad.CurvePointX, CSIAreaLoad.CurvePointY, CSIAreaLoad.CurvePointz,
                    csiarcs,
                    False, Nothing, clockwiseSectionIsPositive)
                If areLoadIsHorizontal Then
                    If clockwiseSignPositive <> clockwiseSectionIsPositive Then
                        CSILoadZ = -CSILoadZ
                    End If
                End If
            Else
                ' Without arcs, the boundary is a closed polygon of straight edges through the
                ' stored points.
                revitAreaLoadCurves = CreateCurvesFromPointCoords(CSIAreaLoad.NumberCurvePoints, CSIAreaLoad.CurvePointX, CSIAreaLoad.CurvePointY, CSIAreaLoad.CurvePointz)
            End If


            ' CurveLoop.Append throws if consecutive curves do not meet end to start. Any such
            ' failure ends in the catch below with InvalidElementId.
            Dim revitAreaLoadCurveLoop = CreateCurveLoopFromCurveList(revitAreaLoadCurves)

            ' The force keeps the X and Y components as read. Only Z may have been sign-flipped
            ' above.
            Dim Cs_force = New RevitPoint(CSIAreaLoad.LoadX, CSIAreaLoad.LoadY, CSILoadZ)
            Dim loops = New List(Of CurveLoop) From {revitAreaLoadCurveLoop}
            ' The load is created from a single boundary loop, with no area load type passed.
            revitAreaLoad = AreaLoad.Create(pApplication.ActiveUIDocument.Document, loops, Cs_force, Nothing)

            Dim success As Boolean
            ' The success result is not checked, so a failure to set this parameter does not stop
            ' the load being created.
            RevitDBUtils.SetIntegerParameter(revitAreaLoad, BuiltInParameter.ALL_MODEL_INSTANCE_COMMENTS,
                            0, success)

            ' The load case is assigned only when its name was resolved. Otherwise the load keeps
            ' the case Revit assigned at creation.
            If CSILoadPatternID <> RevitElementId.InvalidElementId Then
                revitAreaLoad.LoadCaseId = CSILoadPatternID
            End If
            ' The source GUID is written only when the element has this parameter and the GUID is
            ' non-empty.
            Dim param = revitAreaLoad.get_Parameter(BuiltInParameter.OMNICLASS_CODE)
            If param IsNot Nothing AndAlso
                Not String.IsNullOrEmpty(CSIAreaLoad.GUIDS.ETABSGUID) Then
                param.Set(CSIAreaLoad.GUIDS.ETABSGUID)
            End If

            Return revitAreaLoad.Id

        Catch ex As Exception
            ' Element id 0 is passed because the failure happened before, or while, an element
            ' could be returned.
            AddWarning(ex.Message, 0, "add new area load")
            Return RevitElementId.InvalidElementId
        End Try

    End Function

    ''' <summary>
    ''' Both the revit area and the Face area use the same format inside the XML file
    ''' </summary>
    Private Function CreateCurvesFromPointCoords(numPoints As Integer, x As Double(), y As Double(), z As Double()) As List(Of Curve)

        ' Builds one line per point, and the last line joins point n back to point 1 to close the
        ' loop. Index 0 of the arrays is not read. For example, 4 points give the edges 1-2, 2-3,
        ' 3-4 and 4-1. Line.CreateBound throws when two consecutive points are too close, and that
        ' exception reaches the caller's catch.
        Dim curves = New List(Of Curve)

        For i = 1 To numPoints

            Dim p1 = New RevitPoint(x(i), y(i), z(i))
            Dim nextPtIdx = If(i = numPoints, 1, i + 1)
            Dim p2 = New RevitPoint(x(nextPtIdx), y(nextPtIdx), z(nextPtIdx))

            Dim curve As Curve = RevitLine.CreateBound(p1, p2)
            curves.Add(curve)
        Next
        Return curves
    End Function

    ''' <summary>
    ''' The curves are appended in list order, so the list must already be contiguous and end where
    ''' it starts.
    ''' </summary>
    Private Function CreateCurveLoopFromCurveList(curves As List(Of Curve)) As CurveLoop

        Dim curveLoop = New CurveLoop()
        For Each curve In curves

            curveLoop.Append(curve)

        Next

        Return curveLoop

    End Function

    ''' <summary>
    ''' Copies the load boundary into a plane area. Cloning gives independent arrays, so later edits
    ''' to the plane area cannot change the load.
    ''' </summary>
    Private Function GetAreaLoadPlaneArea(
        CSIAreaLoad As rvtAreaLoads) As rvtPlaneArea

        Dim planeArea As rvtPlaneArea
        planeArea = New rvtPlaneArea

        planeArea.NumberPoints = CSIAreaLoad.NumberCurvePoints

        planeArea.Ptx = CType(CSIAreaLoad.CurvePointX.Clone, Double())
        planeArea.Pty = CType(CSIAreaLoad.CurvePointY.Clone, Double())
        planeArea.Ptz = CType(CSIAreaLoad.CurvePointz.Clone, Double())

        ' arcNo is sized 0..NumberPoints to match the 1-based points. Each vertex's arc number is
        ' taken from ForceX at the same index, and CInt rounds half to even (2.5 becomes 2).
        ReDim planeArea.arcNo(planeArea.NumberPoints)
        For index = 1 To planeArea.NumberPoints
            planeArea.arcNo(index) = CInt(CSIAreaLoad.ForceX(index))
        Next

        Return planeArea

    End Function

#End Region

#Region "Add Lines"

    ''' <summary>
    ''' Ths routine re-creates new objects so that connectivity is broken
    ''' becuase joints were meshed in CSi
    ''' </summary>
    ''' <param name="framesToReplaceIds">The ids of the previously imported revit lines that were replaced by these new ones </param>
    Private Function AddNewLines(
        AutodeskModel As S_AutoDeskModel,
        ByRef currentListIndex As Integer,
        etabsFramesInRevit As SortedSet(Of Integer),
        framesToReplaceIds As SortedDictionary(Of Integer, RevitElementId)) As SortedDictionary(Of Integer, RevitElementId)

        ' The three warning flags are cleared before this import stage, so any warnings raised
        ' while adding frames start from a cleared state.
        StructuralColumnWarning = False
        StructuralBeamWarning = False
        StructuralBraceWarning = False

        ' The selection rule matches the area loads, but there is no zero-magnitude skip here.
        Dim newLinesToCreate As Integer = 0
        For i = 1 To AutodeskModel.NumberRevitLines
            If If(EXRFileVersionNumber < 5,
                    (AutodeskModel.RevitLines(i).ID = -1),
                    Not etabsFramesInRevit.Contains(i)) Then

                newLinesToCreate += 1
            End If
        Next

        ' Maps each line index to the id created for it. The map is returned empty when nothing
        ' qualifies, and with only the frames made so far when the user cancels.
        Dim RevitFrameElementIdsAddedForExistEtabsLines As New SortedDictionary(Of Integer, RevitElementId)

        If newLinesToCreate = 0 Then
            Return RevitFrameElementIdsAddedForExistEtabsLines
        End If

        XMLMainElementAdd("Add-New-Frame", "13", 0, Nothing, Nothing)

        Dim verticalET_Indexes_RVT_IDs As New SortedDictionary(Of XYZ, SortedDictionary(Of Double, Integer))(New DBXYZCompare(0.01))

        Dim count As Integer
        count = 0
        For i = 1 To AutodeskModel.NumberRevitLines
            If GetFormCancelled() Then
                Return RevitFrameElementIdsAddedForExistEtabsLines
            End If
            Try
                If If(EXRFileVersionNumber < 5,
                      (AutodeskModel.RevitLines(i).ID = -1),
                      Not etabsFramesInRevit.Contains(i)) Then

                    ' A line lying entirely inside another line object is skipped with a warning.
                    ' It still counts in newLinesToCreate, so the progress total can end above the
                    ' count.
                    Dim parentOfLineName = IsLineObjectWithinOtherLineObject(i, AutodeskModel)
                    If Not String.IsNullOrEmpty(parentOfLineName) Then
                        AddOmittedMemberWarning(AutodeskModel.RevitLines(i).Name,
                                    " because it is entirely within line object " & parentOfLineName)

                        Continue For
                    End If

                    Select Case AutodeskModel.RevitLines(i).LineType

                        Case 1
                            ' Adds Columns
                            Dim ET_P1 As XYZ = AutodeskModel.RevitLines(i).NodePoint1

                            ' Counts the physical number of columns
                            Dim u As Double = 0
                            Dim t As Double = 0
                            ' GetPhysicalColumn groups line i with the lines forming one physical
                            ' column and fills u and t. Nothing means no column is created for
                            ' this index.
                            Dim physicalColumn = AutodeskModel.GetPhysicalColumn(i, u, t)

                            If physicalColumn IsNot Nothing Then

                                RevitFrameElementIdsAddedForExistEtabsLines(i) = AddOneZENLELIXFrameObject(AutodeskModel, physicalColumn, u, t)
                                ' One Revit column stands for every line in the group, so the
                                ' count advances by the group size.
                                count += physicalColumn.Count
                                Dim changeDetails As String = ""
                                If framesToReplaceIds.ContainsKey(i) Then
                                    changeDetails = "to replace " & framesToReplaceIds(i).ToString()
                                End If
                                LogChange("Added Column", RevitFrameElementIdsAddedForExistEtabsLines(i), changeDetails)
                            End If

                        Case 2, 3
                            ' Adds Beams and Braces
                            Dim listOfLines As New List(Of Integer) From {
                                i
                            }
                            ' Beams (type 2) and braces (type 3) each come from a single line,
                            ' with u and t both 0.
                            RevitFrameElementIdsAddedForExistEtabsLines(i) = AddOneZENLELIXFrameObject(AutodeskModel, listOfLines, 0, 0)
                            Dim changeDetails As String = ""
                            If framesToReplaceIds.ContainsKey(i) Then
                                changeDetails = "to replace " & framesToReplaceIds(i).ToString()
                            End If
                            LogChange(If(AutodeskModel.RevitLines(i).LineType = 2, "Added Beam", "Added Brace"), RevitFrameElementIdsAddedForExistEtabsLines(i), changeDetails)
                            ' The count advances whatever id was returned, unlike the area loads,
                            ' which count only successes.
                            count += 1
                    End Select


                    sForm.lstActivity.Items(currentListIndex) =
                        "  Total Frames Added...(" _
                        & Trim(Str(count)) & "/" & Trim(Str(newLinesToCreate)) & ")"

                    sForm.lstActivity.Refresh()
                    If count Mod 25 = 0 Then Application.DoEvents()

                End If
            Catch ex As Exception
                ' An exception for one line is reported and the loop continues with the next line.
                AddWarning(ex.Message, 0, "add New structural framing")
            End Try
        Next i
        Return RevitFrameElementIdsAddedForExistEtabsLines
    End Function

#Region " routines to delete and rebuild meshed objects"

    ''' <summary>
    ''' Runs only when ColumnDeleteAndCreatedETABMeshedOnes is set. cnt starts from totalNewMembers,
    ''' so the progress numbers continue from earlier stages, and totalNewMembers returns increased
    ''' by each column created.
    ''' </summary>
    Private Sub AddNewColumnsForETABSMeshedColumns(
        AutodeskModel As S_AutoDeskModel,
        ByRef currentListIndex As Integer,
        ByRef totalNewMembers As Integer)


        If Not ColumnDeleteAndCreatedETABMeshedOnes Then
            Exit Sub
        End If

        Dim p2 As Integer
        StructuralColumnWarning = False

        ' The array is sized for 1-based line indices. It marks pieces already rebuilt so that a
        ' later line in the same group is not built twice.
        Dim meshedLineProcessed(AutodeskModel.NumberRevitLines) As Boolean

        XMLMainElementAdd("Add-New-Frame", "13", 0, Nothing, Nothing)

        Dim cnt As Integer
        cnt = totalNewMembers
        For p1 = 1 To AutodeskModel.NumberRevitLines
            If GetFormCancelled() Then Exit For
            Try
                If AutodeskModel.RevitLines(p1).LineType = 1 AndAlso Not meshedLineProcessed(p1) Then
                    ' A one-element default array has Count 1, so a line without a Revit GUID is
                    ' never rebuilt.
                    Dim meshedColumn(0) As Integer

                    If Not String.IsNullOrEmpty(AutodeskModel.RevitLines(p1).GUIDS.RevitGUID) Then
                        meshedColumn = FindMeshedLines(AutodeskModel, AutodeskModel.RevitLines(p1).GUIDS.RevitGUID)
                    End If

                    ' Element 0 is skipped, so Count > 2 means at least two pieces. For example, a
                    ' returned array of length 4 rebuilds the lines at positions 1 to 3 as
                    ' separate columns.
                    If meshedColumn.Count > 2 Then
                        For p2 = 1 To meshedColumn.Count - 1
                            meshedLineProcessed(meshedColumn(p2)) = True
                            Dim listOfLines As New List(Of Integer) From {meshedColumn(p2)}
                            Dim revitFrameId As RevitElementId = AddOneZENLELIXFrameObject(AutodeskModel, listOfLines, 0, 0)
                            If revitFrameId <> RevitElementId.InvalidElementId Then
                                cnt += 1
                                totalNewMembers += 1
                                LogChange("Added Column", revitFrameId, "")
                            End If

                        Next
                    End If
                    ' The starting line is marked even when it had no group, so the outer loop
                    ' never revisits it.
                    meshedLineProcessed(p1) = True
                    sForm.lstActivity.Items(currentListIndex) =
                        "  Total Frames Added...(" _
                        & Trim(Str(cnt)) & "/" & Trim(Str(totalNewMembers)) & ")"
                    sForm.lstActivity.Refresh()
                    If cnt Mod 25 = 0 Then Application.DoEvents()

                End If
            Catch ex As Exception
                AddWarning(ex.Message, 0, " add new columns to replace meshed coluns")
            End Try
        Next p1

    End Sub

    ''' <summary>
    ''' Follows the column pattern for walls. Groups are looked up only for walls with an ID above
    ''' 0, and the progress line is refreshed for every unprocessed wall, not only for rebuilt ones.
    ''' </summary>
    Private Sub AddNewWallsForETABSMeshedWalls(
            AutoDeskModel As S_AutoDeskModel,
            ByRef currentListIndex As Integer,
            ByRef totalNewMembers As Integer)
        If Not WallDeleteAndCreatedETABMeshedOnes Then
            Exit Sub
        End If
        Dim meshedWallProcessed(AutoDeskModel.NumberRevitWalls) As Boolean


        Dim cnt As Integer
        Dim meshedWall() As Integer
        Dim p2 As Integer
        cnt = totalNewMembers
        XMLMainElementAdd("Add-New-Wall", "15", 0, Nothing, Nothing)

        For p1 = 1 To AutoDeskModel.NumberRevitWalls

            If GetFormCancelled() Then Exit For
            If meshedWallProcessed(p1) Then Continue For

            Try
                ' Resetting to a single element stops a group found for the previous wall from
                ' being reused when this wall has no lookup.
                ReDim meshedWall(0)

                If AutoDeskModel.RevitWalls(p1).ID > 0 Then
                    meshedWall = FindMeshedWalls(AutoDeskModel, AutoDeskModel.RevitWalls(p1).GUIDS.RevitGUID)
                End If

                If meshedWall.Count > 2 Then
                    For p2 = 1 To meshedWall.Count - 1
                        meshedWallProcessed(meshedWall(p2)) = True
                        ' Each piece is built from its own model wall record and index, together
                        ' with the shared arc list.
                        Dim revitWallId As RevitElementId = AddOneZENLELIXWall(AutoDeskModel, AutoDeskModel.RevitWalls(meshedWall(p2)), AutoDeskModel.RevitArcs, meshedWall(p2))
                        If revitWallId <> RevitElementId.InvalidElementId Then
                            cnt += 1
                            totalNewMembers += 1
                            LogChange("Added Wall", revitWallId, "")
                        End If
                    Next
                End If

                meshedWallProcessed(p1) = True

                sForm.lstActivity.Items(currentListIndex) =
                    "  Total Walls Added...(" _
                    & Trim(Str(cnt)) & "/" & Trim(Str(totalNewMembers)) & ")"

                sForm.lstActivity.Refresh()
                If cnt Mod 25 = 0 Then Application.DoEvents()

            Catch ex As Exception
                AddWarning(ex.Message, 0, "add new walls to replace meshed walls")
            End Try
        Next p1

    End Sub

    ''' <summary>
    ''' Follows the wall pattern for floors. Note that AddOneZENLELIXFloor takes the piece index
    ''' before the arc list.
    ''' </summary>
    Private Sub AddNewFloorsForETABSMeshedFloors(
        AutodeskModel As S_AutoDeskModel,
        ByRef currentListIndex As Integer,
        ByRef totalNewMembers As Integer)

        If Not FloorDeleteAndCreatedETABMeshedOnes Then
            Exit Sub
        End If

        XMLMainElementAdd("Add-New-Floor", "14", 0, Nothing, Nothing)

        Dim meshedFloorProcessed(AutodeskModel.NumberRevitFloors) As Boolean

        Dim cnt As Integer
        Dim meshedFloor() As Integer
        Dim p2 As Integer
        cnt = totalNewMembers
        For p1 = 1 To AutodeskModel.NumberRevitFloors

            If GetFormCancelled() Then Exit For
            If meshedFloorProcessed(p1) Then Continue For

            Try

                ReDim meshedFloor(0)

                If AutodeskModel.RevitFloors(p1).ID > 0 Then
                    ' Only floors with an ID above 0 are looked up. The others keep the
                    ' one-element array and are not rebuilt.
                    meshedFloor = FindMeshedFloors(AutodeskModel, AutodeskModel.RevitFloors(p1).GUIDS.RevitGUID)
                End If

                If meshedFloor.Count > 2 Then
                    For p2 = 1 To meshedFloor.Count - 1
                        meshedFloorProcessed(meshedFloor(p2)) = True
                        Dim revitFloorId As RevitElementId = AddOneZENLELIXFloor(AutodeskModel, AutodeskModel.RevitFloors(meshedFloor(p2)), meshedFloor(p2), AutodeskModel.RevitArcs)
                        If revitFloorId <> RevitElementId.InvalidElementId Then
                            cnt += 1
                            totalNewMembers += 1
                            LogChange("Added Floor", revitFloorId, "")
                        End If
                    Next
                End If

                meshedFloorProcessed(p1) = True

                sForm.lstActivity.Items(currentListIndex) =
                    "  Total Floors Added...(" _
                    & Trim(Str(cnt)) & "/" & Trim(Str(totalNewMembers)) & ")"

                sForm.lstActivity.Refresh()
                If cnt Mod 25 = 0 Then Application.DoEvents()
            Catch ex As Exception
                AddWarning(ex.Message, 0, " add new floors to replace meshed floors")
            End Try
        Next

    End Sub

    ''' <summary>
    ''' Only line types 2 and 3 are handled. The log label for every piece comes from the type of
    ''' line p1, the line that found the group.
    ''' </summary>
    Private Sub AddNewBeamsBracesForETABSMeshedBeamsBraces(
        AutodeskModel As S_AutoDeskModel,
        ByRef currentListIndex As Integer,
        ByRef totalNewMembers As Integer)

        If Not BeamBraceDeleteAndCreatedETABMeshedOnes Then
            Exit Sub
        End If

        XMLMainElementAdd("Add-New-Frame", "13", 0, Nothing, Nothing)
        StructuralColumnWarning = False


        Dim meshedLineProcessed(AutodeskModel.NumberRevitLines) As Boolean
        Dim cnt As Integer
        Dim meshedLine() As Integer
        Dim p2 As Integer


        cnt = totalNewMembers
        For p1 = 1 To AutodeskModel.NumberRevitLines
            If GetFormCancelled() Then Exit For
            Try
                Select Case AutodeskModel.RevitLines(p1).LineType
                    Case 2, 3
                        ' A line already rebuilt as part of an earlier group is skipped, and its
                        ' progress is not reported again.
                        If Not meshedLineProcessed(p1) Then

                            ReDim meshedLine(0)

                            If Not String.IsNullOrEmpty(AutodeskModel.RevitLines(p1).GUIDS.RevitGUID) Then
                                meshedLine = FindMeshedLines(AutodeskModel, AutodeskModel.RevitLines(p1).GUIDS.RevitGUID)
                            End If

                            If meshedLine.Count > 2 Then
                                For p2 = 1 To meshedLine.Count - 1
                                    meshedLineProcessed(meshedLine(p2)) = True
                                    Dim listOfLines As New List(Of Integer) From {meshedLine(p2)}
                                    Dim revitFrameId As RevitElementId = AddOneZENLELIXFrameObject(AutodeskModel, listOfLines, 0, 0)
                                    If revitFrameId <> RevitElementId.InvalidElementId Then
                                        cnt += 1
                                        totalNewMembers += 1
                                        LogChange(If(AutodeskModel.RevitLines(p1).LineType = 2,
                                                     "Added Beam",
                                                     "Added Brace"),
                                                  revitFrameId, "")
                                    End If
                                Next
                            End If

                            meshedLineProcessed(p1) = True

                            sForm.lstActivity.Items(currentListIndex) =
                                "  Total Frames Added...(" _
                                & Trim(Str(cnt)) & "/" & Trim(Str(totalNewMembers)) & ")"

                            sForm.lstActivity.Refresh()
                            If cnt Mod 25 = 0 Then Application.DoEvents()

                        End If

                End Select
            Catch ex As Exception
                AddWarning(ex.Message, 0, " add new framing to replace meshed line objects")
            End Try
        Next p1

    End Sub

#End Region

#End Region

    ''' <summary>
    ''' Decides what should happen to an existing Revit wall and reports the decision through
    ''' moveIt, replaceIt and eraseIt. It returns the model wall indices matched to the wall, or
    ''' Nothing when the wall is erased, unmatched or fails.
    ''' </summary>
    Private Function UpdateOneRevitWall(
        AutodeskModel As S_AutoDeskModel,
        w As RevitWall,
        ByRef moveIt As Boolean,
        ByRef replaceIt As Boolean,
        ByRef eraseIt As Boolean,
        ByRef displacement As XYZ) As List(Of Integer)

        Dim analyticalModel As AnalyticalModel = Nothing
        Try
            ' A wall whose analytical model cannot be read is flagged for erasure.
            analyticalModel = w.GetAnalyticalModel()
        Catch ex As Exception
            eraseIt = True
            Return Nothing
        End Try

        Try
            Dim guid As String = RetrieveETABSGUID(w, False)
            Dim foundMeshedWall As Boolean
            ' The wall is matched by element id, unique id and GUID. foundMeshedWall reports that
            ' the wall corresponds to several model pieces.
            Dim index As Integer = AutodeskModel.GetRevitWallIndex(
                    w.Id.IntegerValue,
                    w.UniqueId,
                    guid,
                    foundMeshedWall)

            Dim listOfWallIndices As List(Of Integer) = Nothing
            If foundMeshedWall Then

                listOfWallIndices = AutodeskModel.FindMeshedWalls(w.Id.IntegerValue, w.UniqueId, guid)

                ' When geometry is imported and meshed walls are rebuilt, the wall is replaced by
                ' its pieces. Otherwise processing continues with the group, but without any
                ' geometry check.
                If ImportGeometry And WallDeleteAndCreatedETABMeshedOnes Then
                    replaceIt = True
                    Return listOfWallIndices
                End If

            ElseIf ImportGeometry AndAlso AutodeskModel.wasWallErased(index, w.Id.IntegerValue, w.UniqueId, guid) Then

                eraseIt = True
                Return Nothing

            End If

            ' With no matching model wall, no flag is set and the caller gets Nothing.
            If index = 0 Then

                Return Nothing

            End If

            If listOfWallIndices Is Nothing Then
                listOfWallIndices = New List(Of Integer) From {index}
            End If

            If ImportGeometry And Not foundMeshedWall Then

                Try

                    If AutodeskModel.RevitWalls(index).isRectangularWall Then

                        Dim newStartPoint = AutodeskModel.RevitWalls(index).rectangularWallStartPoint
                        Dim newEndPoint = AutodeskModel.RevitWalls(index).rectangularWallEndPoint
                        ' A result without a value means the move could not be judged, so the wall
                        ' is erased.
                        Dim w_moveIt = wasWallMoved(analyticalModel, AutodeskModel.RevitWalls(index), displacement)
                        If Not w_moveIt.HasValue Then
                            eraseIt = True
                            Return Nothing
                        End If
                        moveIt = w_moveIt.Value

                    ElseIf AutodeskModel.RevitWalls(index).isArcWall Then

                        ' An arc number of 0 means no arc, and the wall is then never flagged as
                        ' moved.
                        Dim new_arc = AutodeskModel.RevitWalls(index).lowestArcNo
                        Dim locationObj = w.Location
                        If TypeOf locationObj Is LocationCurve Then
                            Dim locationCurve = TryCast(locationObj, LocationCurve)
                            If new_arc > 0 AndAlso Not SameArcLocation(locationCurve.Curve, AutodeskModel.RevitArcs(new_arc), displacement) Then
                                moveIt = True
                            End If
                        End If

                    Else

                        If AutodeskModel.RevitWalls(index).isVerticalWall Then

                            Try
                                With AutodeskModel.RevitWalls(index)
                                    ' A vertical wall whose outline no longer matches the
                                    ' analytical model is replaced rather than moved.
                                    If wasAreaMoved(analyticalModel, .NumberPoints, Nothing, .X, .Y, .Z, AutodeskModel.RevitArcs) Then
                                        replaceIt = True
                                        Return listOfWallIndices
                                    End If
                                End With
                            Catch ex As Exception
                                ' This inner catch only warns, so the design update below still
                                ' runs.
                                AddWarning("Analytical model not available", w.Id.IntegerValue, "Update Revit Wall location")
                            End Try

                        Else
                            ' Slanted walls keep their location and only get a warning.
                            AddWarning("", w.Id.IntegerValue, "Location of slanted wall not updated")
                        End If

                    End If

                Catch ex As Exception
                    ' Any other failure while checking geometry flags the wall for erasure.
                    eraseIt = True
                    Return Nothing
                End Try

            End If
            ' Unmeshed walls take their section from the matched model wall. Meshed walls use the
            ' index chosen in MappedWalls, and only when that index is above 0.
            If ImportDesigns Then
                If Not foundMeshedWall Then
                    UpdateWallThicknessAndSection(AutodeskModel, w, AutodeskModel.RevitWalls(index), True)
                Else
                    If MappedWalls.ContainsKey(w.Id.IntegerValue) Then
                        Dim newLead As Integer = MappedWalls(w.Id.IntegerValue).ETABSSelectedindex
                        If newLead > 0 Then
                            UpdateWallThicknessAndSection(AutodeskModel, w, AutodeskModel.RevitWalls(newLead), True)
                        End If
                    End If
                End If
            End If
            Return listOfWallIndices

        Catch ex As Exception

            ' An unexpected error is reported against this wall, and the caller gets Nothing with
            ' no flag set by this catch.
            AddWarning(ex.Message, w.Id.IntegerValue, "update wall")
            Return Nothing

        End Try

    End Function

End Module
