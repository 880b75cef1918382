' Creates Revit structural loads, load combinations, walls, wall openings and floors from arrays
' of imported records, reading each array from index 1 up to a given count while a status form
' shows progress. Loads and combinations find their load case through FindLoadCaseIdFromName,
' which reads the m_LoadCaseIds map, so that map must already hold the case names or those items
' are skipped. Walls must be created before openings, because ImportAddZENLELIXWall returns a map
' from source index to new wall id and ImportAddZENLELIXWallOpenings uses it to find each
' opening's host wall. Most failures are logged as warnings through modLogFile, so a run carries
' on past bad records.
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Structure

Partial Module modImportNew

#Region "Main Subroutines"

    ''' <summary>
    ''' Builds one Revit point load per record at (X, Y, Z), with force (Fx, Fy, Fz) and moment
    ''' (MomentX, MomentY, MomentZ), and assigns it to the load case named in the record.
    ''' </summary>
    Friend Sub ImportAddZENLELIXPointLoads(NumberPointLoads As Integer, ZENLELIXPointLoads() As rvtPointLoads)
        XMLMainElementAdd("Add-New-PointLoad", "12", 0, Nothing, Nothing)
        ' The Try wraps the whole loop, so the first exception logs one warning and no further
        ' point loads are added. The line-load routine, by contrast, catches errors for each item.
        Try
            Dim J, JJ As Integer
            For J = 1 To NumberPointLoads
                JJ = J
                ' The counter shows the record index, so it still advances over records skipped
                ' for an unknown load case.
                StatusForm.lbl.Text = "Adding Point Load...(" & Trim(Str(JJ)) & "/" & Trim(Str(NumberPointLoads)) & ")"
                StatusForm.Refresh()
                With ZENLELIXPointLoads(JJ)
                    Dim loadCaseId As ElementId = FindLoadCaseIdFromName(.LoadCaseName)
                    ' A record whose load case name cannot be resolved, even after swapping
                    ' underscores for spaces, is skipped silently with no warning.
                    If loadCaseId = ElementId.InvalidElementId Then
                        Continue For
                    End If
                    Dim ploc As XYZ = New XYZ(.X, .Y, .Z)
                    Dim pfor As XYZ = New XYZ(.Fx, .Fy, .Fz)
                    Dim pmom As XYZ = New XYZ(.MomentX, .MomentY, .MomentZ)
                    Dim plnew As PointLoad = PointLoad.Create(pApplication.ActiveUIDocument.Document, ploc, pfor, pmom, Nothing, Nothing)
                    plnew.LoadCaseId = loadCaseId
                    'Nov 25, 2014. Add ETABS GUID for Point Load
                    Dim RevitGUID As Parameter = plnew.Parameter(BuiltInParameter.IFC_EXPORT_ELEMENT_AS)
                    If (Not RevitGUID Is Nothing) AndAlso (Not String.IsNullOrEmpty(.GUIDS.ETABSGUID)) Then
                        RevitGUID.Set(.GUIDS.ETABSGUID)
                    End If
                End With
            Next J
        Catch ex As Exception
            modLogFile.AddWarning(ex.Message, 0, "add new point load")
        End Try
    End Sub

    ''' <summary>
    ''' Builds one Revit line load per record from its start and end points. Start and end force and
    ''' moment vectors are given separately, so the load can vary along its length.
    ''' </summary>
    Friend Sub ImportAddZENLELIXLineLoads(NumberLineLoads As Integer, ZENLELIXLineLoads() As rvtLineLoads)
        Dim J, JJ As Integer
        XMLMainElementAdd("Add-New-LineLoad", "13", 0, Nothing, Nothing)
        For J = 1 To NumberLineLoads
            ' Here the Try sits inside the loop, so a failing record is logged and the next record
            ' is still processed.
            Try
                JJ = J
                StatusForm.lbl.Text = "Adding Line Load...(" & Trim(Str(JJ)) & "/" & Trim(Str(NumberLineLoads)) & ")"
                StatusForm.Refresh()
                With ZENLELIXLineLoads(JJ)

                    Dim loadCaseId As ElementId = FindLoadCaseIdFromName(.LoadCaseName)
                    If loadCaseId = ElementId.InvalidElementId Then
                        Continue For
                    End If

                    Dim lstart As XYZ = New XYZ(.StartX, .StartY, .StartZ)
                    Dim fstart As XYZ = New XYZ(.StartForceX, .StartForceY, .StartForceZ)
                    Dim mstart As XYZ = New XYZ(.StartMomentX, .StartMomentY, .StartMomentZ)
                    Dim lend As XYZ = New XYZ(.EndX, .EndY, .EndZ)
                    Dim fend As XYZ = New XYZ(.EndForceX, .EndForceY, .EndForceZ)
                    Dim mend As XYZ = New XYZ(.EndMomentX, .EndMomentY, .EndMomentZ)

                    ' The load is first created with only the start force and moment. The end
                    ' vectors are written below, and only where they differ from the start.
                    Dim llnew As LineLoad = LineLoad.Create(pApplication.ActiveUIDocument.Document, lstart, lend, fstart, mstart, Nothing, Nothing)
                    Dim tolerance As Double = 6.852177964766101E-07
                    ' The vectors are compared component by component within the fixed tolerance.
                    ' For example, fstart (0,0,-1) and fend (0,0,-2) with equal moments give
                    ' sameForce False and sameMoment True.
                    Dim sameForce As Boolean = fend.IsAlmostEqualTo(fstart, tolerance)
                    Dim sameMoment As Boolean = mend.IsAlmostEqualTo(mstart, tolerance)

                    ' ForceVector2 is written when either the force or the moment differs at the
                    ' two ends. In the example above it becomes (0,0,-2), and MomentVector2 is
                    ' left unchanged.
                    If Not sameForce Or Not sameMoment Then
                        llnew.ForceVector2 = fend
                    End If

                    ' MomentVector2 is written only when the moments differ. If only the force
                    ' differs, the end moment keeps the value set at creation.
                    If Not sameMoment Then
                        llnew.MomentVector2 = mend
                    End If

                    llnew.LoadCaseId = loadCaseId

                    'Nov 25, 2014. Add ETABS GUID for Line Load
                    Dim RevitGUID As Parameter = llnew.Parameter(BuiltInParameter.IFC_EXPORT_ELEMENT_AS)
                    If (Not RevitGUID Is Nothing) AndAlso (Not String.IsNullOrEmpty(.GUIDS.ETABSGUID)) Then
                        RevitGUID.Set(.GUIDS.ETABSGUID)
                    End If
                End With
            Catch exception As Exception
                modLogFile.AddWarning(exception.Message, 0, " add new line load")
            End Try
        Next J
    End Sub

    ''' <summary>
    ''' Creation of each area load is handed to modImport.AddOneCSIAreaLoad together with the arc
    ''' table. There is no Try here, so an exception from that call reaches the caller and stops the
    ''' loop.
    ''' </summary>
    Friend Sub ImportAddZENLELIXAreaLoads(NumberAreaLoads As Integer, ZENLELIXAreaLoads() As rvtAreaLoads, csiarcs() As rvtArcs)
        Dim i As Integer
        Dim J As Integer
        i = 0
        XMLMainElementAdd("Add-New-AreaLoad", "14", 0, Nothing, Nothing)
        For J = 1 To NumberAreaLoads
            ' The counter i counts only area loads that returned a valid id, so the label shows
            ' how many were created out of the total, not the current position in the array.
            If modImport.AddOneCSIAreaLoad(ZENLELIXAreaLoads(J), csiarcs) <> ElementId.InvalidElementId Then
                i = i + 1
                StatusForm.lbl.Text = "Adding Area Load...(" & Trim(Str(i)) & "/" & Trim(Str(NumberAreaLoads)) & ")"
                StatusForm.Refresh()
            End If
        Next J
    End Sub

    ''' <summary>
    ''' Creates one Revit load combination per record. Its components are factor and load case pairs
    ''' taken from the record's 1-based LoadCases and Factors arrays.
    ''' </summary>
    Friend Sub ImportAddZENLELIXLoadCombo(NumberRevitLoadCombos As Integer, ZENLELIXLoadCombos() As rvtLoadCombos)
        Dim J, JJ, K As Integer
        For J = 1 To NumberRevitLoadCombos
            JJ = J
            StatusForm.lbl.Text = "Adding Load Combo...(" & Trim(Str(JJ)) & "/" & Trim(Str(NumberRevitLoadCombos)) & ")"
            StatusForm.Refresh()
            With ZENLELIXLoadCombos(JJ)
                Try

                    Dim components As List(Of LoadComponent) = New List(Of LoadComponent)()

                    ' Load case names that cannot be resolved are dropped from the combination
                    ' without a warning. A combination whose cases all fail to resolve is still
                    ' created, with an empty component list.
                    For K = 1 To .NumberLoadCases
                        Dim loadCaseId As ElementId = FindLoadCaseIdFromName(.LoadCases(K))
                        If loadCaseId <> ElementId.InvalidElementId Then
                            components.Add(New LoadComponent(loadCaseId, .Factors(K)))
                        End If
                    Next

                    ' LoadCombination.Create takes the record's Name as given. If Revit rejects
                    ' it, for example as a duplicate, the catch logs the warning under that name
                    ' and moves on to the next combination.
                    Dim newCombination As LoadCombination = LoadCombination.Create(pApplication.ActiveUIDocument.Document, .Name)
                    newCombination.SetComponents(components)

                    ' Each combination gets its own usage. Because Str pads positive numbers, J =
                    ' 3 gives the name "ZENLELIX- 3".
                    Dim loadCombinationUsage As LoadUsage = LoadUsage.Create(pApplication.ActiveUIDocument.Document, "ZENLELIX-" & Str(J))
                    Dim usgid As New List(Of ElementId)() From {loadCombinationUsage.Id}
                    ' SetUsageIds replaces the combination's usages with a list holding only the
                    ' usage created just above.
                    newCombination.SetUsageIds(usgid)

                Catch ex As Exception
                    modLogFile.AddWarning(ex.Message, 0, "add load combo '" & .Name & "'")
                End Try
            End With
        Next J

    End Sub


    ''' <summary>
    ''' Looks up a load case id in m_LoadCaseIds, first by the exact name and then with every
    ''' underscore turned into a space. For example, "LIVE_ROOF" finds an entry stored as "LIVE
    ''' ROOF". If neither form matches, it returns InvalidElementId, and every caller treats that as
    ''' "skip".
    ''' </summary>
    Friend Function FindLoadCaseIdFromName(inName As String) As ElementId
        ' load case names can have a "_" 

        If m_LoadCaseIds.ContainsKey(inName) Then
            Return m_LoadCaseIds(inName)
        Else
            ' if name has an underscore, replace it with a space
            Dim inName2 As String = inName.Replace("_"c, " "c)
            If m_LoadCaseIds.ContainsKey(inName2) Then
                Return m_LoadCaseIds(inName2)
            Else
                Return ElementId.InvalidElementId
            End If
        End If
    End Function
#End Region

#Region "Wall and Openings Construction"

    ''' <summary>
    ''' The result is keyed by source index J and holds only walls that were actually created.
    ''' Openings look up their parent wall in it by that index. Entries with isOpeningProp are
    ''' skipped here and handled by ImportAddZENLELIXWallOpenings.
    ''' </summary>
    Friend Function ImportAddZENLELIXWall(AutodeskModel As S_AutoDeskModel, NumberRevitWalls As Integer, ZENLELIXWalls() As rvtWalls, zenlelixArcs() As rvtArcs) As SortedDictionary(Of Integer, ElementId)

        XMLMainElementAdd("Add-New-Wall", "9", 0, Nothing, Nothing)
        ' A SortedDictionary keeps the source indices in ascending order. Indices of walls that
        ' failed or were skipped are simply missing from it.
        Dim walls As SortedDictionary(Of Integer, ElementId) = New SortedDictionary(Of Integer, ElementId)()

        ' The first pass counts only real walls, not opening records, so the status label's
        ' denominator matches the walls this routine actually tries to create.
        Dim numberWalls As Integer = 0
        For j = 1 To NumberRevitWalls
            If Not ZENLELIXWalls(j).isOpeningProp Then
                numberWalls += 1
            End If
        Next
        Dim wallCnt As Integer = 0
        For J = 1 To NumberRevitWalls
            If Not ZENLELIXWalls(J).isOpeningProp Then
                wallCnt += 1
                StatusForm.lbl.Text = "Adding Wall...(" & Trim(Str(wallCnt)) & "/" & Trim(Str(numberWalls)) & ")"
                StatusForm.Refresh()
                Try
                    Dim newWallId As ElementId = AddOneZENLELIXWall(AutodeskModel, ZENLELIXWalls(J), zenlelixArcs, J)
                    If newWallId <> ElementId.InvalidElementId Then
                        ' Only valid ids are stored, so later lookups by index through ContainsKey
                        ' fail for walls that were not created.
                        walls(J) = newWallId
                    End If
                Catch ex As Exception
                    modLogFile.AddWarning(ex.Message, 0, "add new wall")
                End Try
            End If
        Next J

        Return walls
    End Function


    ''' <summary>
    ''' Creates one Revit wall from a record with at least three points, on the first wall type
    ''' found in AvailableWallTypes. The geometry branch is chosen from the record's shape flags and
    ''' from EXRFileVersionNumber. The wall is then constrained to levels and offsets, sized, and
    ''' tagged with the source GUID and name.
    ''' </summary>
    Friend Function AddOneZENLELIXWall(AutodeskModel As S_AutoDeskModel, ZENLELIXWall As rvtWalls, zenlelixArcs() As rvtArcs, i As Integer) As ElementId

        Try
            If ZENLELIXWall.NumberPoints < 3 Then
                Return (ElementId.InvalidElementId)
            End If

            Dim chosenWallType As WallType = Nothing
            If AvailableWallTypes IsNot Nothing AndAlso AvailableWallTypes.Count > 0 Then
                chosenWallType = AvailableWallTypes.First().Value
            End If
            If (chosenWallType Is Nothing) Then
                Return (ElementId.InvalidElementId)
            End If

            Dim zmin, zmax, zclosestToMin, zclosestToMax As Double
            Dim tolerance As Double = 1.25 / 12     ' Do not draw walls less than 1.25 inch
            ' GetMinMaxElevations fills the four elevations through ByRef arguments. They are
            ' copied into new local names below and passed to the offset routines.
            ZENLELIXWall.GetMinMaxElevations(zmin, zmax, zclosestToMin, zclosestToMax)

            If System.Math.Abs(zmin - zmax) < tolerance Then
                ' Do not draw walls less than 1.25 inch
                modLogFile.AddWarning("", 0, "Wall less than 1.25 inch in height not imported")
                Return ElementId.InvalidElementId
            End If

            Dim zlower As Double = zmin
            Dim zupper As Double = zmax
            Dim zbase As Double = zclosestToMin
            Dim ztop As Double = zclosestToMax

            ' The base level is chosen from the lowest elevation and the top level from the
            ' highest. If either cannot be found, no wall is created and no warning is logged.
            Dim slevl As Level = modImport.GetStoryLevelForSAPImport(zlower, True)
            Dim tlevl As Level = modImport.GetStoryLevelForSAPImport(zupper, True)
            If (slevl Is Nothing) Or (tlevl Is Nothing) Then
                Return ElementId.InvalidElementId
            End If

            ' Create the new Revit wall
            Dim newwall As Wall = Nothing
            If ZENLELIXWall.isRectangularWall Then
                Dim baseLine As Autodesk.Revit.DB.Line = CreateRectangularWallBaseLine(ZENLELIXWall)
                If (baseLine IsNot Nothing) Then
                    ' A rectangular wall is drawn as a location line on the base level. Height and
                    ' top constraint are set later by SetNewWallTopOffset.
                    newwall = Wall.Create(pApplication.ActiveUIDocument.Document, baseLine, slevl.Id, True)
                End If
            ElseIf modImport.EXRFileVersionNumber >= 5 And ZENLELIXWall.isArcWall Then
                Dim baseArc As Autodesk.Revit.DB.Arc = CreateWallBaseArc(ZENLELIXWall, zenlelixArcs)
                If baseArc IsNot Nothing Then
                    newwall = Wall.Create(pApplication.ActiveUIDocument.Document, baseArc, slevl.Id, True)
                End If
            ElseIf (ZENLELIXWall.isVerticalWall) Then
                ' A vertical wall becomes a profile wall built from its polygon. This happens when
                ' it has exactly 4 points and is not an arc, or for any vertical wall when the
                ' file version is at least 4. Example: a version-4 file with a vertical arc wall
                ' reaches this branch and gets a straight-edged profile from its points. A
                ' version-3 vertical wall with 5 points matches neither case, so it yields no wall
                ' and no warning.
                If (ZENLELIXWall.NumberPoints = 4 And Not ZENLELIXWall.isArcWall) Or (modImport.EXRFileVersionNumber >= 4) Then
                    Dim baseCurves As List(Of Curve) = CreatePolygonalWallCurves(ZENLELIXWall)
                    newwall = Wall.Create(pApplication.ActiveUIDocument.Document, baseCurves, True)
                End If
            Else
                modLogFile.AddWarning("", 0, "Slanted wall(s) not imported")
            End If

            If Not newwall Is Nothing Then

                ' The base is set before the top because SetNewWallTopOffset measures an
                ' unconnected height from zlower.
                SetNewWallBaseOffset(newwall, slevl, zlower, zbase)
                SetNewWallTopOffset(newwall, tlevl, zlower, zupper, ztop)

                ' The wall type chosen above is the first available one. Final thickness and
                ' section are left to this call, which also receives the source record.
                modImport.UpdateWallThicknessAndSection(AutodeskModel, newwall, ZENLELIXWall, False)

                If Not String.IsNullOrEmpty(ZENLELIXWall.GUIDS.ETABSGUID) Then
                    RevitDBUtils.AssignETABSGUID(newwall, ZENLELIXWall.GUIDS.ETABSGUID, True, Nothing)
                End If

                RevitDBUtils.AssignSharedParameter2(newwall, "SAP2000 Name", ZENLELIXWall.Name)
                Return newwall.Id
            End If
            Return ElementId.InvalidElementId
        Catch ex As Exception
            modLogFile.AddWarning(ex.Message, 0, "add new wall")
            Return ElementId.InvalidElementId
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing when the two end points lie within 0.01 of each other, so Line.CreateBound
    ''' is never asked for a zero-length line.
    ''' </summary>
    Private Function CreateRectangularWallBaseLine(ZENLELIXWall As rvtWalls) As Autodesk.Revit.DB.Line
        Dim p1 As XYZ = ZENLELIXWall.rectangularWallStartPoint
        Dim p2 As XYZ = ZENLELIXWall.rectangularWallEndPoint
        If CydeRenGeom.SameDBXYZs(p1, p2, 0.01) Then
            Return Nothing
        Else
            Return Autodesk.Revit.DB.Line.CreateBound(p1, p2)
        End If
    End Function

    ''' <summary>
    ''' lowestArcNo is a 1-based index into the arc table, and 0 means the wall has no arc. The arc
    ''' passes through the stored start, intermediate and end points.
    ''' </summary>
    Friend Function CreateWallBaseArc(ZENLELIXWall As rvtWalls, zenlelixArcs() As rvtArcs) As Autodesk.Revit.DB.Arc
        Dim arcNo As Integer = ZENLELIXWall.lowestArcNo
        If arcNo = 0 Then
            Return Nothing
        Else
            Dim acsiArc As rvtArcs = zenlelixArcs(arcNo)
            Return Arc.Create(acsiArc.StartPoint, acsiArc.EndPoint, acsiArc.IntermediatePoint)
        End If
    End Function

    ''' <summary>
    ''' Builds a closed loop of lines through the wall's 1-based points. Edges whose two ends lie
    ''' within 0.01 are dropped, so repeated points do not create zero-length lines.
    ''' </summary>
    Private Function CreatePolygonalWallCurves(ZENLELIXWall As rvtWalls) As List(Of Curve)
        Dim baseCurves As List(Of Curve) = New List(Of Curve)()
        Dim n As Integer = ZENLELIXWall.NumberPoints
        For k As Integer = 0 To n - 1
            ' At k = 0 the edge joins the last point to the first, which closes the loop. With n =
            ' 4 the edges are 4→1, 1→2, 2→3 and 3→4.
            Dim k0 As Integer = If(k = 0, n, k)
            Dim k1 As Integer = k + 1
            Dim p0 As XYZ = New XYZ(ZENLELIXWall.X(k0), ZENLELIXWall.Y(k0), ZENLELIXWall.Z(k0))
            Dim p1 As XYZ = New XYZ(ZENLELIXWall.X(k1), ZENLELIXWall.Y(k1), ZENLELIXWall.Z(k1))
            If (Not CydeRenGeom.SameDBXYZs(p0, p1, 0.01)) Then
                Dim segment As Autodesk.Revit.DB.Line = Autodesk.Revit.DB.Line.CreateBound(p0, p1)
                baseCurves.Add(segment)
            End If
        Next
        Return baseCurves
    End Function

    ''' <summary>
    ''' Attaches the wall's base to lowerLevel with an offset when the base elevations line up
    ''' within 0.01. Otherwise the base constraint is cleared.
    ''' </summary>
    Private Sub SetNewWallBaseOffset(newWall As Wall, lowerLevel As Level, zMin As Double, zClosestToMin As Double)
        Dim bo As Double = zMin - lowerLevel.ProjectElevation
        Dim boFromClosest As Double = zClosestToMin - lowerLevel.ProjectElevation
        Dim bl As Parameter = newWall.Parameter(BuiltInParameter.WALL_BASE_CONSTRAINT)
        ' Any one of three near-matches within 0.01 is enough to attach the base. Example: a level
        ' at 10.0 with zMin and zClosestToMin both 10.5 gives bo = 0.5, so the base is attached to
        ' that level with a 0.5 offset.
        If System.Math.Abs(zMin - zClosestToMin) < 0.01 Or System.Math.Abs(bo) < 0.01 Or System.Math.Abs(boFromClosest) < 0.01 Then
            If Not bl Is Nothing Then
                If bl.AsElementId() <> lowerLevel.Id Then
                    bl.[Set](lowerLevel.Id)
                End If
            End If
            Dim bop As Parameter = newWall.Parameter(BuiltInParameter.WALL_BASE_OFFSET)
            If (Not bop Is Nothing) Then
                ' The offset is written only when it differs from the current value by more than
                ' 0.01, so values that already agree are left alone.
                If System.Math.Abs(bop.AsDouble() - bo) > 0.01 Then
                    bop.[Set](bo)
                End If
            End If
        Else
            If Not bl Is Nothing Then
                If bl.AsElementId() <> ElementId.InvalidElementId Then
                    bl.[Set](ElementId.InvalidElementId)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Does the same for the wall's top: it attaches the top to upperLevel with a top offset, or
    ''' leaves the top unconnected with an explicit height of zMax − zMin.
    ''' </summary>
    Private Sub SetNewWallTopOffset(newWall As Wall, upperLevel As Level, zMin As Double, zMax As Double, zClosestToMax As Double)
        Dim topOffset As Double = zMax - upperLevel.ProjectElevation
        ' The sign here is opposite to topOffset, but only the absolute value is tested, so the
        ' sign has no effect.
        Dim toFromClosest As Double = upperLevel.ProjectElevation - zClosestToMax
        Dim tl As Parameter = newWall.Parameter(BuiltInParameter.WALL_HEIGHT_TYPE)
        ' Example: an upper level at 20.0 with zMax and zClosestToMax both 19.8 gives topOffset =
        ' −0.2, so the top is attached to that level 0.2 below it.
        If System.Math.Abs(zMax - zClosestToMax) < 0.01 Or System.Math.Abs(topOffset) < 0.01 Or System.Math.Abs(toFromClosest) < 0.01 Then
            If Not tl Is Nothing Then
                If tl.AsElementId() <> upperLevel.Id Then
                    tl.[Set](upperLevel.Id)
                End If
            End If
            Dim tof As Parameter = newWall.Parameter(BuiltInParameter.WALL_TOP_OFFSET)
            If (Not tof Is Nothing) Then
                If System.Math.Abs(tof.AsDouble() - topOffset) > 0.01 Then
                    tof.[Set](topOffset)
                End If
            End If
        Else
            If Not tl Is Nothing Then
                If tl.AsElementId() <> ElementId.InvalidElementId Then
                    tl.[Set](ElementId.InvalidElementId)

                    ' The unconnected height is written only inside the branch where the height
                    ' type was just changed to InvalidElementId. If the height type was already
                    ' unconnected, the height is not updated.
                    Dim unc As Parameter = newWall.Parameter(BuiltInParameter.WALL_USER_HEIGHT_PARAM)
                    If (Not unc Is Nothing) Then
                        If System.Math.Abs(unc.AsDouble() - (zMax - zMin)) > 0.01 Then
                            unc.[Set](zMax - zMin)
                        End If
                    End If

                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Adds every opening record to the wall already created for it. It must run after
    ''' ImportAddZENLELIXWall, whose returned map is passed in as walls.
    ''' </summary>
    Friend Function ImportAddZENLELIXWallOpenings(NumberRevitWalls As Integer, ZENLELIXWalls() As rvtWalls, walls As SortedDictionary(Of Integer, ElementId)) As Boolean

        XMLMainElementAdd("Add-New-Wall", "9", 0, Nothing, Nothing)
        ' oLimits is sized 0..NumberRevitWalls, with index 0 unused. It holds the limits of every
        ' record, both walls and openings, so that a parent search can compare each opening with
        ' every wall.
        Dim oLimits(NumberRevitWalls) As udtObjectLimit

        Dim numberOfOpenings As Integer = 0
        For J = 1 To NumberRevitWalls
            oLimits(J) = CydeRenGeom.FillLimit(ZENLELIXWalls(J).NumberPoints, ZENLELIXWalls(J).X, ZENLELIXWalls(J).Y, ZENLELIXWalls(J).Z)
            If ZENLELIXWalls(J).isOpeningProp Then
                numberOfOpenings += 1
            End If
        Next

        Dim openingCnt As Integer = 0
        For J = 1 To NumberRevitWalls
            If ZENLELIXWalls(J).isOpeningProp Then
                ' The returned id is not checked. Openings that fail still advance the counter,
                ' and the function returns True once the loop ends.
                AddOneZENLELIXWallOpening(ZENLELIXWalls(J), J, NumberRevitWalls, walls, oLimits)
                openingCnt += 1
                StatusForm.lbl.Text = "Adding Wall ...(" & Trim(Str(openingCnt)) & "/" & numberOfOpenings.ToString() & ")"
                StatusForm.Refresh()
            End If
        Next J

        Return True
    End Function

    ''' <summary>
    ''' Cuts a rectangular opening into its parent wall from a record with exactly four points. The
    ''' parent is found by comparing limits, and it is used only if that wall was actually created.
    ''' </summary>
    Friend Function AddOneZENLELIXWallOpening(ZENLELIXWall As rvtWalls, i As Integer, NumberRevitWalls As Integer, walls As SortedDictionary(Of Integer, ElementId), WallLimits() As udtObjectLimit) As ElementId

        Const OpeningTolerance As Double = 0.008333333333333333
        Dim parWallNumber As Integer    ' Number(index) of the parent compagnion Wall

        Try
            If ZENLELIXWall.NumberPoints <> 4 Then
                Return ElementId.InvalidElementId
            End If
            ' Find parent wall for this opening
            parWallNumber = modImport.FindOpeningParentArea(i, NumberRevitWalls, WallLimits)
            ' FindOpeningParentArea returns 0 when no parent is found. A parent that was found but
            ' failed to become a Revit wall is also missing from walls, and both cases give no
            ' opening.
            If parWallNumber = 0 OrElse Not walls.ContainsKey(parWallNumber) Then
                Return ElementId.InvalidElementId
            End If

            Dim x1 As Double = ZENLELIXWall.X(1)
            Dim y1 As Double = ZENLELIXWall.Y(1)
            Dim z1 As Double = ZENLELIXWall.Z(1)

            Dim x2 As Double = ZENLELIXWall.X(2)
            Dim y2 As Double = ZENLELIXWall.Y(2)
            Dim z2 As Double = ZENLELIXWall.Z(2)

            Dim x3 As Double = ZENLELIXWall.X(3)
            Dim y3 As Double = ZENLELIXWall.Y(3)
            Dim z3 As Double = ZENLELIXWall.Z(3)

            Dim x4 As Double = ZENLELIXWall.X(4)
            Dim y4 As Double = ZENLELIXWall.Y(4)
            Dim z4 As Double = ZENLELIXWall.Z(4)

            Dim x As Double = 0
            Dim y As Double = 0
            Dim z As Double = 0

            ' The top point is the first point that differs from point 1 both in elevation and in plan
            If System.Math.Abs(z1 - z2) > OpeningTolerance And
                (System.Math.Abs(x1 - x2) > OpeningTolerance Or System.Math.Abs(y1 - y2) > OpeningTolerance) Then
                x = x2
                y = y2
                z = z2
            ElseIf System.Math.Abs(z1 - z3) > OpeningTolerance And
                (System.Math.Abs(x1 - x3) > OpeningTolerance Or System.Math.Abs(y1 - y3) > OpeningTolerance) Then
                x = x3
                y = y3
                z = z3
            ElseIf System.Math.Abs(z1 - z4) > OpeningTolerance And
                (System.Math.Abs(x1 - x4) > OpeningTolerance Or System.Math.Abs(y1 - y4) > OpeningTolerance) Then
                x = x4
                y = y4
                z = z4
            Else
                ' If none of the three points differs from point 1 in both elevation and plan, the
                ' opening is flat or has no plan width, and no opening is made.
                Return ElementId.InvalidElementId
            End If

            Dim basePoint As XYZ = New XYZ(x1, y1, z1)
            Dim topPoint As XYZ = New XYZ(x, y, z)

            Dim newParWall As Wall = TryCast(pApplication.ActiveUIDocument.Document.GetElement(walls(parWallNumber)), Wall)
            ' NewOpening with a wall and two points makes a rectangular opening in that wall, with
            ' the points as opposite corners.
            Dim newOpening As Opening = pApplication.ActiveUIDocument.Document.Create.NewOpening(newParWall, basePoint, topPoint)

            If newOpening IsNot Nothing AndAlso Not String.IsNullOrEmpty(ZENLELIXWall.GUIDS.ETABSGUID) Then
                RevitDBUtils.AssignETABSGUID(newOpening, ZENLELIXWall.GUIDS.ETABSGUID, False, Nothing)
            End If

            Return newOpening.Id

        Catch ex As Exception
            modLogFile.AddWarning(ex.Message, 0, "create new wall opening")
            Return ElementId.InvalidElementId
        End Try
    End Function

