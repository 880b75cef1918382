Imports Autodesk.Revit.DB.Structure
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.DB
Imports System.Math
Imports System.Windows.Forms

Partial Module modImportNew

    ''' <summary>
    ''' Creates a sloped slab; the profile is always made counter-clockwise and placed at the lowest
    ''' vertex elevation.
    ''' </summary>
    Friend Function AddOneZENLELIXSlab(ByVal AutodeskModel As S_AutoDeskModel, ByVal ZENLELIXFloor As rvtFloors, ByVal i As Integer, ByVal zenlelixArcs() As rvtArcs) As ElementId
        Try
            Dim floorSymbol As FloorType
            ' This deck-or-slab choice must stay the same as the one in AddOneZENLELIXFloor.
            If ZENLELIXFloor.Section.NumberParameters = 6 Then
                floorSymbol = DefaultDeckFloorType
            Else
                floorSymbol = DefaultSlabFloorType
            End If
            If floorSymbol Is Nothing Then
                Return ElementId.InvalidElementId
            End If

            ' At least 3 points are needed both for a closed profile and for
            ' CreateRevitFloorSlope.
            If ZENLELIXFloor.NumberPoints < 3 Then
                Return ElementId.InvalidElementId
            End If

            ' 2020-0102
            ' Support arcs in floors.
            Dim forceCCW As Boolean = True
            ' Overwritten by the call; with forceCCW True it always comes back True.
            Dim plane_CCW As Boolean = False ' dummy parameter
            Dim zBase As Double
            Dim arrProfile As CurveArray = CreateRevitFloorCurveArray(ZENLELIXFloor.NumberPoints, ZENLELIXFloor.FirstArea, ZENLELIXFloor.X, ZENLELIXFloor.y, ZENLELIXFloor.z, zenlelixArcs, forceCCW, zBase, plane_CCW)

            ' The level comes from the lowest vertex because the profile and the slope line are
            ' both drawn at that elevation.
            Dim lvlBottom As Level = GetStoryLevelForSAPImport(zBase, True)
            If lvlBottom Is Nothing Then
                Return ElementId.InvalidElementId
            End If
            ' 2020.01.13
            ' This must be a sloped floor. Code is mostly from ImportAddZENLELIXRamp.
            Dim computedSlope As Double
            Dim slopeLine As Line = CreateRevitFloorSlope(ZENLELIXFloor, computedSlope)
            Dim revitFloor As Floor = pApplication.ActiveUIDocument.Document.Create.NewSlab(arrProfile, lvlBottom, slopeLine, computedSlope, True)
            revitFloor.FloorType = floorSymbol ' Set floor type based on whether it is a regular floor or a deck.

            If revitFloor Is Nothing Then
                Return ElementId.InvalidElementId
            End If

            UpdateFloorDirectionThicknessAndSection(AutodeskModel, revitFloor, ZENLELIXFloor, False)
            ' Set the computed slope in the sloped floor
            Dim param As Parameter = revitFloor.Parameter(BuiltInParameter.ROOF_SLOPE)
            ' it seems that if the slope is 0 the param is not available.
            If param IsNot Nothing Then
                ' The parameter is written only when it differs, which avoids an extra change to
                ' the element.
                If param.AsDouble <> computedSlope Then
                    param.Set(computedSlope)
                End If
            End If
            If Not String.IsNullOrEmpty(ZENLELIXFloor.GUIDS.ETABSGUID) Then
                RevitDBUtils.AssignETABSGUID(revitFloor, ZENLELIXFloor.GUIDS.ETABSGUID, True, Nothing)
            End If
            RevitDBUtils.AssignSharedParameter2(revitFloor, "SAP2000 Name", ZENLELIXFloor.Name)
            RevitDBUtils.AssignDoubleSharedParameter(revitFloor, "Computed Slope", computedSlope)
            Return revitFloor.Id
        Catch exc As Exception
            ' Any failure is logged and the slab is skipped; the import continues.
            AddWarning(exc.Message, 0, " add new ramp")
            AddOneZENLELIXSlab = ElementId.InvalidElementId
        End Try
    End Function

    ''' <summary>
    ''' Creates a flat floor whose profile orientation comes from its arcs or its signed area.
    ''' </summary>
    Friend Function AddOneZENLELIXFloor(ByVal AutodeskModel As S_AutoDeskModel, ByVal ZENLELIXFloor As rvtFloors, ByVal i As Integer, ByVal zenlelixArcs() As rvtArcs) As ElementId
        Try
            If ZENLELIXFloor.NumberPoints <= 2 Then
                Return ElementId.InvalidElementId
            End If

            Dim floorSymbol As FloorType
            If ZENLELIXFloor.Section.NumberParameters = 6 Then
                floorSymbol = DefaultDeckFloorType
            Else
                floorSymbol = DefaultSlabFloorType
            End If
            If floorSymbol Is Nothing Then
                Return ElementId.InvalidElementId
            End If

            ' 2020-0102
            ' Support arcs in floors.
            ' Use a code like this for floors or add argument called IsRamp.
            Dim forceCCW As Boolean = False
            Dim zBase As Double
            ' The initial value is replaced by the orientation the call returns, which then sets
            ' the floor normal.
            Dim counterClockwise As Boolean = True
            Dim arrProfile As CurveArray = CreateRevitFloorCurveArray(ZENLELIXFloor.NumberPoints, ZENLELIXFloor.FirstArea, ZENLELIXFloor.X, ZENLELIXFloor.y, ZENLELIXFloor.z, zenlelixArcs, forceCCW, zBase, counterClockwise)
            ' Uses the first vertex's elevation, which matches zBase only when the floor is flat.
            Dim lvlBottom As Level = GetStoryLevelForSAPImport(ZENLELIXFloor.z(1), True)

            ' Floor normal follows the orientation of the profile.
            Dim direction As XYZ = If(counterClockwise, XYZ.BasisZ, -XYZ.BasisZ)

            Dim revitFloor As Floor = pApplication.ActiveUIDocument.Document.Create.NewFloor(arrProfile, floorSymbol, lvlBottom, True, direction)
            If revitFloor Is Nothing Then
                Return ElementId.InvalidElementId
            End If

            UpdateFloorDirectionThicknessAndSection(AutodeskModel, revitFloor, ZENLELIXFloor, False)

            ' Set the structural deck if the section is defined as deck.
            ' 2020-0225
            ' Now always import deck.
            If ZENLELIXFloor.isDeck Then
                ' Assign the whole thickness of the slab to the concrete layer and
                ' ignore the thickness of the sheet steel (this is different from the preview)
                Dim steelThickness As Double = 1 / 96
                ' In Revit's internal feet, 1/96 is 0.125 inch.
                Dim volume_computed As Boolean
                RevitDBUtils.SetDoubleParameter(revitFloor, BuiltInParameter.STRUCTURAL_DECK_CONCRETE_THICKNESS, ZENLELIXFloor.TotalThickness, steelThickness, volume_computed)
            End If

            If Not String.IsNullOrEmpty(ZENLELIXFloor.GUIDS.ETABSGUID) Then
                RevitDBUtils.AssignETABSGUID(revitFloor, ZENLELIXFloor.GUIDS.ETABSGUID, True, Nothing)
            End If
            RevitDBUtils.AssignSharedParameter2(revitFloor, "SAP2000 Name", ZENLELIXFloor.Name)

            Return revitFloor.Id


        Catch exc As Exception
            AddWarning(exc.Message, 0, "add new floor")
            AddOneZENLELIXFloor = ElementId.InvalidElementId
        End Try
    End Function

    Friend Function ImportAddZENLELIXFloorOpenings(ByVal NumberRevitFloors As Integer, ByVal ZENLELIXFloors() As rvtFloors, ByVal importedFloors As SortedDictionary(Of Integer, ElementId)) As Boolean
        Dim Openings As Integer
        Dim i, ii As Integer
        Dim limits() As udtObjectLimit
        'This routine brings in openings into the Revit file from the ZenleLixX file 
        'created by ZenleLix as openings are not imported directly.  Instead ZenleLix creates
        'a floor for each opening and marks the opening as a hole in the text input file.
        'Revit automatically cuts a hole in the floor if an opening is inserted into
        'the model in the right place and in the right way.  This routine cuts all
        'the holes in the Revit floors to create the same openings as were defined
        'in ZenleLix. It also deletes the floors created for each opening by ZenleLix.

        If importedFloors Is Nothing Then
            Return False
        End If

        Openings = 0
        ' Indices run 0 to NumberRevitFloors; 0 is unused so limits lines up with the 1-based
        ' floor array.
        ReDim limits(NumberRevitFloors)
        ' Extents of every floor are computed before any opening is cut, because the parent search
        ' compares each opening against all floors.
        For i = 1 To NumberRevitFloors
            If ZENLELIXFloors(i).IsOpening Then
                Openings = Openings + 1
            End If
            ' Initialized first so that a floor whose extents throw still has a defined entry for
            ' the parent search.
            limits(i).initialize()
            Try
                limits(i) = CydeRenGeom.FillLimit(ZENLELIXFloors(i).NumberPoints, ZENLELIXFloors(i).X, ZENLELIXFloors(i).y, ZENLELIXFloors(i).z)
            Catch exc As Exception
                AddWarning(exc.Message, 0, "retrieve ZenleLix object extents")
            End Try
        Next i

        '2.0.2013	The order of imports machers the order of the VBA added typeIDs to the export module
        '			Therefore ith VBA and Revit objects always match

        ii = 0
        ' Each opening failure is logged and the loop continues; the function returns False only
        ' when importedFloors is Nothing.
        For i = 1 To NumberRevitFloors
            Try
                If ZENLELIXFloors(i).IsOpening Then
                    ii = ii + 1
                    StatusForm.lbl.Text = "Adding Floor..." + "(" + Trim(Str(ii)) + "/" + Openings.ToString + ")"
                    StatusForm.Refresh()
                    AddOneZENLELIXFloorOpening(ZENLELIXFloors(i), i, NumberRevitFloors, importedFloors, limits)
                End If
            Catch exc As Exception
                AddWarning(exc.Message, 0, "add new floor opening")
            End Try
        Next i
        Return True
    End Function

    ''' <summary>
    ''' Returns InvalidElementId without logging a warning when no host is found or anything throws.
    ''' </summary>
    Friend Function AddOneZENLELIXFloorOpening(ByVal ZENLELIXFloor As rvtFloors, ByVal i As Integer, NumberRevitFloors As Integer, ByVal floors As SortedDictionary(Of Integer, ElementId), ByVal floorLimits() As udtObjectLimit) As ElementId

        'Called by ImportAddZENLELIXFloorOpenings

        'AddOneZENLELIXFloorOpening creates a door or window opening in the Revit model
        'Revit automatically creates an opening in the floor
        'for each window or door hence the hole in the flooor IS the window or door opening 
        'as far as Revit is concerned.

        Try

            If ZENLELIXFloor.NumberPoints = 0 Then
                Return ElementId.InvalidElementId
            End If

            Dim areaToBeHosted As Integer
            areaToBeHosted = FindOpeningParentArea(i, NumberRevitFloors, floorLimits)

            ' 2020.01.12
            ' A hosting area for an opening may not be found due to roundoff.
            If areaToBeHosted <= 0 OrElse Not floors.ContainsKey(areaToBeHosted) Then
                ' The hosting area could not be found!
                Return ElementId.InvalidElementId
            End If

            Dim loop1 As CurveArray = pApplication.Application.Create.NewCurveArray
            For j As Integer = 1 To ZENLELIXFloor.NumberPoints

                ' All opening vertices are placed at the first vertex's elevation.
                Dim vertex1 As New XYZ(ZENLELIXFloor.X(j), ZENLELIXFloor.y(j), ZENLELIXFloor.z(1))
                Dim vertex2 As XYZ
                ' The last edge closes the loop back to the first vertex.
                If j = ZENLELIXFloor.NumberPoints Then
                    vertex2 = New XYZ(ZENLELIXFloor.X(1), ZENLELIXFloor.y(1), ZENLELIXFloor.z(1))
                Else
                    vertex2 = New XYZ(ZENLELIXFloor.X(j + 1), ZENLELIXFloor.y(j + 1), ZENLELIXFloor.z(1))
                End If
                If Not CydeRenGeom.SameDBXYZs(vertex1, vertex2, 0.01) Then
                    Dim curLine As Line = Line.CreateBound(vertex1, vertex2)
                    loop1.Append(curLine)
                End If
            Next j

            Dim revitFloor As Floor = TryCast(pApplication.ActiveUIDocument.Document.GetElement(floors(areaToBeHosted)), Floor)
            ' True cuts the opening perpendicular to the host face.
            Dim openingFloor As Opening = pApplication.ActiveUIDocument.Document.Create.NewOpening(revitFloor, loop1, True)
            If openingFloor IsNot Nothing Then
                If Not String.IsNullOrEmpty(ZENLELIXFloor.GUIDS.ETABSGUID) Then
                    RevitDBUtils.AssignETABSGUID(openingFloor, ZENLELIXFloor.GUIDS.ETABSGUID, False, Nothing)
                End If
            End If
            Return openingFloor.Id
        Catch exc As Exception
            Return ElementId.InvalidElementId
        End Try

    End Function

    ''' <summary>
    ''' A composite deck type needs both a usable deck layer and a structural layer; a missing type
    ''' or structure counts as no deck.
    ''' </summary>
    Friend Function FloorTypeIsCompositeDeck(ByVal floorSymbol As FloorType) As Boolean
        'The type is deck, if it has (1) a layer with Function, Structural and (2) a layer with DeckProfile
        'According to UI, only deck type has these 2 parameters.

        If floorSymbol Is Nothing Then Return False
        Dim strStruct As CompoundStructure = floorSymbol.GetCompoundStructure
        If strStruct Is Nothing Then Return False

        Dim layers As IList(Of CompoundStructureLayer) = strStruct.GetLayers

        Dim idxDeck As Integer = GetIndexOfDeckLayer(layers)
        If idxDeck = -1 Then Return False

        Dim idxStruct As Integer = GetIndexOfStructuralLayer(layers)
        If idxStruct = -1 Then Return False

        Return True
    End Function

    ''' <summary>
    ''' Returns the 0-based index of the first deck layer that has a profile and Bound or Standalone
    ''' embedding, or -1 if there is none.
    ''' </summary>
    Friend Function GetIndexOfDeckLayer(ByVal layers As IList(Of CompoundStructureLayer)) As Integer
        If layers Is Nothing OrElse layers.Count = 0 Then Return -1

        For i As Integer = 0 To layers.Count - 1
            With layers(i)
                If .Function = MaterialFunctionAssignment.StructuralDeck Then
                    If .DeckProfileId <> ElementId.InvalidElementId Then
                        Select Case .DeckEmbeddingType
                            Case StructDeckEmbeddingType.Bound, StructDeckEmbeddingType.Standalone
                                Return i
                        End Select
                    End If
                End If
            End With
        Next

        Return -1
    End Function

    Friend Function GetIndexOfStructuralLayer(ByVal layers As IList(Of CompoundStructureLayer)) As Integer
        If layers Is Nothing OrElse layers.Count = 0 Then Return -1

        For i As Integer = 0 To layers.Count - 1
            If layers(i).Function = MaterialFunctionAssignment.Structure Then
                Return i
            End If
        Next

        Return -1
    End Function

    Friend Function CreateRevitFloorCurvesList(
            ByVal numPnts As Integer,
            ByVal area As rvtPlaneArea,
            ByVal x() As Double,
            ByVal y() As Double,
            ByVal z() As Double,
            ByVal zenlelixArcs() As rvtArcs,
            ByVal forceCcw As Boolean,
            ByRef minz As Double,
            ByRef CounterClockwiseCurve As Boolean
            ) As List(Of Curve)
        ' 2020-0926
        Dim revitOrientationIsCounterClockwise As Boolean = IsPlaneAreaCounterClockwise(numPnts, area, x, y, z, zenlelixArcs)
        CounterClockwiseCurve = revitOrientationIsCounterClockwise
        ' It seems that computing the CounterClockwise property with orientedarea is unreliable
        ' likely due to round-off. Compare number of arcs instead.
        Dim numArcs As Integer
        Dim numArcsCw As Integer
        Dim numArcsCcw As Integer
        numArcs = CountAreaArcs(area, zenlelixArcs, numArcsCcw, numArcsCw)
        ' Orientation rule: forceCcw always gives counter-clockwise; otherwise, if there are arcs,
        ' the majority arc direction decides, and a tie gives clockwise because the test is
        ' strict; with no arcs the signed area decides.
        If forceCcw Then
            CounterClockwiseCurve = True
        Else
            If numArcs > 0 Then
                ' Don't change external boundary for now.
                CounterClockwiseCurve = (numArcsCcw > numArcsCw)
            End If
        End If
        ' The profile is walked backwards when the wanted orientation differs from the geometric
        ' one found from the signed area.
        Dim reverse As Boolean = (CounterClockwiseCurve <> revitOrientationIsCounterClockwise)

        'Revit Revision 12.4086 has a problem if multiple floors overlap, So increase the z value in future
        Dim answer As New List(Of Curve)

        ' Points and arcs come from area when it has points; otherwise the plain x, y, z arrays
        ' with numPnts are used and no arcs are possible.
        If area.NumberPoints > 0 Then
            ' Story load. 
            minz = area.Ptz(1)
            For i = 2 To area.NumberPoints
                minz = Min(area.Ptz(i), minz)
            Next i
            ' Start construction of outline.
            If reverse Then
                For i As Integer = area.NumberPoints To 1 Step -1
                    If area.arcNo(i) > 0 Then
                        Dim arc As rvtArcs = zenlelixArcs(area.arcNo(i))
                        ' Determine if arc should be reversed.

                        ' Added 2020.09.11
                        Dim reverseArc As Boolean = (arc.ClockWise <> CounterClockwiseCurve)
                        ' Tessellate closed revit contours. This will not work for openings.
                        Dim tessellate As Boolean = forceCcw Or Not reverseArc
                        AppendHorArc(arc, minz, True, tessellate, answer)
                    Else
                        ' Wraps to the first vertex after the last; with 4 points, i = 4 gives i2
                        ' = 1. Going from i2 to i here is what reverses each edge.
                        Dim i2 As Integer = i Mod area.NumberPoints + 1
                        AppendHorLine(area.Ptx(i2), area.Pty(i2), area.Ptx(i), area.Pty(i), minz, answer)
                    End If
                Next i
            Else
                For i As Integer = 1 To area.NumberPoints
                    If area.arcNo(i) > 0 Then
                        Dim arc As rvtArcs = zenlelixArcs(area.arcNo(i))
                        ' Determine if arc should be reversed.

                        ' Add 2020.09.11
                        Dim reverseArc As Boolean = (arc.ClockWise <> CounterClockwiseCurve)
                        ' Tessellate closed revit contours. This will not work for openings.
                        Dim tessellate As Boolean = forceCcw Or Not reverseArc
                        AppendHorArc(arc, minz, False, tessellate, answer)
                    Else
                        Dim i2 As Integer = i Mod area.NumberPoints + 1
                        AppendHorLine(area.Ptx(i), area.Pty(i), area.Ptx(i2), area.Pty(i2), minz, answer)
                    End If
                Next i
            End If
        Else
            ' Deck load
            minz = z(1)
            For i = 2 To numPnts
                minz = Min(z(i), minz)
            Next i

            If reverse Then
                For i As Integer = numPnts To 1 Step -1
                    ' Go backwards in order to reverse the curve.
                    ' i2 represents index2, the next vertex after vertex i
                    Dim i2 As Integer = i Mod numPnts + 1
                    AppendHorLine(x(i2), y(i2), x(i), y(i), minz, answer)
                Next i
            Else
                ' Create standard counter-clockwise curves
                For i As Integer = 1 To numPnts
                    ' i2 represents index2, the next vertex after vertex i
                    Dim i2 As Integer = i Mod numPnts + 1
                    AppendHorLine(x(i), y(i), x(i2), y(i2), minz, answer)
                Next i
            End If
        End If

        Return answer
    End Function

    Friend Function CreateRevitFloorCurveArray(
            ByVal numPnts As Integer,
            ByVal area As rvtPlaneArea,
            ByVal x() As Double,
            ByVal y() As Double,
            ByVal z() As Double,
            ByVal zenlelixArcs() As rvtArcs,
            ByVal forceCcw As Boolean,
            ByRef minz As Double,
            ByRef CounterClockwiseCurve As Boolean
            ) As CurveArray

        ' 2020-01-02
        Dim listCurves As List(Of Curve) = CreateRevitFloorCurvesList(numPnts, area, x, y, z, zenlelixArcs, forceCcw, minz, CounterClockwiseCurve)

        Dim answer As New CurveArray
        For Each rvtCurve As Curve In listCurves
            answer.Append(rvtCurve)

        Next

        Return answer
    End Function

    Private Function GetPlaneAreaOutline(
            ByVal numPnts As Integer,
            ByVal area As rvtPlaneArea,
            ByVal x() As Double,
            ByVal y() As Double,
            ByVal z() As Double,
            ByVal zenlelixArcs() As rvtArcs) As List(Of XYZ)
        Dim answer As New List(Of XYZ)
        If area.NumberPoints > 0 Then
            For i As Integer = 1 To area.NumberPoints
                Dim ptx As XYZ
                If area.arcNo(i) > 0 Then
                    Dim arc As rvtArcs = zenlelixArcs(area.arcNo(i))
                    ' Only the arc end point is used, so the sign of the area comes from the chord
                    ' polygon and ignores the arc bulge.
                    ptx = arc.EndPoint
                    answer.Add(ptx)
                Else
                    Dim i2 As Integer = i Mod area.NumberPoints + 1
                    ptx = New XYZ(area.Ptx(i2), area.Pty(i2), area.Ptz(i2))
                    answer.Add(ptx)
                End If
            Next i
        Else
            For i As Integer = 1 To numPnts
                Dim i2 As Integer = i Mod numPnts + 1
                Dim pt1 As New XYZ(x(i2), y(i2), z(i2))
                answer.Add(pt1)
            Next i
        End If
        Return answer
    End Function

    Private Function IsPlaneAreaCounterClockwise(
            ByVal numPnts As Integer,
            ByVal area As rvtPlaneArea,
            ByVal x() As Double,
            ByVal y() As Double,
            ByVal z() As Double,
            ByVal zenlelixArcs() As rvtArcs) As Boolean
        Dim outline As List(Of XYZ) = GetPlaneAreaOutline(numPnts, area, x, y, z, zenlelixArcs)
        Dim area2 As Double

        area2 = CydeRenGeom.OrientedArea(outline, XYZ.BasisZ)

        ' A degenerate outline with zero area counts as clockwise.
        Return area2 > 0.0
    End Function

    Friend Function CountAreaArcs(ByVal area As rvtPlaneArea, ByVal zenlelixArcs() As rvtArcs, ByRef ccw As Integer, ByRef clockwise As Integer) As Integer
        '2020.09.18
        ' Returns the number of arcnos and
        ' computes number of clockwise and number of CCW arcs.
        If area.NumberPoints = 0 Or EXRFileVersionNumber < 5 Then
            Return 0
        End If
        ' Counts edges that are arcs; straight edges are not included.
        Dim arcLineNumber As Integer = 0
        clockwise = 0
        ccw = 0
        For i = 1 To area.NumberPoints

            If area.arcNo(i) Then
                Dim arc As rvtArcs = zenlelixArcs(area.arcNo(i))
                ' Code added 2020.09.16
                arcLineNumber += 1
                If arc.ClockWise Then
                    clockwise += 1
                Else
                    ccw += 1
                End If
            End If
        Next i

        Return arcLineNumber

    End Function

    Private Sub AppendHorArc(ByVal arc As rvtArcs,
                             ByVal z As Double,
                             ByVal reverse As Boolean,
                             ByVal tessellate As Boolean,
                             ByRef answer As List(Of Curve))
        'Assumes that all the slab boundary points in ZenleLix are horizontal
        Dim pt1 As XYZ = arc.StartPoint
        Dim start As XYZ = New XYZ(pt1.X, pt1.Y, z)
        Dim pt2 As XYZ = arc.EndPoint
        Dim [end] As XYZ = New XYZ(pt2.X, pt2.Y, z)
        Dim pt3 As XYZ = arc.IntermediatePoint
        Dim middle As XYZ = New XYZ(pt3.X, pt3.Y, z)
        Dim newarc As Arc
        If reverse Then
            ' Swapping start and end while keeping the middle point gives the same arc traversed
            ' the other way.
            newarc = Autodesk.Revit.DB.Arc.Create([end], start, middle)
        Else
            newarc = Autodesk.Revit.DB.Arc.Create(start, [end], middle)
        End If
        If tessellate Then
            ' Consecutive tessellation points are joined by lines; points closer than 0.01 are
            ' dropped by AppendHorLine.
            Dim tessellater As IList(Of XYZ) = newarc.Tessellate()
            For ip As Integer = 0 To tessellater.Count - 2
                AppendHorLine(tessellater(ip).X, tessellater(ip).Y, tessellater(ip + 1).X, tessellater(ip + 1).Y, z, answer)
            Next
        Else
            answer.Add(newarc)
        End If

    End Sub

    Private Sub AppendHorLine(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double, ByVal z As Double, ByVal answer As List(Of Curve))
        'Assumes that all the slab boundary points in ZenleLix are horizontal
        Dim rPoint1 As XYZ = New XYZ(x1, y1, z)
        Dim rPoint2 As XYZ = New XYZ(x2, y2, z)
        ' Edges shorter than 0.01 are skipped because Line.CreateBound throws when the two points
        ' are too close together.
        If CydeRenGeom.SameDBXYZs(rPoint1, rPoint2, 0.01) Then Exit Sub
        Dim rLine As Line = Line.CreateBound(rPoint1, rPoint2)
        answer.Add(rLine)
    End Sub

    ''' <summary>
    ''' Builds a horizontal line at the lowest elevation, running from the midpoint of the two
    ''' lowest vertices to the midpoint of the two highest. Example: low midpoint (0,0,0) and high
    ''' midpoint (10,0,2) give a run of 10, a rise of 2 and angle Atan(0.2), about 0.197 rad.
    ''' </summary>
    Private Function CreateRevitFloorSlope(ByVal ZENLELIXFloor As rvtFloors, ByRef angle As Double) As Line
        'Assumes that all the slab boundary points in ZenleLix are horizontal
        ' 2020-0802
        ' This is a lot of work to compute the line normal to the heighst edge in the ramp.

        Dim index(0 To ZENLELIXFloor.NumberPoints) As Integer
        Dim minz As Double = ZENLELIXFloor.z(1)
        For i = 1 To ZENLELIXFloor.NumberPoints
            index(i) = i
            minz = Min(ZENLELIXFloor.z(i), minz)
        Next i

        ' Sort indices from lowest z coordinate to highest.
        RearrangeZCoordinates(index, ZENLELIXFloor.z)
        ' 2020.08.03
        ' find middle point of segment with two lowest levels.
        Dim ixLow1 As Integer = index(1)
        Dim ixLow2 As Integer = index(2)
        ' Needs at least 3 points; with exactly 3 points the middle vertex belongs to both the low
        ' pair and the high pair.
        Dim ixHigh1 As Integer = index(ZENLELIXFloor.NumberPoints - 1)
        Dim ixHigh2 As Integer = index(ZENLELIXFloor.NumberPoints)
        Dim xCenterLow As Double = 0.5 * (ZENLELIXFloor.X(ixLow1) + ZENLELIXFloor.X(ixLow2))
        Dim xCenterHigh As Double = 0.5 * (ZENLELIXFloor.X(ixHigh1) + ZENLELIXFloor.X(ixHigh2))
        Dim yCenterLow As Double = 0.5 * (ZENLELIXFloor.y(ixLow1) + ZENLELIXFloor.y(ixLow2))
        Dim yCenterHigh As Double = 0.5 * (ZENLELIXFloor.y(ixHigh1) + ZENLELIXFloor.y(ixHigh2))
        Dim zCenterLow As Double = 0.5 * (ZENLELIXFloor.z(ixLow1) + ZENLELIXFloor.z(ixLow2))
        Dim zCenterHigh As Double = 0.5 * (ZENLELIXFloor.z(ixHigh1) + ZENLELIXFloor.z(ixHigh2))
        Dim yxdiff As Double = Sqrt((xCenterHigh - xCenterLow) ^ 2 + (yCenterHigh - yCenterLow) ^ 2) 'projection of ramp length on xy plane
        ' The rise is never negative because the indices are sorted by z, so the angle stays
        ' within 0 to PI/2.
        Dim z As Double = (zCenterHigh - zCenterLow)
        angle = CalCulateAngle(yxdiff, z)
        Dim start As New XYZ(xCenterLow, yCenterLow, minz)
        Dim [end] As New XYZ(xCenterHigh, yCenterHigh, minz)
        Return Line.CreateBound(start, [end])
    End Function

    ''' <summary>
    ''' Returns the direction of (xDiff, ydiff) in radians within [0, 2*PI). Both values zero give
    ''' PI/2, not 0.
    ''' </summary>
    Private Function CalCulateAngle(ByVal xDiff As Double, ByVal ydiff As Double) As Double
        Dim angle As Double
        Dim PI As Double = 4.0 * Atan(1.0)
        Dim ang As Double
        If xDiff = 0.0 Then
            If ydiff >= 0 Then
                ang = PI / 2
            Else
                ang = 3 * PI / 2
            End If
            angle = ang
        ElseIf ydiff = 0.0 Then
            If xDiff >= 0.0 Then
                ang = 0.0
            Else
                ang = PI
            End If
            angle = ang
        ElseIf xDiff <> 0.0 And ydiff <> 0.0 Then
            ang = Atan(ydiff / xDiff)
            If xDiff > 0.0 And ydiff > 0.0 Then
                ang = Abs(ang)
            End If
            If xDiff < 0.0 And (ydiff > 0.0) Then
                ang = PI - Abs(ang)
            End If
            If xDiff < 0.0 And (ydiff < 0) Then
                ang = PI + Abs(ang)
            End If
            If xDiff > 0.0 And (ydiff < 0.0) Then
                ang = 2 * PI - Abs(ang)
            End If
            angle = ang
        End If
        Return angle
    End Function

    Private Sub RearrangeZCoordinates(ByRef indices() As Integer, ByVal z() As Double)
        Dim temp As Integer

        ' Sorts only indices(1) to indices(Count - 1) ascending by z; index 0 is left unused to
        ' match the 1-based point arrays.
        For i As Integer = 1 To indices.Count - 2
            temp = indices(i)
            For arrangeindex As Integer = i + 1 To indices.Count - 1
                If z(indices(arrangeindex)) < z(temp) Then
                    indices(i) = indices(arrangeindex)
                    indices(arrangeindex) = temp
                    temp = indices(i)
                End If
            Next arrangeindex
        Next i

    End Sub

    Friend Sub ImportAddZENLELIXLevel(ByVal NumberLevels As Integer, ByVal ZENLELIXLevels() As rvtLevels)
        XMLMainElementAdd("Add-New-Level", "5", 0, Nothing, Nothing)

        ' 2020.08.21
        ' Redefine variables and keep all in array. Assume Revit sorts according to elevation, not height order.
        Dim i As Integer
        Dim lev As Level
        Dim lev1 As Level
        Dim IterationNumber As Integer
        Dim NumStories As Integer
        Dim height(0) As Double
        Dim label(0) As String
        Dim dictNameHeight As New SortedDictionary(Of String, Double)(StringComparer.OrdinalIgnoreCase)
        Try
            ' Sort levels from lowest to highest an save in order. It is assumed that sorted elevation = story level.
            NumStories = SortZENLELIXLevels(NumberLevels, ZENLELIXLevels, height, label, dictNameHeight)
            SetSAPLevelCutoffs(NumberLevels, ZENLELIXLevels, dictNameHeight)
            ' Add levels from bottom to top.

            Dim destLevel As Level

            ' Create dictionary of existing levels with name as key in a loop. 
            Dim dictNameLevel As New SortedDictionary(Of String, Level)(StringComparer.OrdinalIgnoreCase)
            ' Names are matched case-insensitively; if two levels share a name, the one that comes
            ' later in elevation order wins.
            For Each lev1 In levelsDictionary.Values
                dictNameLevel(lev1.Name) = lev1
            Next

            ' Rename and set heights of existing Revit levels in model to match SAP2000 model.
            ' Keep track of special cases where that cannot happen and keep invalid levels.
            Dim invalidIndices As New List(Of Integer)(NumStories)
            ' Keep track of all existing names to use in next step.
            Dim setOfRevitLevelNames As New SortedSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For i = 1 To NumStories
                Dim storyname As String = label(i)
                If Not String.IsNullOrEmpty(storyname) Then
                    If Not dictNameLevel.ContainsKey(storyname) Then
                        ' The Revit model does not have a story by this name.
                        ' This is rare to occur at this stage.
                        ' It happens if the story level has no spaces or floors matching the SAP2000 model.
                        invalidIndices.Add(i)
                        Continue For
                    End If
                    ' Keep track of all existing Revit names that can be used.
                    setOfRevitLevelNames.Add(storyname)

                    ' Get existing Revit level with this label.
                    destLevel = dictNameLevel(storyname)
                    Dim projElevation As Double = destLevel.ProjectElevation
                    Dim heightSAP As Double = height(i)
                    ' If elevations match extremely well, there is nothing to do.
                    If Abs(projElevation - heightSAP) < 0.01 Then
                        Continue For
                    End If
                    ' Revit elevation needs to be changed.
                    ' levelsDictionary has one item for each level defined in the model.
                    If levelsDictionary.ContainsKey(heightSAP) Then
                        ' Another Revit level already has elevation set to this SAP model level.
                        ' Swap the elevations of both.
                        Dim destLevel2 As Level = levelsDictionary(heightSAP)
                        ' Both levels are moved before the dictionary is rewritten, and both keys
                        ' are replaced so each elevation still maps to exactly one level.
                        SetLevelProjectElevation(destLevel2, projElevation)
                        SetLevelProjectElevation(destLevel, heightSAP)
                        levelsDictionary(projElevation) = destLevel2
                        levelsDictionary(heightSAP) = destLevel
                    Else
                        ' Change the elevation in Revit model and dictionary for current level.
                        SetLevelProjectElevation(destLevel, heightSAP)
                        levelsDictionary(heightSAP) = destLevel
                        ' Old elevation may not be matched with any SAP2000 story, in which case remove from dictionary.
                        If levelsDictionary.ContainsKey(projElevation) Then
                            ' The old key differs from heightSAP by at least 0.01, so this never
                            ' removes the entry just added.
                            levelsDictionary.Remove(projElevation)
                        End If
                    End If
                Else

                    ' The story has been deleted by SAP and there is no story with that name in SAP.
                    ' This is not an error, related to a bad user experience of SAP.
                    invalidIndices.Add(i)
                End If
            Next

            ' Reuse Revit model levels that do not match a SAP model level
            ' for the SAP model levels that are still missing.
            i = 1
            ' SortedDictionary yields levels in ascending elevation, so the lowest unmatched Revit
            ' levels are reused first.
            For Each lev1 In levelsDictionary.Values
                If setOfRevitLevelNames.Contains(lev1.Name) Then
                    ' This level is a Revit model level that already matches a SAP model.
                    Continue For
                End If
                ' i counts only unmatched Revit levels visited; surplus levels beyond the missing
                ' stories are left unchanged.
                If i <= invalidIndices.Count Then
                    ' Move and/or rename a Revit model level to match an item in the SAP model.
                    IterationNumber = IterationNumber + 1
                    If StatusForm IsNot Nothing Then
                        StatusForm.lbl.Text = "Adding Story Level..." + "(" + Trim(Str(IterationNumber)) + "/" + Trim(Str(NumberLevels)) + ")"
                        StatusForm.Refresh()
                    End If
                    ' Process level with array index k instead of list index i.
                    Dim k As Integer = invalidIndices(i - 1)
                    lev1.Elevation = height(k)
                    If Not String.IsNullOrEmpty(label(k)) Then
                        lev1.Name = label(k)
                    End If
                End If
                i = i + 1
            Next
            ' The level loop ran out of Revit model levels that can be reused, so new ones need
            ' to be created using Level.Create(doc, height)
            For i = i To invalidIndices.Count

                ' Process level with array index k instead of list index i.
                Dim k As Integer = invalidIndices(i - 1)
                ' This loop resumes at the first missing story the reuse loop did not cover, and
                ' runs zero times if reuse covered them all.
                Dim SAPElevation As Double = height(k)
                ' Code updated 2018.03.12
                lev = Level.Create(pApplication.ActiveUIDocument.Document, SAPElevation)

                If Not String.IsNullOrEmpty(label(k)) Then
                    lev.Name = label(k)
                End If
                ' Registers the new level by elevation so later elevation lookups find it.
                levelsDictionary(SAPElevation) = lev
            Next

            GC.Collect()
            GC.WaitForPendingFinalizers()
        Catch exc As Exception
            ' A failure stops the remaining levels, but the level list is still rebuilt from the
            ' model afterwards, so levelsDictionary matches whatever was actually changed.
            AddWarning(exc.Message, 0, "add new level")
        End Try
        ' Reset levels and levels dictionary from revit model.
        GetProjectLevels()
    End Sub
    Private Sub SetLevelProjectElevation(ByRef lev As Level, ByVal z As Double)
        ' Code added 2019.09.21
        ' Change the project elevation by changing the elevation of the level.
        Dim offset As Double = lev.Elevation - lev.ProjectElevation
        ' Keeps the level's base offset. Example: Elevation 10 and ProjectElevation 12 give an
        ' offset of -2, so a target project elevation of 20 sets Elevation to 18.
        lev.Elevation = z + offset
    End Sub

End Module
