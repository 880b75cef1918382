' Brings an imported analysis model (S_AutoDeskModel) into the active Revit document. It updates
' existing area loads, walls and floors to match the model, and it creates levels, walls, wall
' openings and floors that the model has but Revit lacks. Module-level state steers every step:
' ImportGeometry and ImportDesigns choose which properties change, and EXRFileVersionNumber
' chooses how model items are matched to Revit elements. AvailableWallTypes and
' AvailableFloorTypes cache types by section name, so a type duplicated for one element is reused
' by the next. AddNewWalls records each wall it creates in the index-to-ElementId map that
' AddNewWallOpenings also receives.
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Structure

Partial Module modImport

    ' searches for area load in model already and updates it
    ' returns indices of updated area load on etabs plan face
    Private Function UpdateOneRevitAreaLoad(ByVal AutodeskModel As S_AutoDeskModel, ByRef anAreaLoad As AreaLoad,
                                            ByRef replaceIt As Boolean, ByRef eraseIt As Boolean,
                                            ByVal logIt As Boolean) As List(Of Integer)
        ' The result stays Nothing on every early exit (unmatched, erased, or erased by the
        ' version 3/4 check). Only the geometry-replace return and the normal end hand back the
        ' matched indices.
        UpdateOneRevitAreaLoad = Nothing
        Dim modelText As String = ""
        ' The load's comments text is passed along with its Id and UniqueId to match the load. It
        ' stays an empty string when the load has no such parameter.
        Dim paramElemAreaLoads As Parameter = anAreaLoad.Parameter(BuiltInParameter.LOAD_COMMENTS)
        If paramElemAreaLoads IsNot Nothing Then modelText = paramElemAreaLoads.AsString
        ' A list of indices into AutodeskModel.RevitAreaLoads that match this Revit load, or
        ' Nothing when nothing matches.
        Dim nIndex As List(Of Integer) = AutodeskModel.GetRevitAreaLoadIndices(anAreaLoad.Id.IntegerValue,
                        anAreaLoad.UniqueId, modelText)

        ' An unmatched load is only marked for erasing when geometry is imported. A design-only
        ' import leaves it untouched and returns Nothing.
        If (nIndex Is Nothing) Then
            If ImportGeometry Then eraseIt = True
            Exit Function
        End If

        If ImportDesigns Then
            ' Force components whose magnitude is at or below this threshold count as absent.
            Const accuracy As Double = 6.852177964766101E-07
            ' if there is a force in any direction
            Dim hasLoadX As Boolean = Math.Abs(anAreaLoad.ForceVector1.X) > accuracy Or Math.Abs(anAreaLoad.ForceVector2.X) > accuracy _
                Or Math.Abs(anAreaLoad.ForceVector3.X) > accuracy
            Dim hasLoadY As Boolean = Math.Abs(anAreaLoad.ForceVector1.Y) > accuracy Or Math.Abs(anAreaLoad.ForceVector2.Y) > accuracy _
                Or Math.Abs(anAreaLoad.ForceVector3.Y) > accuracy
            Dim hasLoadZ As Boolean = Math.Abs(anAreaLoad.ForceVector1.Z) > accuracy Or Math.Abs(anAreaLoad.ForceVector2.Z) > accuracy _
                Or Math.Abs(anAreaLoad.ForceVector3.Z) > accuracy

            ' A direction counts as erased either when the Revit load has no force in it or when
            ' the model reports that direction erased. For example, a load with only Z force whose
            ' Z the model erased gets all three flags True, so it is erased.
            Dim ZENLELIXForceXErased As Boolean = Not hasLoadX OrElse AutodeskModel.wasAreaLoadXErased(anAreaLoad.UniqueId, modelText)
            Dim ZENLELIXForceYErased As Boolean = Not hasLoadY OrElse AutodeskModel.wasAreaLoadYErased(anAreaLoad.UniqueId, modelText)
            Dim ZENLELIXForceZErased As Boolean = Not hasLoadZ OrElse AutodeskModel.wasAreaLoadZErased(anAreaLoad.UniqueId, modelText)

            ' erase area load if it no loads
            eraseIt = ZENLELIXForceXErased AndAlso ZENLELIXForceYErased AndAlso ZENLELIXForceZErased
            If eraseIt Then Exit Function
        End If

        If ImportGeometry Then
            ' Geometry is compared only against the first matched model load. When the shape
            ' differs, the indices are returned at once with replaceIt True, so the caller
            ' rebuilds the load and the force update below is skipped.
            replaceIt = Not SameAreaLoadLocation(AutodeskModel.RevitAreaLoads(nIndex.First), anAreaLoad,
                                                 AutodeskModel.RevitArcs)
            If replaceIt Then
                Return nIndex ' region change
            End If
        End If

        ' Only files of version 3 or 4 get this per-index erase check. It marks the load for
        ' erasing only during a geometry import.
        If EXRFileVersionNumber = 3 OrElse EXRFileVersionNumber = 4 Then
            eraseIt = ImportGeometry AndAlso AutodeskModel.wasetabs9AreaLoadErased(nIndex.First)
            If eraseIt Then Exit Function
        End If

        If ImportDesigns Then
            ' Update ZENLELIX loads
            Dim anElementId As ElementId = ElementId.InvalidElementId

            ' Forces are summed over every matched model load, so a Revit load matched to several
            ' model loads carries their total. For example, two matches with LoadZ -2 and -3 give
            ' a Z of -5.
            Dim forceX As Double = 0
            Dim forceY As Double = 0
            Dim forceZ As Double = 0
            For Each anArea As Integer In nIndex
                With AutodeskModel.RevitAreaLoads(anArea)
                    ' The load case comes from the first matched entry whose name resolves to a
                    ' valid id; later names are not looked up.
                    If anElementId = ElementId.InvalidElementId Then
                        anElementId = FindLoadCaseIdFromName(.LoadCaseName)
                    End If
                    forceX += .LoadX
                    forceY += .LoadY
                    forceZ += .LoadZ
                End With
            Next

            ' set load case
            If anElementId <> ElementId.InvalidElementId Then
                ' The load case is written, and a change logged, only when it differs, and the log
                ' entry needs the id to resolve to a LoadCase element.
                If anAreaLoad.LoadCaseId <> anElementId Then
                    anAreaLoad.LoadCaseId = anElementId
                    Dim LoadCase As LoadCase = TryCast(pApplication.ActiveUIDocument.Document.GetElement(
                                                    anElementId), LoadCase)
                    If LoadCase IsNot Nothing Then
                        LogChange("Changed Area Load load case", anAreaLoad.Id, "to " & LoadCase.Name)
                    End If
                End If
            End If

            ' Revit can't turn off loading via the api
            ' so setting the parameter with the AreLoadis
            Dim aVal As Boolean
            ' The built-in parameter is addressed by its numeric value cast to BuiltInParameter
            ' and set to 0.
            SetIntegerParameter(anAreaLoad, CType(-1015001, BuiltInParameter), 0, aVal)

            ' set area load value
            Dim location As New XYZ(forceX, forceY, forceZ)
            ' NumRefPoints tells how many of the three force vectors the load uses, so only those
            ' are compared and overwritten.
            Dim n As Integer = anAreaLoad.NumRefPoints
            ' replaceIt is reused here, so on return True can also mean that only the force
            ' vectors were rewritten. Components may differ by up to 0.01 before a rewrite
            ' happens.
            replaceIt = Not location.IsAlmostEqualTo(anAreaLoad.ForceVector1, 0.01)
            If n >= 2 And Not replaceIt Then replaceIt = Not location.IsAlmostEqualTo(anAreaLoad.ForceVector2, 0.01)
            If n >= 3 And Not replaceIt Then replaceIt = Not location.IsAlmostEqualTo(anAreaLoad.ForceVector3, 0.01)
            If replaceIt Then
                ' Every used reference point receives the same summed vector, which makes the load
                ' uniform.
                anAreaLoad.ForceVector1 = location
                If n >= 2 Then anAreaLoad.ForceVector2 = location
                If n >= 3 Then anAreaLoad.ForceVector3 = location
                LogChange("Changed Area Load load magnitude", anAreaLoad.Id, "")
            End If
        End If

        ' The normal path returns the matched indices so that the caller can use them.
        UpdateOneRevitAreaLoad = nIndex
    End Function

    ''' <summary>
    ''' Two loads are judged to be in the same place when their characteristic point sets match. The
    ''' model side holds its vertices plus arc end and centre points. The Revit side holds the curve
    ''' end points plus arc centres of its largest loop. Both sets use a 0.01 tolerance comparer, so
    ''' the shared end points of neighbouring curves collapse into one entry and point order does
    ''' not matter.
    ''' </summary>
    Private Function SameAreaLoadLocation(ByVal CISLoad As rvtAreaLoads, ByVal areaLoad As AreaLoad,
                                    ByVal zenlelixArcs() As rvtArcs) As Boolean
        Dim revitPlaneArea As rvtPlaneArea = GetAreaLoadPlaneArea(CISLoad)

        ' With zero points and no arrays, the plane-area branch is used. A plane area with no
        ' points yields an empty set.
        Dim revitCharacteristicPoints As SortedSet(Of XYZ) = rvtAreaCharacteristicDBXYZs(0,
            revitPlaneArea, Nothing, Nothing, Nothing, zenlelixArcs)

        Dim areaLoadPoints As New SortedSet(Of XYZ)(New DBXYZCompare(0.01))

        Dim someRevitLoops As IList(Of CurveLoop) = areaLoad.GetLoops()
        ' Only the largest loop is compared, so holes in the Revit load play no part in the match.
        Dim i As Integer = IndexOfLargestAreaLoadLoop(someRevitLoops)
        Dim largestLoop As CurveLoop = someRevitLoops(i)
        For anIdx = 0 To largestLoop.Count - 1
            Dim aCurve As Curve = largestLoop(anIdx)
            areaLoadPoints.add(aCurve.GetEndPoint(0))
            areaLoadPoints.add(aCurve.GetEndPoint(1))
            If TypeOf aCurve Is Arc Then
                Dim anARC As Arc = TryCast(aCurve, Arc)
                areaLoadPoints.add(anARC.Center)
            End If
        Next

        Return areaLoadPoints.SetEquals(revitCharacteristicPoints)
    End Function

    ''' <summary>
    ''' Gathers a face's characteristic points into a tolerance-based sorted set. The points come
    ''' from the plane area when it has any, otherwise from the 1-based x, y and z arrays with
    ''' numPnts entries.
    ''' </summary>
    Private Function rvtAreaCharacteristicDBXYZs(ByVal numPnts As Integer,
            ByVal area As rvtPlaneArea, ByVal x() As Double, ByVal y() As Double,
            ByVal z() As Double, ByVal zenlelixArcs() As rvtArcs) As SortedSet(Of XYZ)
        Dim pts As New SortedSet(Of XYZ)(New DBXYZCompare(0.01))
        If area.NumberPoints > 0 Then

            ' process the points counterclockwise around the face starting from the first one
            Dim lastPoint As XYZ
            For i = 1 To area.NumberPoints
                ' A positive arcNo means the edge starting at vertex i is an arc, found at that
                ' index in zenlelixArcs. The arc's end point and centre are added in place of the
                ' next vertex.
                If area.arcNo(i) > 0 Then
                    Dim arc = zenlelixArcs(area.arcNo(i))
                    lastPoint = arc.EndPoint
                    pts.add(lastPoint)
                    pts.add(arc.CenterPoint)
                Else
                    ' ii wraps around, so with 4 points i = 1..4 reads vertices 2, 3, 4 and 1, and
                    ' each vertex is added once.
                    Dim ii = (i Mod area.NumberPoints) + 1
                    lastPoint = New XYZ(area.Ptx(ii), area.Pty(ii), area.Ptz(ii))
                    pts.add(lastPoint)
                End If
            Next
        Else
            ' process the points counterclockwise around the face starting from the first one
            Dim lastPoint As XYZ
            For i = 1 To numPnts
                ' The same wrap-around as above: numPnts = 3 reads entries 2, 3 and 1.
                Dim ii = (i Mod numPnts) + 1
                lastPoint = New XYZ(x(ii), y(ii), z(ii))
                pts.add(lastPoint)
            Next
        End If

        Return pts
    End Function

    ''' <summary>
    ''' Matches a Revit wall's type to the model wall's section. Walls with no positive thickness
    ''' are left alone. Otherwise the section name goes through the cross-reference, and the method
    ''' then either keeps the current type, switches to a cached type of that name, or duplicates
    ''' the current type under that name with rebuilt layers. Any exception becomes a warning for
    ''' this wall.
    ''' </summary>
    Friend Sub UpdateWallThicknessAndSection(ByVal AutodeskModel As S_AutoDeskModel, ByVal revitwall As Autodesk.Revit.DB.Wall,
                                ByVal ZENLELIXWall As rvtWalls, logIt As Boolean)
        If ZENLELIXWall.Thickness <= 0 Then Exit Sub
        Try
            Dim s As String = ZENLELIXWall.Section(True)
            ' look up revit family type for this section
            If ZENLELIXWallSectionXRefrence.ContainsKey(s) Then s = ZENLELIXWallSectionXRefrence(s)
            Dim rs As String = revitwall.WallType.Name

            ' check if need to change wall type
            If String.Compare(s, rs, True) = 0 AndAlso IsIdenticalWallTypeConstruction(AutodeskModel, revitwall.WallType, ZENLELIXWall) Then Exit Sub

            ' if type already exists
            Dim aWallType As WallType = If(AvailableWallTypes.ContainsKey(s), AvailableWallTypes(s), Nothing)

            If aWallType IsNot Nothing Then
                If aWallType.Id <> revitwall.WallType.Id Then
                    revitwall.WallType = aWallType
                    If logIt Then revitwall.WallType = aWallType
                    If logIt Then LogChange("Changed Wall type", revitwall.Id, "to " & aWallType.Name)
                End If
                Exit Sub
            End If

            ' duplicate element from existing one of the same family
            ' Note this may throw an exception if the new section is a different type than the old one
            Dim newWallType As WallType = revitwall.WallType.Duplicate(s)

            ' The material comes from the larger of the wall's and the section's material numbers.
            Dim mnum As Integer = Math.Max(ZENLELIXWall.MatNo, ZENLELIXWall.Section.MatNo)
            Dim rvtMatNo As String = ""
            GetRevitMaterialIdFromMatNo(AutodeskModel, mnum, rvtMatNo)
            UpdateCompoundStructureLayers(newWallType, ZENLELIXWall.Thickness, rvtMatNo, False, Nothing, False)

            revitwall.WallType = newWallType
            If logIt Then LogChange("Changed Wall type", revitwall.Id, "to " & newWallType.Name)
            ' Caching the new type under the section name lets later walls with the same section
            ' reuse it instead of duplicating again.
            AvailableWallTypes(s) = revitwall.WallType

        Catch ex As Exception
            AddWarning(ex.Message, revitwall.Id.IntegerValue, "update wall type")
        End Try
    End Sub

    ''' <summary>
    ''' Sets a floor parameter, addressed by its numeric built-in value, from ZENLELIXFloor.Length
    ''' with a 0.001 tolerance. aVal reports whether the value changed, which is logged only when
    ''' logIt is set. A failed set adds a warning, and the helper's success is returned.
    ''' </summary>
    Private Function UpdateFloorSpanDirection(ByRef floor As Floor, ByVal ZENLELIXFloor As rvtFloors, logIt As Boolean) As Boolean
        Dim aVal As Boolean = False
        Dim okay As Boolean = SetDoubleParameter(floor, CType(-1001955, BuiltInParameter),
                    ZENLELIXFloor.Length, 0.001, aVal)
        If logIt And aVal Then LogChange("Changed floor span direction", floor.Id, "")
        If Not okay Then AddWarning("", floor.Id.IntegerValue, "Unable to update floor span")
        Return okay
    End Function

    ''' <summary>
    ''' Works like the wall update, but the span direction is set first, so it is applied even when
    ''' the floor has no positive thickness. Deck floors also get their total thickness written
    ''' after any type change.
    ''' </summary>
    Friend Sub UpdateFloorDirectionThicknessAndSection(ByVal AutodeskModel As S_AutoDeskModel, ByVal revitfloor As Floor,
                                ByVal ZENLELIXFloor As rvtFloors, logIt As Boolean)
        Dim aVal As Boolean
        ' 0.125/12 is about 0.0104 in Revit's internal length units of feet, which is an eighth of
        ' an inch.
        Const accuracy As Double = 0.125 / 12

        Try
            UpdateFloorSpanDirection(revitfloor, ZENLELIXFloor, logIt)

            If ZENLELIXFloor.Thickness <= 0 Then Exit Sub
            ' The section name is built with a flag that is True only for version 3 files.
            Dim isVer3 As Boolean = EXRFileVersionNumber = 3
            Dim Section = ZENLELIXFloor.Section(isVer3)

            ' look up revit family type for this section
            If ZENLELIXFloorSectionXRefrence.ContainsKey(Section) Then Section = ZENLELIXFloorSectionXRefrence(Section)
            Dim rs As String = revitfloor.FloorType.Name

            ' check if need to change floor type
            If String.Compare(Section, rs, True) = 0 AndAlso
                    IsIdenticalFloorTypeConstruction(AutodeskModel, revitfloor.FloorType, ZENLELIXFloor) Then Exit Sub

            ' if type already exists
            Dim aFloorType As FloorType = If(AvailableFloorTypes.ContainsKey(Section),
                AvailableFloorTypes(Section), Nothing)

            If aFloorType IsNot Nothing Then
                If aFloorType.Id <> revitfloor.FloorType.Id Then
                    revitfloor.FloorType = aFloorType
                    If logIt Then LogChange("Changed Floor type", revitfloor.Id, "to " & aFloorType.Name)
                    ' The thickness of a deck floor is set from TotalThickness, not from the
                    ' type's layers.
                    If ZENLELIXFloor.isDeck Then
                        SetDoubleParameter(revitfloor,
                    BuiltInParameter.FLOOR_ATTR_THICKNESS_PARAM, ZENLELIXFloor.TotalThickness, accuracy, aVal)
                    End If
                End If
                Exit Sub
            End If

            ' duplicate element from existing one of the same family
            ' Note this may throw an exception if the new section is a different type than the old one
            Dim newFloorType As FloorType = revitfloor.FloorType.Duplicate(Section)

            Dim mnum As Integer = Math.Max(ZENLELIXFloor.Section.MatNo, ZENLELIXFloor.MatNo)
            Dim rvtMatNo As String = ""
            GetRevitMaterialIdFromMatNo(AutodeskModel, mnum, rvtMatNo)

            ' The duplicated type's layers are rebuilt from the section, the material and the
            ' thickness before the type is assigned.
            UpdateOneFloorSection(newFloorType, ZENLELIXFloor.Section, rvtMatNo, ZENLELIXFloor.Thickness, logIt)

            revitfloor.FloorType = newFloorType
            If logIt Then LogChange("Changed Floor type", revitfloor.Id, "to " & newFloorType.Name)
            If ZENLELIXFloor.isDeck Then
                SetDoubleParameter(revitfloor,
                    BuiltInParameter.FLOOR_ATTR_THICKNESS_PARAM, ZENLELIXFloor.TotalThickness, accuracy, aVal)
            End If

            ' The type is cached under the section name so that later floors with the same section
            ' reuse it.
            AvailableFloorTypes(Section) = revitfloor.FloorType

        Catch ex As Exception
            AddWarning(ex.Message, revitfloor.Id.IntegerValue, "update floor")
        End Try
    End Sub

    ''' <summary>
    ''' Creates a Revit level for each model level whose ID is -1 and records it in levelsDictionary
    ''' under its elevation. A level without a name keeps the name Revit gives it. A single Try
    ''' wraps the whole loop, so one failure stops all the levels after it.
    ''' </summary>
    Private Sub AddNewStories(ByVal AutoDeskModel As S_AutoDeskModel)
        'add new stories
        XMLMainElementAdd("Add-New-Level", "12", 0, Nothing, Nothing)

        Try
            ' Model levels are 1-based.
            For k As Integer = 1 To AutoDeskModel.NumberRevitLevels
                If AutoDeskModel.RevitLevels(k).ID = -1 Then
                    Dim newLevel As Level = Level.Create(pApplication.ActiveUIDocument.Document,
                                                         AutoDeskModel.RevitLevels(k).Elevation)
                    If Not String.IsNullOrEmpty(AutoDeskModel.RevitLevels(k).Name) Then
                        newLevel.Name = AutoDeskModel.RevitLevels(k).Name
                    End If
                    levelsDictionary(newLevel.Elevation) = newLevel
                End If
            Next
        Catch ex As Exception
            AddWarning(ex.Message, 0, "add new levels")
        End Try
    End Sub

    ''' <summary>
    ''' Adds Revit walls for model walls that have no Revit element yet, using two passes with
    ''' identical skip rules: the first counts for the progress text, the second creates. Openings
    ''' are skipped. Files of version 5 or later treat a wall as present when its index is in
    ''' etabsWallsInRevit, while older files treat only the ID value -10000 as new. The method exits
    ''' before counting when no wall types are available.
    ''' </summary>
    Private Sub AddNewWalls(ByVal AutoDeskModel As S_AutoDeskModel, ByRef currentListIndex As Integer,
                        ByVal etabsWallsInRevit As SortedDictionary(Of Integer, ElementId),
                        ByVal wallsToReplaceIds As SortedDictionary(Of Integer, ElementId),
                        ByRef totalNewMembers As Integer)
        If AvailableWallTypes Is Nothing OrElse AvailableWallTypes.Count = 0 Then Exit Sub

        'get total for the list activity message
        totalNewMembers = 0
        'count number of walls to add
        For k As Integer = 1 To AutoDeskModel.NumberRevitWalls
            If AutoDeskModel.RevitWalls(k).isOpeningProp Then Continue For
            If EXRFileVersionNumber >= 5 Then
                If etabsWallsInRevit.ContainsKey(k) Then Continue For
            Else
                If AutoDeskModel.RevitWalls(k).ID <> -10000 Then Continue For
            End If
            totalNewMembers += 1
        Next

        Dim numNewMembers As Integer = 0
        XMLMainElementAdd("Add-New-Wall", "15", 0, Nothing, Nothing)

        For lCISmp = 1 To AutoDeskModel.NumberRevitWalls
            ' Cancelling exits at once, so currentListIndex is not advanced even if some walls
            ' were already added.
            If GetFormCancelled() Then Exit Sub
            If AutoDeskModel.RevitWalls(lCISmp).isOpeningProp Then Continue For
            If EXRFileVersionNumber >= 5 Then
                If etabsWallsInRevit.ContainsKey(lCISmp) Then Continue For
            Else
                If AutoDeskModel.RevitWalls(lCISmp).ID <> -10000 Then Continue For
            End If

            ' Failures are caught per wall, so one bad wall only adds a warning and the loop moves
            ' on.
            Try
                'add the element and set the dictionary
                Dim WallID As ElementId = AddOneZENLELIXWall(AutoDeskModel,
                                AutoDeskModel.RevitWalls(lCISmp), AutoDeskModel.RevitArcs, lCISmp)
                Dim StatusMessage As String = ""
                If wallsToReplaceIds.ContainsKey(lCISmp) Then _
                    StatusMessage = "to replace " & wallsToReplaceIds.Item(lCISmp).ToString

                If WallID <> ElementId.InvalidElementId Then
                    LogChange("Added Wall", WallID, StatusMessage)
                    ' Recording the new wall in the shared map lets later steps, such as adding
                    ' openings, find it.
                    etabsWallsInRevit.Item(lCISmp) = WallID
                    numNewMembers += 1
                    ' The same list row is overwritten with running totals, for example "(3/10)".
                    ' currentListIndex is advanced once at the end, and only if something was
                    ' added.
                    sForm.lstActivity.Items(currentListIndex) = "  Total Walls Added...(" & Trim(Str(numNewMembers)) _
                                        & "/" & Trim(Str(totalNewMembers)) & ")"
                    sForm.lstActivity.Refresh()
                    ' Messages are pumped every 25 additions to keep the form responsive.
                    If numNewMembers Mod 25 = 0 Then Application.DoEvents()
                End If

            Catch ex As Exception
                AddWarning(ex.Message, 0, "add new walls")
            End Try
        Next lCISmp

        If numNewMembers > 0 Then currentListIndex += 1

    End Sub

    ''' <summary>
    ''' Adds openings for model walls flagged as openings that have exactly 4 points. Presence is
    ''' judged by etabsWallOpeningsInRevit for version 5 or later, and otherwise by a negative ID.
    ''' The extents of every wall, not only the openings, are handed to AddOneZENLELIXWallOpening
    ''' together with the wall map.
    ''' </summary>
    Private Sub AddNewWallOpenings(ByVal AutoDeskModel As S_AutoDeskModel, ByRef currentListIndex As Integer,
                        ByVal etabsWallsInRevit As SortedDictionary(Of Integer, ElementId),
                        ByVal etabsWallOpeningsInRevit As SortedDictionary(Of Integer, ElementId))
        Dim numNewMembers As Integer = 0
        Dim totalNewMembers As Integer = 0

        ' init total new members
        For k As Integer = 1 To AutoDeskModel.NumberRevitWalls
            If Not AutoDeskModel.RevitWalls(k).isOpeningProp Or 'not an opening
            AutoDeskModel.RevitWalls(k).NumberPoints <> 4 Then Continue For
            If EXRFileVersionNumber >= 5 Then
                If etabsWallOpeningsInRevit.ContainsKey(k) Then Continue For
            Else
                If AutoDeskModel.RevitWalls(k).ID >= 0 Then Continue For
            End If
            totalNewMembers += 1
        Next

        ' The arrays have NumberRevitWalls + 1 slots because model indices run from 1; slot 0 is
        ' left unused.
        Dim WallsToOpen() As ElementId = New ElementId(AutoDeskModel.NumberRevitWalls) {}
        Dim Limits() As udtObjectLimit = New udtObjectLimit(AutoDeskModel.NumberRevitWalls) {}

        XMLMainElementAdd("Add-New-Wall", "15", 0, Nothing, Nothing)

        For k As Integer = 1 To AutoDeskModel.NumberRevitWalls
            Limits(k) = FillLimit(AutoDeskModel.RevitWalls(k).NumberPoints, AutoDeskModel.RevitWalls(k).X,
                                AutoDeskModel.RevitWalls(k).Y, AutoDeskModel.RevitWalls(k).Z)
        Next

        For K = 1 To AutoDeskModel.NumberRevitWalls
            If GetFormCancelled() Then Exit Sub
            If Not AutoDeskModel.RevitWalls(K).isOpeningProp Or 'not an opening
            AutoDeskModel.RevitWalls(K).NumberPoints <> 4 Then Continue For   'try 4 walls

            Try
                If EXRFileVersionNumber >= 5 Then
                    If etabsWallOpeningsInRevit.ContainsKey(K) Then Continue For
                Else
                    If Not AutoDeskModel.RevitWalls(K).ID < 0 Then Continue For
                End If

                Dim wallOpening As ElementId = AddOneZENLELIXWallOpening(AutoDeskModel.RevitWalls(K), K,
                             AutoDeskModel.NumberRevitWalls, etabsWallsInRevit, Limits)
                If wallOpening <> ElementId.InvalidElementId Then
                    numNewMembers += 1
                    LogChange("Added Wall Opening", wallOpening, "")
                    sForm.lstActivity.Items(currentListIndex) = "  Total Wall Openings Added...(" & Trim(Str(numNewMembers)) _
                                        & "/" & Trim(Str(totalNewMembers)) & ")"
                    sForm.lstActivity.Refresh()
                End If
                If numNewMembers Mod 25 = 0 Then Application.DoEvents()

            Catch ex As Exception
                AddWarning(ex.Message, 0, "add new wall openings")
            End Try
        Next K

        If numNewMembers > 0 Then currentListIndex += 1
    End Sub

    ''' <summary>
    ''' Returns the first index, other than Index, whose x, y and z extents enclose those of Index
    ''' once all values are rounded to 3 decimals. Touching bounds count as enclosing. For example,
    ''' an opening spanning x 2..4 fits inside a wall spanning 0..10 when y and z also fit. 0 means
    ''' no parent, which works because model indices start at 1. When boxes are nested, the lowest
    ''' enclosing index wins.
    ''' </summary>
    Friend Function FindOpeningParentArea(ByVal Index As Integer, ByVal tot As Integer, ByVal Limits() As udtObjectLimit) As Integer
        Dim i As Integer
        For i = 1 To tot
            If i = Index Then Continue For
            If Math.Round(Limits(Index).zmin, 3) >= Math.Round(Limits(i).zmin, 3) AndAlso
                    Math.Round(Limits(Index).zmax, 3) <= Math.Round(Limits(i).zmax, 3) AndAlso
                    Math.Round(Limits(Index).xmin, 3) >= Math.Round(Limits(i).xmin, 3) AndAlso
                    Math.Round(Limits(Index).xmax, 3) <= Math.Round(Limits(i).xmax, 3) AndAlso
                    Math.Round(Limits(Index).ymin, 3) >= Math.Round(Limits(i).ymin, 3) AndAlso
                    Math.Round(Limits(Index).ymax, 3) <= Math.Round(Limits(i).ymax, 3) Then
                Return i
            End If
        Next
        Return 0
    End Function

    ''' <summary>
    ''' Adds Revit floors for model floors that have no Revit element yet. Openings and outlines
    ''' with 2 or fewer points are skipped, presence is judged by the same version rules as walls,
    ''' and nothing is done unless a default deck or slab type exists. When the count is zero, the
    ''' method exits before writing any XML entry.
    ''' </summary>
    Private Sub AddNewFloors(ByVal AutoDeskModel As S_AutoDeskModel, ByRef currentListIndex As Integer,
                        ByVal etabsFloorsInRevit As SortedDictionary(Of Integer, ElementId),
                        ByVal floorsToReplaceIds As SortedDictionary(Of Integer, ElementId),
                        ByRef totalNewMembers As Integer)
        If DefaultDeckFloorType Is Nothing And DefaultSlabFloorType Is Nothing Then Exit Sub

        totalNewMembers = 0
        'count number of floors to add
        For k As Integer = 1 To AutoDeskModel.NumberRevitFloors
            If AutoDeskModel.RevitFloors(k).IsOpening Or AutoDeskModel.RevitFloors(k).NumberPoints <= 2 Then Continue For
            If EXRFileVersionNumber >= 5 Then
                If etabsFloorsInRevit.ContainsKey(k) Then Continue For
            Else
                If Not AutoDeskModel.RevitFloors(k).ID < 0 Then Continue For
            End If
            totalNewMembers += 1
        Next

        If totalNewMembers = 0 Then Exit Sub

        XMLMainElementAdd("Add-New-Floor", "14", 0, Nothing, Nothing)

        Dim Limits() As udtObjectLimit = New udtObjectLimit(AutoDeskModel.NumberRevitFloors) {}
        Dim lCISmp As Integer
        For lCISmp = 1 To AutoDeskModel.NumberRevitFloors
            ' Extents are computed per floor inside their own Try, so a bad floor only adds a
            ' warning.
            Try
                Limits(lCISmp).initialize()
                With AutoDeskModel.RevitFloors(lCISmp)
                    Limits(lCISmp) = FillLimit(.NumberPoints, .X, .y, .z)
                End With
            Catch ex As Exception
                AddWarning(ex.Message, 0, "compute ETABS floor extents")
            End Try
        Next lCISmp
        Dim numNewMembers As Integer = 0

        For lCISmp = 1 To AutoDeskModel.NumberRevitFloors
            If GetFormCancelled() Then Exit Sub
            If AutoDeskModel.RevitFloors(lCISmp).IsOpening Or AutoDeskModel.RevitFloors(lCISmp).NumberPoints <= 2 Then Continue For
            If EXRFileVersionNumber >= 5 Then
                If etabsFloorsInRevit.ContainsKey(lCISmp) Then Continue For
            Else
                If Not AutoDeskModel.RevitFloors(lCISmp).ID < 0 Then Continue For
            End If

            Dim FloorID As ElementId = ElementId.InvalidElementId
            ' Sloped floors are built by AddOneZENLELIXSlab, and flat ones by AddOneZENLELIXFloor.
            If AutoDeskModel.RevitFloors(lCISmp).IsSloped Then
                FloorID = AddOneZENLELIXSlab(AutoDeskModel, AutoDeskModel.RevitFloors(lCISmp), lCISmp, AutoDeskModel.RevitArcs)
            Else
                FloorID = AddOneZENLELIXFloor(AutoDeskModel, AutoDeskModel.RevitFloors(lCISmp), lCISmp, AutoDeskModel.RevitArcs)
            End If

            ' Only a valid id is recorded in the map and counted, so floors that fail to be
            ' created stay absent and count as new on a later run.
            If FloorID <> ElementId.InvalidElementId Then
                ' add element and set the dictionary
                etabsFloorsInRevit(lCISmp) = FloorID
                numNewMembers += 1

                Dim StatusMessage As String = ""
                If floorsToReplaceIds.ContainsKey(lCISmp) Then _
               StatusMessage = "to replace " & floorsToReplaceIds.Item(lCISmp).ToString

                LogChange("Added Floor", FloorID, StatusMessage)
                sForm.lstActivity.Items(currentListIndex) = "  Total Floors Added...(" & Trim(Str(numNewMembers)) &
                                "/" & Trim(Str(totalNewMembers)) & ")"
                sForm.lstActivity.Refresh()
                ' As for walls, messages are pumped every 25 additions, and the list row advances
                ' once at the end.
                If numNewMembers Mod 25 = 0 Then Application.DoEvents()
            End If
        Next lCISmp

        If numNewMembers > 0 Then currentListIndex += 1

    End Sub

End Module