#End Region

#Region "Slab Construction"

    ''' <summary>
    ''' Creates the slabs and floors and returns a map from source index to the new element id. It
    ''' returns Nothing, not an empty map, when DefaultSlabFloorType or DefaultDeckFloorType is
    ''' missing, so callers must test for Nothing.
    ''' </summary>
    Friend Function ImportAddZENLELIXFloor(AutodeskModel As S_AutoDeskModel, NumberRevitFloors As Integer, ZENLELIXFloors() As rvtFloors, zenlelixArcs() As rvtArcs) As SortedDictionary(Of Integer, ElementId)

        If DefaultSlabFloorType Is Nothing OrElse DefaultDeckFloorType Is Nothing Then
            Return Nothing
        End If

        ' The denominator counts every non-opening record, including those with two or fewer
        ' points that the loop skips, so the final count shown can be lower than the total.
        Dim numberSlabs As Integer = 0
        For J = 1 To NumberRevitFloors
            If Not ZENLELIXFloors(J).IsOpening Then
                numberSlabs += 1
            End If
        Next

        Dim floors As SortedDictionary(Of Integer, ElementId) = New SortedDictionary(Of Integer, ElementId)()

        XMLMainElementAdd("Add-New-Floor", "8", 0, Nothing, Nothing)
        Dim slabCnt As Integer = 0
        For J = 1 To NumberRevitFloors
            Try
                ' Opening records and records with fewer than three points are skipped before the
                ' status counter moves.
                If ZENLELIXFloors(J).IsOpening Or ZENLELIXFloors(J).NumberPoints <= 2 Then
                    Continue For
                End If

                Dim newFloorId As ElementId = ElementId.InvalidElementId
                slabCnt += 1
                StatusForm.lbl.Text = "Adding Floor...(" & Trim(Str(slabCnt)) & "/" & Trim(Str(numberSlabs)) & ")"
                StatusForm.Refresh()
                ' Sloped floors go to AddOneZENLELIXSlab and flat ones to AddOneZENLELIXFloor. Both
                ' results are keyed by source index J.
                If ZENLELIXFloors(J).IsSloped Then
                    newFloorId = AddOneZENLELIXSlab(AutodeskModel, ZENLELIXFloors(J), J, zenlelixArcs)
                Else
                    newFloorId = AddOneZENLELIXFloor(AutodeskModel, ZENLELIXFloors(J), J, zenlelixArcs)
                End If

                If newFloorId <> ElementId.InvalidElementId Then
                    ' As with walls, only valid ids are stored, so failed floors leave gaps in the
                    ' index keys.
                    floors(J) = newFloorId
                End If

            Catch ex As Exception
                modLogFile.AddWarning(ex.Message, 0, "add new floor")
            End Try
        Next
        Return floors
    End Function

#End Region

End Module
