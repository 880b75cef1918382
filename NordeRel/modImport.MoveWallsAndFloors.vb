' Moves existing Revit walls, wall openings, floors, floor openings and framing elements toward
' the geometry held in an S_AutoDeskModel, and decides for each element whether it is moved in
' place, replaced or erased. MoveRevitWalls runs MoveRevitWall over a batch, logs each move and
' collects the walls that could not move. Each UpdateOne... function matches a Revit element to
' model indices through its element id, UniqueId and stored GUID, then compares point sets built
' with a 0.01 DBXYZCompare comparer to detect change. Results go back through ByRef flags (moveIt,
' replaceIt, eraseIt) and returned index lists for the caller to act on. The module-level switches
' ImportGeometry and ImportDesigns decide whether geometry changes or section, material and
' parameter updates run; element edits here need a Revit transaction, which these routines do not
' open themselves.
Imports System.Windows.Forms
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.ApplicationServices
Imports REX.Common

Partial Module modImport

    'ZenleLix Form status window

    Friend Sub MoveRevitWalls(ByVal AutodeskModel As S_AutoDeskModel, _
                                              ByVal wallsToMoveIds As SortedDictionary(Of Integer, Integer), _
                                              ByVal WallDisplacements As SortedDictionary(Of Integer, XYZ), _
                                              ByVal wallsWontMove As SortedDictionary(Of Integer, Integer))
        ' Missing or empty input exits before any counter or status-window text is touched.
        If wallsToMoveIds Is Nothing OrElse wallsToMoveIds.Count = 0 Then Exit Sub

        Dim iMoving As Integer = 0
        ' iToMove is the denominator in the progress text, so it counts every entry, including
        ' entries skipped below because their value is not positive.
        Dim iToMove As Integer = wallsToMoveIds.Count

        ' Keys are Revit wall element ids and values are indices into AutodeskModel.RevitWalls; a
        ' value of zero or less means no model wall, and that entry is neither moved nor recorded
        ' as failed.
        For Each PWPair As KeyValuePair(Of Integer, Integer) In wallsToMoveIds
            Dim orgrevitWallId As Integer = PWPair.Key
            Dim msId As New ElementId(orgrevitWallId)
            Dim ZenleLixWallId As Integer = PWPair.Value

            If ZenleLixWallId > 0 Then
                Dim ok As Boolean = MoveRevitWall(msId, AutodeskModel.RevitWalls(ZenleLixWallId), AutodeskModel.RevitArcs)
                ' A failed move is recorded in wallsWontMove under the Revit id for the caller;
                ' the indexer adds the entry or overwrites an existing one.
                If ok = False Then
                    wallsWontMove(orgrevitWallId) = ZenleLixWallId
                Else
                    ' A default XYZ is the zero vector, so a wall with no entry in
                    ' WallDisplacements is logged with zero displacement.
                    Dim displacement As XYZ = New XYZ
                    If WallDisplacements.ContainsKey(orgrevitWallId) Then displacement = WallDisplacements(orgrevitWallId)
                    modLogFile.LogMove("Wall", msId, displacement)
                    iMoving = iMoving + 1
                    If Not sForm Is Nothing Then
                        ' Assigning Items(7) needs the activity list to already hold at least
                        ' eight rows. Str puts a leading space before positive numbers, hence the
                        ' Trim; after 3 of 10 walls the row reads "  Total Walls Moved...(3/10)".
                        sForm.lstActivity.Items(7) = "  Total Walls Moved...(" & Trim(Str(iMoving)) & "/" & iToMove.ToString & ")"
                        sForm.lstActivity.Refresh()
                    End If

                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Rewrites the wall's location curve from the model wall: a straight line for rectangular
    ''' walls or an arc from CreateWallBaseArc for arc walls. It returns False when the element
    ''' stays pinned, is not a Wall, or any step throws (including a missing element). It returns
    ''' True when the location is not a LocationCurve or the wall is neither kind, even though
    ''' nothing changed then.
    ''' </summary>
    Friend Function MoveRevitWall(ByVal elementId As ElementId, ByVal ZENLELIXWall As rvtWalls, _
                                                 ByVal zenlelixArcs() As rvtArcs) As Boolean
        Try

            Dim element As Element = pApplication.ActiveUIDocument.Document.GetElement(elementId)
            ' Unpinning is tried first and Pinned is read again afterwards; a wall that is still
            ' pinned is reported as not moved rather than edited.
            If element.Pinned Then
                element.Pinned = False
            End If
            If element.Pinned Then
                Return False
            End If
            Dim elementAsWall As Wall = TryCast(element, Wall)
            If elementAsWall Is Nothing Then
                Return False
            End If
            If ZENLELIXWall.isRectangularWall Then

                Dim startPoint As XYZ = ZENLELIXWall.rectangularWallStartPoint
                Dim endPoint As XYZ = ZENLELIXWall.rectangularWallEndPoint
                Dim wallLocation As Location = element.Location
                If TypeOf wallLocation Is LocationCurve Then
                    Dim wallLocationCurve As LocationCurve = TryCast(wallLocation, LocationCurve)
                    'Somehow the original orientation was different
                    If Not PointsMatchCurveOrientation(startPoint, endPoint, wallLocationCurve.Curve) Then
                        Dim midPoint As XYZ = startPoint
                        startPoint = endPoint
                        endPoint = midPoint
                    End If

                    ' Line.CreateBound throws when the two points are too close together; the
                    ' Catch below turns that into a False result.
                    Dim newCurve As Line = Line.CreateBound(startPoint, endPoint)
                    wallLocationCurve.Curve = newCurve
                End If

            ElseIf ZENLELIXWall.isArcWall Then
                'if we made arc walls,make them arcs
                Dim minArcNum As Integer = ZENLELIXWall.lowestArcNo
                Dim wallLocation As Location = element.Location
                If TypeOf wallLocation Is LocationCurve Then
                    Dim wallLocationCurve As LocationCurve = TryCast(wallLocation, LocationCurve)

                    ' The arc comes from the model wall together with the shared arc table, so the
                    ' wall's new base follows the model's arc definition.
                    Dim newCurve As Arc = CreateWallBaseArc(ZENLELIXWall, zenlelixArcs)
                    wallLocationCurve.Curve = newCurve
                End If
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Finds the model wall that owns the opening and resets the opening's location line to that
    ''' wall's rectangular start and end points when they differ. The function is typed Integer, so
    ''' each Return False gives 0; callers see 0 for erased, unmatched or failed openings, and the
    ''' wall index otherwise.
    ''' </summary>
    Private Function UpdateOneRevitWallOpening(ByVal AutodeskModel As S_AutoDeskModel, ByVal op As Opening, ByRef eraseIt As Boolean) As Integer

        Try
            Dim etabsGUID As String = RetrieveETABSGUID(op, True)

            Dim revitWallIndex As Integer = AutodeskModel.GetRevitWallOpeningIndex(op.Id.IntegerValue, op.UniqueId, etabsGUID)
            ' The erase test runs before the zero-index test, so an opening whose wall was erased
            ' gets eraseIt even when no wall index was found.
            If AutodeskModel.wasWallErased(revitWallIndex, op.Id.IntegerValue, op.UniqueId, etabsGUID) Then
                eraseIt = True
                Return False
            End If
            If revitWallIndex = 0 Then
                Return False
            End If

            ' The opening is aligned to the whole wall line from the rectangular wall points, not
            ' to its own ends.
            Dim zenlelixStartPoint As XYZ = AutodeskModel.RevitWalls(revitWallIndex).rectangularWallStartPoint
            Dim zenlelixEndPoint As XYZ = AutodeskModel.RevitWalls(revitWallIndex).rectangularWallEndPoint
            Dim opLocation As Location = op.Location
            If TypeOf opLocation Is LocationCurve Then
                Dim openingLocationCurve As LocationCurve = TryCast(opLocation, LocationCurve)
                Dim displacement As XYZ = New XYZ(0, 0, 0)
                Dim openingSameAsWall As Boolean

                ' Only when SameCurveLocation reports a different location is the opening's curve
                ' replaced, so openings already in place are left untouched.
                If SameCurveLocation(AutodeskModel, openingLocationCurve.Curve, zenlelixStartPoint, zenlelixEndPoint, 0, openingSameAsWall, displacement) = False Then

                    If op.Pinned Then
                        op.Pinned = False
                    End If

                    ' Pinned is checked again after the unpin attempt; a still-pinned opening is
                    ' only logged as a warning and keeps its old location.
                    If op.Pinned = False Then

                        Dim newCurve As Line = Line.CreateBound(zenlelixStartPoint, zenlelixEndPoint)
                        openingLocationCurve.Curve = newCurve
                    Else
                        modLogFile.AddWarning("its being pinned", op.Id.IntegerValue, "move wall opening")
                    End If
                End If

            End If

            ' The wall index is returned whether or not the opening moved, and also when its
            ' location is not a LocationCurve.
            Return revitWallIndex
        Catch ex As Exception
            modLogFile.AddWarning(ex.Message, op.Id.IntegerValue, " move wall opening")
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Resolves a Revit floor to the model floor indices it stands for and returns them: the meshed
    ''' list for a meshed floor, otherwise a one-item list. It returns Nothing when the floor was
    ''' erased, has no match or an error is logged. replaceIt is set when a meshed floor is to be
    ''' recreated or when the analytical outline differs from the model outline.
    ''' </summary>
    Private Function UpdateOneRevitFloor(ByVal AutodeskModel As S_AutoDeskModel, ByVal f As Floor, _
                                  ByRef replaceIt As Boolean, ByRef eraseIt As Boolean) As List(Of Integer)

        Try
            Dim etabsGUID As String = RetrieveETABSGUID(f, False)

            Dim isMeshedArea As Boolean
            Dim revitFloorIndex As Integer = AutodeskModel.GetRevitFloorIndex(f.Id.IntegerValue, f.UniqueId, etabsGUID, isMeshedArea)
            Dim meshedAreas As List(Of Integer) = Nothing
            ' A meshed floor is one Revit floor that matches several model floors; with
            ' ImportGeometry and FloorDeleteAndCreatedETABMeshedOnes both set, it is flagged for
            ' replacement at once and skips every later update.
            If isMeshedArea Then
                '9/12/2014 must flag it for create mesh reaplce later
                meshedAreas = AutodeskModel.FindMeshedFloors(f.Id.IntegerValue, f.UniqueId, etabsGUID)
                If ImportGeometry And FloorDeleteAndCreatedETABMeshedOnes = True Then
                    replaceIt = True
                    Return meshedAreas
                End If
            Else

                ' The erase test applies only to floors that are not meshed, and only while
                ' geometry is imported.
                If ImportGeometry = True AndAlso AutodeskModel.wasFloorErased(revitFloorIndex, f.Id.IntegerValue, f.UniqueId, etabsGUID) Then
                    eraseIt = True
                    Return Nothing
                End If
            End If

            ' A zero index returns Nothing for meshed floors too, discarding the meshed list found
            ' above.
            If revitFloorIndex = 0 Then
                Return Nothing
            End If
            If meshedAreas Is Nothing Then
                ' A floor that is not meshed is represented by its own single index.
                meshedAreas = New List(Of Integer) From {revitFloorIndex}
            End If

            'The following is for geometry
            If ImportGeometry Then
                ' 3/23/2015 use analytical models where possible

                Try

                    ' Errors inside this inner Try only log a warning, so section updates below
                    ' still run. A missing or disabled analytical model is logged, and
                    ' wasAreaMoved then returns False for it, so no replacement follows.
                    Dim aModel As [Structure].AnalyticalModel = f.GetAnalyticalModel
                    If aModel Is Nothing OrElse aModel.IsEnabled() = False Then
                        modLogFile.AddWarning("Analytical model not available", f.Id.IntegerValue, "Update Revit Floor location")
                    End If
                    With AutodeskModel.RevitFloors(revitFloorIndex)
                        ' The outline comparison uses the record at revitFloorIndex even for
                        ' meshed floors; any difference flags replacement and returns before the
                        ' section update.
                        If wasAreaMoved(aModel, .NumberPoints, .FirstArea, .X, .y, .z, AutodeskModel.RevitArcs) Then
                            replaceIt = True
                            Return meshedAreas
                        End If
                    End With
                Catch ex As Exception
                    modLogFile.AddWarning("Analytical model not available", f.Id.IntegerValue, "Update Revit Floor location")
                End Try
            End If
            'The following is for section assignment- 3/20/2015 only do so for loaded families that were located and assigned a revit object ID
            If ImportDesigns Then
                ' A floor that is not meshed takes direction, thickness and section from its own
                ' record; a meshed floor uses the index chosen in MappedFloors, and only when that
                ' index is positive.
                If isMeshedArea = False Then
                    UpdateFloorDirectionThicknessAndSection(AutodeskModel, f, AutodeskModel.RevitFloors(revitFloorIndex), True)

                ElseIf MappedFloors.ContainsKey(f.Id.IntegerValue) Then
                    Dim ifloor As Integer = MappedFloors(f.Id.IntegerValue).ETABSSelectedindex
                    If ifloor > 0 Then UpdateFloorDirectionThicknessAndSection(AutodeskModel, f, AutodeskModel.RevitFloors(ifloor), True)
                End If
            End If

            Return meshedAreas
        Catch ex As Exception
            ' The message is logged and Nothing returned, so the caller gets neither indices nor a
            ' replacement for this floor.
            modLogFile.AddWarning(ex.Message, f.Id.IntegerValue, "update floor")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Compares the analytical model's lower-left and upper-right corners with the model wall's
    ''' start and end. It returns Nothing when a corner cannot be found, False when both pairs
    ''' match, and True otherwise with displacement set from the two corner offsets. The match holds
    ''' only with start paired to lower-left and end to upper-right; the other pairing counts as
    ''' moved.
    ''' </summary>
    Private Function wasWallMoved(ByVal am As [Structure].AnalyticalModel, ByVal zenlelixWall As rvtWalls, ByRef displacement As XYZ) As Boolean?
        Dim zenlelixStart As XYZ = zenlelixWall.rectangularWallStartPoint
        Dim zenlelixEnd As XYZ = zenlelixWall.rectangularWallEndPoint
        Dim aSet As SortedSet(Of XYZ) = GetAnalyticalModelCharacteristicXYZs(am)
        Dim lowerLeftCorner As XYZ = GetLowerLeftCorner(aSet)
        Dim upperRightCorner As XYZ = GetUpperRightCorner(aSet)

        ' Return Nothing in a Boolean? function yields a null result, which is distinct from
        ' False.
        If lowerLeftCorner Is Nothing Or upperRightCorner Is Nothing Then Return Nothing

        If lowerLeftCorner.IsAlmostEqualTo(zenlelixStart) And upperRightCorner.IsAlmostEqualTo(zenlelixEnd) Then
            Return False
        End If
        ' Each offset is analytical point minus model point; a lower-left corner at (11,0,0)
        ' against a start at (10,0,0) gives (1,0,0), and MidPointXYZ combines the two offsets into
        ' one displacement.
        Dim startDisplacement As XYZ = lowerLeftCorner - zenlelixStart
        Dim endDisplacement As XYZ = upperRightCorner - zenlelixEnd
        displacement = MidPointXYZ(startDisplacement, endDisplacement)
        Return True

    End Function

    ''' <summary>
    ''' Reports whether the analytical outline of an area differs from the model outline, by
    ''' comparing the two sets of characteristic points. A missing or disabled analytical model, or
    ''' any exception, returns False, so a failure never triggers a replacement.
    ''' </summary>
    Private Function wasAreaMoved(ByVal am As [Structure].AnalyticalModel, ByVal numPnts As Integer, ByVal area As rvtPlaneArea, _
                    ByVal x() As Double, ByVal y() As Double, ByVal z() As Double, ByVal zenlelixArcs() As rvtArcs) As Boolean

        Try
            If am Is Nothing OrElse am.IsEnabled() = False Then Return False
            ' Both sets use the same tolerance comparer, and SetEquals ignores order, so the
            ' vertex a loop starts from does not matter.
            Dim arevitXYZSet As SortedSet(Of XYZ) = GetAnalyticalModelCharacteristicXYZs(am)
            Dim aZenleLixXYZSet As SortedSet(Of XYZ) = rvtAreaCharacteristicDBXYZs(numPnts, area, _
                                            x, y, z, zenlelixArcs)
            Return Not arevitXYZSet.SetEquals(aZenleLixXYZSet)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds the point signature of an analytical model: ConnectAreaCurves chains the active
    ''' curves into loops, and only the first loop is used. Each curve adds its start point and each
    ''' arc also adds its center, so a square gives four points and a square with one arced side
    ''' gives five. Points the 0.01 comparer treats as equal are stored once.
    ''' </summary>
    Private Function GetAnalyticalModelCharacteristicXYZs(ByVal aModel As [Structure].AnalyticalModel) As SortedSet(Of XYZ)
        Dim aShape As List(Of List(Of CurveAndStartPoint)) = ConnectAreaCurves(aModel.GetCurves([Structure].AnalyticalCurveType.ActiveCurves))
        Dim analyticalCoordinates As New SortedSet(Of XYZ)(New DBXYZCompare(0.01))
        ' With no loops the set is empty, and comparing it with a non-empty model set reports a
        ' difference.
        If aShape Is Nothing OrElse aShape.Count = 0 Then
            Return analyticalCoordinates
        End If

        For Each tPair As CurveAndStartPoint In aShape(0)

            analyticalCoordinates.Add(tPair.mstartPoint)

            If TypeOf (tPair.mCurve) Is Arc Then
                Dim anArc As Arc = TryCast(tPair.mCurve, Arc)
                analyticalCoordinates.Add(anArc.Center)
            End If

        Next
        Return analyticalCoordinates
    End Function

    ''' <summary>
    ''' Decides whether a Revit floor opening still matches every model opening it maps to. Erased
    ''' openings set eraseIt and return Nothing; the first model opening whose points differ sets
    ''' replaceIt. The matched index list is returned in both the replace and the unchanged case,
    ''' and Nothing when there is no match or an error is logged.
    ''' </summary>
    Private Function UpdateOneRevitFloorOpening(ByVal AutodeskModel As S_AutoDeskModel, ByVal op As Opening, ByRef replaceIt As Boolean, ByRef eraseIt As Boolean) As List(Of Integer)

        Try
            Dim etabsGUID As String = RetrieveETABSGUID(op, True)
            ' The erase test runs before the index lookup and only while geometry is imported.
            If ImportGeometry AndAlso AutodeskModel.wasFloorOpeningErased(op.UniqueId, etabsGUID) Then
                eraseIt = True
                Return Nothing
            End If
            Dim revitFloorOpeningIndices As List(Of Integer) = AutodeskModel.GetRevitFloorOpeningIndices(op.Id.IntegerValue, op.UniqueId, etabsGUID)
            If revitFloorOpeningIndices Is Nothing OrElse revitFloorOpeningIndices.Count = 0 Then
                Return Nothing
            End If

            Dim curveArray As CurveArray
            ' Boundary curves are preferred; when they are missing, the corner points from
            ' BoundaryRect are used, and when both are missing the opening is skipped with a
            ' warning.
            curveArray = op.BoundaryCurves

            ' 3/9/2015 some irregular floor openings (circle(?)) do not have associated boundary curves
            ' in which case try to get the corner points

            If curveArray Is Nothing AndAlso op.BoundaryRect Is Nothing Then
                modLogFile.AddWarning("Opening boundary curves are not available", op.Id.IntegerValue, "move floor opening")
                Return Nothing
            End If
            Dim zenlelixFloorOpeningPoints As SortedSet(Of XYZ)
            If curveArray Is Nothing Then
                zenlelixFloorOpeningPoints = GetBoundaryRectSpecificXYZs(op.BoundaryRect)
            Else
                zenlelixFloorOpeningPoints = GetCurvesSpecificXYZs(curveArray)
            End If
            ' An opening matching more than one model opening is compared in plan only: both sides
            ' are flattened to Z = 0, so matches on floors at different elevations can still
            ' agree.
            If revitFloorOpeningIndices.Count > 1 Then
                zenlelixFloorOpeningPoints = FlattenSetOfXYZs(zenlelixFloorOpeningPoints)

            End If
            For Each iOPening As Integer In revitFloorOpeningIndices
                Dim floor As rvtFloors = AutodeskModel.RevitFloors(iOPening)
                ' The model points are built with an empty rvtPlaneArea, unlike wasAreaMoved,
                ' which passes the floor's FirstArea.
                Dim floorPoints As SortedSet(Of XYZ) = rvtAreaCharacteristicDBXYZs(floor.NumberPoints, New rvtPlaneArea, _
                                         floor.X, floor.y, floor.z, AutodeskModel.RevitArcs)
                If revitFloorOpeningIndices.Count > 1 Then
                    floorPoints = FlattenSetOfXYZs(floorPoints)

                End If

                ' The loop stops at the first mismatch; later model openings are not checked once
                ' replacement is decided.
                If zenlelixFloorOpeningPoints.SetEquals(floorPoints) = False Then
                    replaceIt = True
                    Return revitFloorOpeningIndices
                End If
            Next

            Return revitFloorOpeningIndices

        Catch ex As Exception
            modLogFile.AddWarning(ex.Message, op.Id.IntegerValue, "move floor opening")
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Drops each point's height, so points that differ only in Z collapse into one; (1,2,3) and
    ''' (1,2,7) both become (1,2,0). A Nothing input gives Nothing back.
    ''' </summary>
    Private Function FlattenSetOfXYZs(ByVal points As SortedSet(Of XYZ)) As SortedSet(Of XYZ)
        If points Is Nothing Then Return Nothing
        Dim flattenedPoints As New SortedSet(Of XYZ)(New DBXYZCompare(0.01))
        For Each p As XYZ In points
            flattenedPoints.Add(New XYZ(p.X, p.Y, 0))
        Next
        Return flattenedPoints
    End Function
    ''' <summary>
    ''' Copies the BoundaryRect points into a tolerance set so they compare the same way as
    ''' curve-derived points.
    ''' </summary>
    Private Function GetBoundaryRectSpecificXYZs(ByVal br As IList(Of XYZ)) As SortedSet(Of XYZ)
        Dim openingLocations As New SortedSet(Of XYZ)(New DBXYZCompare(0.01))
        For ix As Integer = 0 To br.Count - 1
            openingLocations.Add(br.Item(ix))
        Next

        Return openingLocations
    End Function

    ''' <summary>
    ''' Adds both ends of each curve plus arc centers; a shared end of two joined curves is stored
    ''' once because of the comparer.
    ''' </summary>
    Private Function GetCurvesSpecificXYZs(ByVal curves As CurveArray) As SortedSet(Of XYZ)
        Dim openingLocations As New SortedSet(Of XYZ)(New DBXYZCompare(0.01))
        For Each curve As Curve In curves

            openingLocations.Add(curve.GetEndPoint(0))
            openingLocations.Add(curve.GetEndPoint(1))

            If TypeOf (curve) Is Arc Then
                Dim anArc As Arc = TryCast(curve, Arc)
                openingLocations.Add(anArc.Center)
            End If
        Next
        Return openingLocations
    End Function

    ''' <summary>
    ''' Resolves a beam, column, brace or precast-slab family instance to its model line (or model
    ''' floor for precast slabs) and sets moveIt, replaceIt or eraseIt. It applies section,
    ''' material, GUID, camber, end releases, end offsets, rotation and cardinal point according to
    ''' ImportGeometry and ImportDesigns. It returns the model indices the element stands for, or
    ''' Nothing when it has no analytical model, no match, was erased or hit a logged error.
    ''' </summary>
    Private Function UpdateOneFrameModel(ByVal AutodeskModel As S_AutoDeskModel, ByVal anElement As FamilyInstance, _
                           ByRef moveIt As Boolean, ByRef replaceIt As Boolean, ByRef eraseIt As Boolean, ByRef displacement As XYZ, ByRef isPrecastSlab As Boolean) As List(Of Integer)
        Dim aModel As [Structure].AnalyticalModel = Nothing
        Try
            ' Failing to read the analytical model marks the element for erasure.
            aModel = anElement.GetAnalyticalModel
        Catch ex As Exception
            eraseIt = True
            Return Nothing
        End Try

        ' A missing or disabled analytical model returns Nothing and leaves every flag unchanged.
        If aModel Is Nothing OrElse aModel.IsEnabled() = False Then
            Return Nothing
        Else

            Try
                Dim etabsGUID As String = RetrieveETABSGUID(anElement, False)
                Dim isMeshedLines As Boolean
                Dim allwaysUseRevitLine As Boolean
                ' The lookup also fills isMeshedLines, isPrecastSlab and allwaysUseRevitLine,
                ' which steer every branch below.
                Dim revitLineIndex As Integer = AutodeskModel.GetRevitLineIndex(anElement.Id.IntegerValue, anElement.UniqueId, etabsGUID, isMeshedLines, isPrecastSlab, allwaysUseRevitLine)
                ' For a precast slab the index refers to RevitFloors (see the precast branch), so
                ' RevitLines is not read for one.
                Dim sectionName As String = If((revitLineIndex > 0) And (isPrecastSlab = False), AutodeskModel.RevitLines(revitLineIndex).Section.Name, "")
                ' The material number is the larger of the line's and its section's, so whichever
                ' one is set is used.
                Dim zenlelixMaterialNo As Integer = If((revitLineIndex > 0) And (isPrecastSlab = False), Math.Max(AutodeskModel.RevitLines(revitLineIndex).MatNo, AutodeskModel.RevitLines(revitLineIndex).Section.MatNo), 0)
                ' A line that IsLineObjectWithinOtherLineObject reports as inside another line
                ' gets eraseIt, and its index is returned for the caller.
                If revitLineIndex > 0 AndAlso (isPrecastSlab = False) AndAlso String.IsNullOrEmpty(IsLineObjectWithinOtherLineObject(revitLineIndex, AutodeskModel)) = False Then
                    eraseIt = True
                    Return New List(Of Integer) From {revitLineIndex}
                End If
                Dim revitLineType As Integer = If((revitLineIndex > 0) And (isPrecastSlab = False), AutodeskModel.RevitLines(revitLineIndex).LineType, 0)
                Dim meshedLines As List(Of Integer) = Nothing
                If isMeshedLines And (isPrecastSlab = False) Then
                    ' Line types 1, 2 and 3 use MappedColumns, MappedBeams and MappedBraces. With
                    ' ImportGeometry and the matching delete-and-create switch set (types 2 and 3
                    ' share one), the meshed list is returned for replacement; otherwise a
                    ' positive mapped choice replaces the index, section and material.
                    Select Case revitLineType
                        Case 1
                            meshedLines = AutodeskModel.FindMeshedLines(anElement.Id.IntegerValue, anElement.UniqueId, etabsGUID, revitLineType)
                            If ImportGeometry And ColumnDeleteAndCreatedETABMeshedOnes = True Then

                                replaceIt = True

                                Return meshedLines

                            ElseIf MappedColumns.ContainsKey(anElement.Id.IntegerValue) AndAlso MappedColumns(anElement.Id.IntegerValue).ETABSSelectedindex > 0 Then
                                revitLineIndex = MappedColumns(anElement.Id.IntegerValue).ETABSSelectedindex
                                sectionName = AutodeskModel.RevitLines(revitLineIndex).Section.Name
                                zenlelixMaterialNo = Math.Max(AutodeskModel.RevitLines(revitLineIndex).MatNo, AutodeskModel.RevitLines(revitLineIndex).Section.MatNo)

                            End If

                        Case 2
                            meshedLines = AutodeskModel.FindMeshedLines(anElement.Id.IntegerValue, anElement.UniqueId, etabsGUID, revitLineType)
                            If ImportGeometry And BeamBraceDeleteAndCreatedETABMeshedOnes = True Then
                                replaceIt = True
                                Return meshedLines

                            ElseIf MappedBeams.ContainsKey(anElement.Id.IntegerValue) AndAlso MappedBeams(anElement.Id.IntegerValue).ETABSSelectedindex > 0 Then
                                revitLineIndex = MappedBeams(anElement.Id.IntegerValue).ETABSSelectedindex
                                sectionName = AutodeskModel.RevitLines(revitLineIndex).Section.Name
                                zenlelixMaterialNo = Math.Max(AutodeskModel.RevitLines(revitLineIndex).MatNo, AutodeskModel.RevitLines(revitLineIndex).Section.MatNo)

                            End If

                        Case 3
                            meshedLines = AutodeskModel.FindMeshedLines(anElement.Id.IntegerValue, anElement.UniqueId, etabsGUID, revitLineType)
                            If ImportGeometry And BeamBraceDeleteAndCreatedETABMeshedOnes = True Then
                                replaceIt = True
                                Return meshedLines

                            ElseIf MappedBraces.ContainsKey(anElement.Id.IntegerValue) AndAlso MappedBraces(anElement.Id.IntegerValue).ETABSSelectedindex > 0 Then
                                revitLineIndex = MappedBraces(anElement.Id.IntegerValue).ETABSSelectedindex
                                sectionName = AutodeskModel.RevitLines(revitLineIndex).Section.Name
                                zenlelixMaterialNo = Math.Max(AutodeskModel.RevitLines(revitLineIndex).MatNo, AutodeskModel.RevitLines(revitLineIndex).Section.MatNo)

                            End If

                    End Select
                Else

                    If isPrecastSlab Then
                        ' A precast slab takes its section and material from RevitFloors and is
                        ' given line type 2, so the section update treats it like a beam.
                        revitLineType = 2 ' made to act like beams
                        sectionName = If(revitLineIndex > 0, AutodeskModel.RevitFloors(revitLineIndex).Section.Name, "")
                        zenlelixMaterialNo = If(revitLineIndex > 0, Math.Max(AutodeskModel.RevitFloors(revitLineIndex).MatNo, AutodeskModel.RevitFloors(revitLineIndex).Section.MatNo), 0)

                    Else
                        ' The erase test applies only to plain lines that are not meshed.
                        If ImportGeometry = True AndAlso AutodeskModel.wasLineErased(revitLineIndex, anElement.Id.IntegerValue, anElement.UniqueId, etabsGUID) = True Then
                            eraseIt = True
                            Return Nothing
                        End If
                    End If

                End If

                If revitLineIndex = 0 Then
                    Return Nothing
                End If
                Dim revitAnchorLineIndex As Integer = revitLineIndex
                Dim multiFrameColumn As List(Of Integer) = Nothing
                Dim columnOffsetX As Double = 0
                Dim columnOffsetY As Double = 0

                ' For a column, GetPhysicalColumn returns the chain of model lines forming one
                ' physical column along with its X and Y offsets. The last entry becomes the
                ' anchor whose z values give the bottom offset below; a Nothing chain marks the
                ' element for erasure.
                If revitLineType = 1 Then 'then get multi-object column
                    Dim topRevitNode As XYZ = AutodeskModel.RevitLines(revitLineIndex).NodePoint1
                    multiFrameColumn = AutodeskModel.GetPhysicalColumn(revitLineIndex, columnOffsetX, columnOffsetY)
                    If multiFrameColumn Is Nothing Then
                        eraseIt = True
                        Return Nothing
                    End If
                    revitAnchorLineIndex = multiFrameColumn(multiFrameColumn.Count - 1)
                End If

                Dim SameCurve As Boolean = False
                ' Location is compared only for non-meshed, non-precast elements while importing
                ' geometry; SameFrameModelLocation also fills SameCurve and displacement, which
                ' later steps use.
                If ImportGeometry AndAlso (isMeshedLines = False) AndAlso (isPrecastSlab = False) Then
                    If SameFrameModelLocation(AutodeskModel, revitLineIndex, revitAnchorLineIndex, columnOffsetX, columnOffsetY, aModel, SameCurve, displacement) = False Then
                        moveIt = True
                    End If
                End If

                ' Without a meshed list, a column returns its whole chain and other lines return
                ' their single index.
                If meshedLines Is Nothing Then
                    If revitLineType = 1 Then
                        meshedLines = multiFrameColumn
                    Else
                        meshedLines = New List(Of Integer) From {revitLineIndex}
                    End If
                End If

                If ImportDesigns Then
                    ' allwaysUseRevitLine skips only the section update; the material below is
                    ' still applied.
                    If allwaysUseRevitLine = False Then
                        UpdateOneFrameSection(sectionName, revitLineType, anElement, isPrecastSlab)

                    End If
                    Dim acsiMaterialName As String = ""
                    ' Material numbers outside 1 to NumberRevitMaterials leave the element's
                    ' material as it is.
                    If (zenlelixMaterialNo > 0) AndAlso (zenlelixMaterialNo <= AutodeskModel.NumberRevitMaterials) Then
                        acsiMaterialName = AutodeskModel.RevitMaterials(zenlelixMaterialNo).MaterialName
                        SetFamilyInstanceMaterial(anElement, acsiMaterialName, True)
                    End If
                End If

                '8/15/2013
                If isPrecastSlab Then Return meshedLines
                '8/15/2013
                If (isMeshedLines = False) AndAlso Not String.IsNullOrEmpty(AutodeskModel.RevitLines(revitLineIndex).GUIDS.ETABSGUID) Then
                    ' The stored GUID is written only for non-meshed lines that have one; precast
                    ' slabs have already returned above.
                    AssignETABSGUID(anElement, AutodeskModel.RevitLines(revitLineIndex).GUIDS.ETABSGUID, True, Nothing)
                End If

                If ImportDesigns And (isMeshedLines = False) Then
                    SetBeamCamberAndStuds(anElement, AutodeskModel.RevitLines(revitLineIndex), True)
                End If

                ' The element takes the column branch below only when its category id equals this
                ' fixed value.
                Dim isaColumn As Boolean = anElement.Category.Id.IntegerValue = -2001330

                ' Releases and end offsets are written only for non-meshed elements that were not
                ' flagged to move.
                If ImportGeometry And (isMeshedLines = False) And moveIt = False Then
                    If isaColumn = True Then
                        ' A line counts as stored top-to-bottom when its z2 is below z1; z1 = 12
                        ' and z2 = 0 give True.
                        Dim etabsTopToBottom1 As Boolean = AutodeskModel.RevitLines(revitLineIndex).z2 < AutodeskModel.RevitLines(revitLineIndex).z1
                        Dim etabsTopToBottom2 As Boolean = AutodeskModel.RevitLines(revitAnchorLineIndex).z2 < AutodeskModel.RevitLines(revitAnchorLineIndex).z1
                        UpdateOneColumnEndReleases(AutodeskModel.RevitLines(revitLineIndex), _
                                    AutodeskModel.RevitLines(revitAnchorLineIndex), etabsTopToBottom1, etabsTopToBottom2, anElement, True)
                        UpdateOneFrameEndOffsets(AutodeskModel.RevitLines(revitLineIndex), AutodeskModel.RevitLines(revitAnchorLineIndex), _
                                                                etabsTopToBottom1, etabsTopToBottom2, anElement)
                        ' The top offset is the smaller z of the line at revitLineIndex and the
                        ' bottom offset is the larger z of the anchor line; z pairs (0.5, 0) and
                        ' (0, -0.25) give 0 and 0.
                        Dim topOffset As Double = Math.Min(AutodeskModel.RevitLines(revitLineIndex).z1, AutodeskModel.RevitLines(revitLineIndex).z2)
                        Dim bottomOffset As Double = Math.Max(AutodeskModel.RevitLines(revitAnchorLineIndex).z1, AutodeskModel.RevitLines(revitAnchorLineIndex).z2)


                        UpdateColumnLevelOffsetParameters(anElement, topOffset, bottomOffset, columnOffsetX, columnOffsetY, True)


                    Else
                        ' For beams and braces, SameCurve stands in for the direction flag at both
                        ' ends.
                        UpdateOneFrameEndReleases(AutodeskModel.RevitLines(revitLineIndex), SameCurve, anElement, True)
                        UpdateOneFrameEndOffsets(AutodeskModel.RevitLines(revitLineIndex), AutodeskModel.RevitLines(revitLineIndex), _
                                                                SameCurve, SameCurve, anElement)
                    End If
                End If


                If ImportGeometry Then
                    ' Rotation is updated for meshed lines as well, unlike releases and offsets.
                    UpdateOneFrameRotation(AutodeskModel.RevitLines(revitLineIndex), SameCurve, anElement, revitLineType, True)
                End If

                If ImportGeometry And (isMeshedLines = False) And revitLineType > 1 Then
                    ' The cardinal point is set only for line types above 1 and only for lines
                    ' that are not meshed.
                    UpdateOneFrameCardinalPoint(AutodeskModel.RevitLines(revitLineIndex), anElement, True)
                End If

                Return meshedLines

            Catch ex As Exception
                modLogFile.AddWarning(ex.Message, anElement.Id.IntegerValue, " update framing")
                Return Nothing
            End Try
        End If


    End Function

    ''' <summary>
    ''' Counts a line as vertical when its end points differ by less than 0.01 in both X and Y;
    ''' (0,0,0) to (0.005,0,3) gives True.
    ''' </summary>
    Friend Function isETABSVerticalColumn(ByVal csiline As rvtLines) As Boolean
        Dim pt1 As XYZ = csiline.NodePoint1
        Dim pt2 As XYZ = csiline.NodePoint2
        Return Math.Abs(pt1.X - pt2.X) < 0.01 AndAlso Math.Abs(pt1.Y - pt2.Y) < 0.01

    End Function
    ''' <summary>
    ''' The column counts as slanted when the parameter reads 1 or 2; a failed read returns False.
    ''' </summary>
    Friend Function isRevitSlantedColumn(ByVal anElement As FamilyInstance) As Boolean
        Dim currentSlantedState As Integer = 0
        If GetIntegerParameter(anElement, _
                               BuiltInParameter.SLANTED_COLUMN_TYPE_PARAM, currentSlantedState) = False Then
            Return False
        End If
        Return currentSlantedState = 1 Or currentSlantedState = 2

    End Function

    ''' <summary>
    ''' Writes 2 to the slanted-column parameter when doIt is set, otherwise 0. Success is confirmed
    ''' by the element's location kind afterwards: a LocationCurve for a slanted column and a
    ''' LocationPoint for a vertical one. A failed write returns False without checking the
    ''' location.
    ''' </summary>
    Friend Function MakeRevitColumnSlanted(ByVal anElement As FamilyInstance, ByVal doIt As Boolean) As Boolean

        'slantedColumnTypeParamId	"Slanted/Vertical Column Setting"	BuiltInParameter

        Dim newValue As Integer = 0
        If doIt Then newValue = 2
        If SetIntegerParameter(anElement, _
                               BuiltInParameter.SLANTED_COLUMN_TYPE_PARAM, newValue, False) = False Then
            Return False
        End If
        If doIt Then
            Return TypeOf anElement.Location Is LocationCurve

        Else
            Return TypeOf anElement.Location Is LocationPoint
        End If

    End Function
End Module
