' Copies Revit structural loads, load combinations and levels into module-level record arrays, one
' element per call. Point, line and area loads, combinations and levels each have their own
' exporter, and all follow the same order. Each adds an XML main element, raises its shared
' counter, fills the array slot at that count, and writes a progress row in sForm.lstActivity. If
' the copy throws, the exporter logs a warning, lowers the counter again and returns False. For
' area loads, only the largest boundary loop is kept, and one average load vector plus an area is
' derived from it.
Option Strict Off
Option Explicit On

Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.ApplicationServices
Imports System.Math
Imports Autodesk.Revit.DB.Analysis
Imports Autodesk.Revit.DB.Structure

Partial Module modExport

    ''' <summary>
    ''' Returns False without touching any state when given Nothing, and also when reading the load
    ''' throws; True only after the record is filled.
    ''' </summary>
    Private Function ExportOnePointLoad(ByVal revitPointLoad As PointLoad) As Boolean

        If revitPointLoad Is Nothing Then
            ExportOnePointLoad = False
            Exit Function
        End If

        XMLMainElementAdd("PointLoad", "11", 0, Nothing, Nothing)

        ' The count is raised before the Try and taken back if the load throws. Its XML element
        ' has already been added.
        NumberRevitProjectPointLoads = NumberRevitProjectPointLoads + 1

        Try
            ' Slots are 1-based: the first load lands in index 1 and index 0 stays unused. The
            ' array is not resized here, so it needs room for the new count beforehand.
            With RevitProjectPointLoads(NumberRevitProjectPointLoads)
                .GUIDS.RevitGUID = revitPointLoad.UniqueId
                .ID = revitPointLoad.Id.IntegerValue
                ' ETABSGUID is passed ByRef, so it keeps its previous value when the element has
                ' no such parameter.
                RetrieveLoadETABSGUID(revitPointLoad, .GUIDS.ETABSGUID)
                .LoadCaseName = revitPointLoad.LoadCaseName
                .X = revitPointLoad.Point.X
                .Y = revitPointLoad.Point.Y
                .Z = revitPointLoad.Point.Z
                .Fx = revitPointLoad.ForceVector.X
                .Fy = revitPointLoad.ForceVector.Y
                .Fz = revitPointLoad.ForceVector.Z
                .MomentX = revitPointLoad.MomentVector.X
                .MomentY = revitPointLoad.MomentVector.Y
                .MomentZ = revitPointLoad.MomentVector.Z
            End With

        Catch ex As Exception
            AddWarning(ex.Message, revitPointLoad.Id.IntegerValue, "export point load")
            NumberRevitProjectPointLoads = NumberRevitProjectPointLoads - 1
            ExportOnePointLoad = False
            Exit Function
        End Try

        ' Refreshes the list only on the first load, every fifth load and the last one. With
        ' MaxRevitPointLoads = 12, the row updates at 1, 5, 10 and 12.
        If NumberRevitProjectPointLoads = 1 Or NumberRevitProjectPointLoads Mod 5 = 0 Or NumberRevitProjectPointLoads = MaxRevitPointLoads Then
            ' Str puts a leading space before non-negative numbers, which Trim removes. Row 9 of
            ' lstActivity holds the point-load tally, so the list needs at least ten items.
            sForm.lstActivity.Items.Item(9) = "  Total Point Loads Processed...(" + Trim(Str(NumberRevitProjectPointLoads)) + "/" + Trim(Str(MaxRevitPointLoads)) + ")"
            sForm.lstActivity.Refresh()
        End If

        ExportOnePointLoad = True

    End Function

    ''' <summary>
    ''' Same add-count-fill-or-roll-back pattern as ExportOnePointLoad. ForceVector1 and
    ''' MomentVector1 go to the Start fields, and ForceVector2 and MomentVector2 go to the End
    ''' fields.
    ''' </summary>
    Private Function ExportOneLineLoad(ByVal revitLineLoad As LineLoad) As Boolean

        If revitLineLoad Is Nothing Then
            ExportOneLineLoad = False
            Exit Function
        End If

        XMLMainElementAdd("LineLoad", "12", 0, Nothing, Nothing)

        NumberRevitProjectLineLoads = NumberRevitProjectLineLoads + 1

        Try
            With RevitProjectLineLoads(NumberRevitProjectLineLoads)
                .GUIDS.RevitGUID = revitLineLoad.UniqueId
                .ID = revitLineLoad.Id.IntegerValue
                RetrieveLoadETABSGUID(revitLineLoad, .GUIDS.ETABSGUID)
                .LoadCaseName = revitLineLoad.LoadCaseName
                .StartX = revitLineLoad.StartPoint.X
                .StartY = revitLineLoad.StartPoint.Y
                .StartZ = revitLineLoad.StartPoint.Z
                .EndX = revitLineLoad.EndPoint.X
                .EndY = revitLineLoad.EndPoint.Y
                .EndZ = revitLineLoad.EndPoint.Z
                .StartForceX = revitLineLoad.ForceVector1.X
                .StartForceY = revitLineLoad.ForceVector1.Y
                .StartForceZ = revitLineLoad.ForceVector1.Z
                .StartMomentX = revitLineLoad.MomentVector1.X
                .StartMomentY = revitLineLoad.MomentVector1.Y
                .StartMomentZ = revitLineLoad.MomentVector1.Z
                .EndForceX = revitLineLoad.ForceVector2.X
                .EndForceY = revitLineLoad.ForceVector2.Y
                .EndForceZ = revitLineLoad.ForceVector2.Z
                .EndMomentX = revitLineLoad.MomentVector2.X
                .EndMomentY = revitLineLoad.MomentVector2.Y
                .EndMomentZ = revitLineLoad.MomentVector2.Z
            End With
        Catch ex As Exception
            AddWarning(ex.Message, revitLineLoad.Id.IntegerValue, "export line load")
            NumberRevitProjectLineLoads = NumberRevitProjectLineLoads - 1
            ExportOneLineLoad = False
            Exit Function
        End Try

        If NumberRevitProjectLineLoads = 1 Or NumberRevitProjectLineLoads Mod 5 = 0 Or NumberRevitProjectLineLoads = MaxRevitLineLoads Then
            sForm.lstActivity.Items.Item(10) = "  Total Line Loads Processed...(" + Trim(Str(NumberRevitProjectLineLoads)) + "/" + Trim(Str(MaxRevitLineLoads)) + ")"
            sForm.lstActivity.Refresh()
        End If

        ExportOneLineLoad = True

    End Function

    ''' <summary>
    ''' Builds the area-load record from the largest loop's tessellated points. With three reference
    ''' points, the load is fitted as a linear function of position and averaged over those points.
    ''' Otherwise ForceVector1 is taken as the load.
    ''' </summary>
    Private Function ExportOneAreaLoad(ByVal revitAreaLoad As AreaLoad) As Boolean

        If revitAreaLoad Is Nothing Then
            ExportOneAreaLoad = False
            Exit Function
        End If

        XMLMainElementAdd("AreaLoad", "13", 0, Nothing, Nothing)

        NumberRevitProjectAreaLoads = NumberRevitProjectAreaLoads + 1

        Try
            With RevitProjectAreaLoads(NumberRevitProjectAreaLoads)
                .GUIDS.RevitGUID = revitAreaLoad.UniqueId
                .ID = revitAreaLoad.Id.IntegerValue
                .LoadCaseName = revitAreaLoad.LoadCaseName
                ' Sets the size of the RefPoint arrays and decides which force branch is used
                ' below.
                .NumberRefPoints = revitAreaLoad.NumRefPoints
                RetrieveLoadETABSGUID(revitAreaLoad, .GUIDS.ETABSGUID)

                Dim curveLoops As IList(Of CurveLoop) = revitAreaLoad.GetLoops()
                ' Only this loop is exported, so any smaller loops of the same load contribute no
                ' points.
                Dim idxLargestAreaLoop As Integer = IndexOfLargestAreaLoadLoop(curveLoops)
                Dim RevNumberCurvePoints As Integer = 0
                Dim largestLoop As CurveLoop = curveLoops(idxLargestAreaLoop)
                For i1 As Integer = 0 To largestLoop.Count - 1
                    Dim loopCurve As Curve = largestLoop.ElementAtOrDefault(i1)
                    Dim points As List(Of XYZ) = New List(Of XYZ)(loopCurve.Tessellate())
                    ' A curve's last point is the next curve's first (the loop is closed), so it is left out.
                    RevNumberCurvePoints = points.Count - 1
                    Dim arcValue As Integer = 0
                    If TypeOf loopCurve Is Arc Then
                        ' Only Arc curves get a value from ExportOneArc; every other curve leaves
                        ' arcValue at 0.
                        arcValue = ExportOneArc(TryCast(loopCurve, Arc))
                    End If

                    ' Grows the 1-based arrays by this curve's new points. Example: with 4 stored
                    ' points and a curve tessellated into 3 points, 2 are added at indices 5 and
                    ' 6, and the upper bound becomes 6.
                    ReDim Preserve .CurvePointX(.NumberCurvePoints + RevNumberCurvePoints)
                    ReDim Preserve .CurvePointY(.NumberCurvePoints + RevNumberCurvePoints)
                    ReDim Preserve .CurvePointz(.NumberCurvePoints + RevNumberCurvePoints)
                    ReDim Preserve .ForceX(.NumberCurvePoints + RevNumberCurvePoints)
                    For k As Integer = 1 To RevNumberCurvePoints
                        .CurvePointX(.NumberCurvePoints + k) = points(k - 1).X
                        .CurvePointY(.NumberCurvePoints + k) = points(k - 1).Y
                        .CurvePointz(.NumberCurvePoints + k) = points(k - 1).Z
                        ' ForceX holds the arc value for each boundary point rather than a force,
                        ' so all points of one curve share the same number.
                        .ForceX(.NumberCurvePoints + k) = arcValue
                    Next
                    ' NumberCurvePoints is never reset in this method, so the new points are
                    ' appended after whatever the slot already holds.
                    .NumberCurvePoints += RevNumberCurvePoints
                Next

                ReDim .RefPointX(.NumberRefPoints)
                ReDim .RefPointY(.NumberRefPoints)
                ReDim .RefPointZ(.NumberRefPoints)
                ' Sized without Preserve, so ForceY and ForceZ hold one zero per boundary point.
                ReDim .ForceY(.NumberCurvePoints)
                ReDim .ForceZ(.NumberCurvePoints)

                .Force1x = revitAreaLoad.ForceVector1.X
                .Force1y = revitAreaLoad.ForceVector1.Y
                .Force1z = revitAreaLoad.ForceVector1.Z
                .Force2x = revitAreaLoad.ForceVector2.X
                .Force2y = revitAreaLoad.ForceVector2.Y
                .Force2z = revitAreaLoad.ForceVector2.Z
                .Force3x = revitAreaLoad.ForceVector3.X
                .Force3y = revitAreaLoad.ForceVector3.Y
                .Force3z = revitAreaLoad.ForceVector3.Z

                'create ETABS RefPoints from Revit RefPoints
                For k As Integer = 1 To .NumberRefPoints
                    ' Revit reference points are indexed from 0 and are copied into slots 1 to
                    ' NumberRefPoints.
                    .RefPointX(k) = revitAreaLoad.GetRefPoint(k - 1).X
                    .RefPointY(k) = revitAreaLoad.GetRefPoint(k - 1).Y
                    .RefPointZ(k) = revitAreaLoad.GetRefPoint(k - 1).Z
                Next

                Dim sumx As Double
                Dim sumy As Double
                Dim sumz As Double

                'Create force coefficients for the plane
                If .NumberRefPoints = 3 Then
                    Dim x1 As Double = revitAreaLoad.GetRefPoint(0).X
                    Dim y1 As Double = revitAreaLoad.GetRefPoint(0).Y
                    Dim z1 As Double = revitAreaLoad.GetRefPoint(0).Z
                    Dim x2 As Double = revitAreaLoad.GetRefPoint(1).X
                    Dim y2 As Double = revitAreaLoad.GetRefPoint(1).Y
                    Dim z2 As Double = revitAreaLoad.GetRefPoint(1).Z
                    Dim x3 As Double = revitAreaLoad.GetRefPoint(2).X
                    Dim y3 As Double = revitAreaLoad.GetRefPoint(2).Y
                    Dim z3 As Double = revitAreaLoad.GetRefPoint(2).Z
                    Dim v1x As Double = 0
                    Dim v2x As Double = 0
                    Dim v3x As Double = 0
                    Dim v1y As Double = 0
                    Dim v2y As Double = 0
                    Dim v3y As Double = 0
                    Dim v1z As Double = 0
                    Dim v2z As Double = 0
                    Dim v3z As Double = 0
                    Dim A As Double = 0
                    Dim B As Double = 0
                    Dim C As Double = 0
                    Dim D As Double = 0
                    Dim E As Double = 0
                    Dim F As Double = 0
                    Dim G As Double = 0
                    Dim H As Double = 0
                    Dim Ii As Double = 0

                    v1x = .Force1x
                    v2x = .Force2x
                    v3x = .Force3x
                    ' Each call takes three positions and the value of one force component at each
                    ' of them. Its three outputs are then used below as coefficients, so the
                    ' component at (x, y, z) is x*A + y*B + z*C. The Y and Z components repeat
                    ' this with D, E, F and G, H, Ii.
                    Call CydeRenGeom.SolveForLoadingCoeff(x1, y1, z1, v1x, x2, y2, z2, v2x, x3, y3, z3, v3x, A, B, C)
                    v1y = .Force1y
                    v2y = .Force2y
                    v3y = .Force3y
                    Call CydeRenGeom.SolveForLoadingCoeff(x1, y1, z1, v1y, x2, y2, z2, v2y, x3, y3, z3, v3y, D, E, F)
                    v1z = .Force1z
                    v2z = .Force2z
                    v3z = .Force3z
                    Call CydeRenGeom.SolveForLoadingCoeff(x1, y1, z1, v1z, x2, y2, z2, v2z, x3, y3, z3, v3z, G, H, Ii)

                    'Compute AvgForce on the area load
                    sumx = 0.0
                    sumy = 0.0
                    sumz = 0.0
                    Dim forcex As Double = 0.0
                    Dim forcey As Double = 0.0
                    Dim forcez As Double = 0.0

                    ' Evaluates the fitted force at every stored boundary point and averages it.
                    ' Example: with A = 1, B = C = 0 and two points at x = 1 and x = 3, forcex is
                    ' 1 and 3, so LoadX becomes 2.
                    For k As Integer = 1 To .NumberCurvePoints
                        forcex = .CurvePointX(k) * A + .CurvePointY(k) * B + .CurvePointz(k) * C
                        forcey = .CurvePointX(k) * D + .CurvePointY(k) * E + .CurvePointz(k) * F
                        forcez = .CurvePointX(k) * G + .CurvePointY(k) * H + .CurvePointz(k) * Ii

                        sumx = sumx + forcex
                        sumy = sumy + forcey
                        sumz = sumz + forcez
                    Next
                    sumx = sumx / .NumberCurvePoints
                    sumy = sumy / .NumberCurvePoints
                    sumz = sumz / .NumberCurvePoints
                Else
                    ' Without exactly three reference points, the load is taken as uniform and
                    ' equal to ForceVector1.
                    sumx = .Force1x
                    sumy = .Force1y
                    sumz = .Force1z
                End If

                ' No Math.Abs is applied here, unlike in IndexOfLargestAreaLoadLoop, so .area
                ' keeps whatever sign PolygonArea3D returns.
                .area = CydeRenGeom.PolygonArea3D(.NumberCurvePoints, .CurvePointX, .CurvePointY, .CurvePointz)
                .LoadX = sumx
                .LoadY = sumy
                .LoadZ = sumz
            End With

        Catch ex As Exception
            AddWarning(ex.Message, revitAreaLoad.Id.IntegerValue, "export area load")
            NumberRevitProjectAreaLoads = NumberRevitProjectAreaLoads - 1
            ExportOneAreaLoad = False
            Exit Function
        End Try

        ' Same first, every-fifth and last refresh rule as for point loads, on row 11.
        If NumberRevitProjectAreaLoads = 1 Or NumberRevitProjectAreaLoads Mod 5 = 0 Or NumberRevitProjectAreaLoads = MaxRevitAreaLoads Then
            sForm.lstActivity.Items.Item(11) = "  Total Area Loads Processed...(" + Trim(Str(NumberRevitProjectAreaLoads)) + "/" + Trim(Str(MaxRevitAreaLoads)) + ")"
            sForm.lstActivity.Refresh()
        End If

        ExportOneAreaLoad = True

    End Function

    ''' <summary>
    ''' Returns the 0-based index of the loop with the largest absolute polygon area, and 0 when the
    ''' list is empty. Example: loops with areas 10 and 2 give 0.
    ''' </summary>
    Friend Function IndexOfLargestAreaLoadLoop(ByVal curveLoops As IList(Of CurveLoop)) As Integer
        Dim areas(0 To curveLoops.Count - 1) As Double
        Dim Xpts() As Double
        Dim Ypts() As Double
        Dim Zpts() As Double
        For j As Integer = 0 To curveLoops.Count - 1
            Dim currentLoop As CurveLoop = curveLoops(j)
            ' The point arrays are reset for each loop, and points are stored from index 1 up.
            ReDim Xpts(0), Ypts(0), Zpts(0)
            Dim pn As Integer = 0
            For i As Integer = 0 To currentLoop.Count - 1
                Dim loopCurve As Curve = currentLoop.ElementAtOrDefault(i)
                Dim points As List(Of XYZ) = New List(Of XYZ)(loopCurve.Tessellate())
                ' Unlike ExportOneAreaLoad, every tessellated point is kept here, including each
                ' curve's end point that repeats the next curve's start.
                ReDim Preserve Xpts(pn + points.Count), Ypts(pn + points.Count), Zpts(pn + points.Count)
                For k As Integer = 1 To points.Count
                    Xpts(pn + k) = points(k - 1).X
                    Ypts(pn + k) = points(k - 1).Y
                    Zpts(pn + k) = points(k - 1).Z
                Next
                pn = pn + points.Count 'skip over existing points
            Next
            ' The absolute value makes the comparison independent of loop direction, since a
            ' reversed loop can give a negative area.
            areas(j) = Math.Abs(CydeRenGeom.PolygonArea3D(pn, Xpts, Ypts, Zpts))
            ' The first loop seeds the result. The strict comparison means that on equal areas the
            ' earlier loop wins.
            If j = 0 Then
                IndexOfLargestAreaLoadLoop = j
            ElseIf (areas(j) > areas(IndexOfLargestAreaLoadLoop)) Then
                IndexOfLargestAreaLoadLoop = j
            End If
        Next j
    End Function

    ''' <summary>
    ''' Copies the element's ES_GUID_PARAM built-in parameter, read as a string, into the caller's
    ''' field.
    ''' </summary>
    Private Sub RetrieveLoadETABSGUID(Elem As Element, ByRef ETABSGuid As String)
        Dim aParam As Parameter = Elem.Parameter(BuiltInParameter.ES_GUID_PARAM)
        If Not aParam Is Nothing Then
            ETABSGuid = aParam.AsString
        End If
    End Sub

    ''' <summary>
    ''' Records the combination's name along with the factor and case name of each component that
    ''' resolves to a LoadCase.
    ''' </summary>
    Private Function ExportOneLoadCombo(ByVal loadCombo As LoadCombination) As Boolean

        If loadCombo Is Nothing Then
            ExportOneLoadCombo = False
            Exit Function
        End If

        XMLMainElementAdd("LoadCombo", "10", 0, Nothing, Nothing)

        NumberRevitProjectLoadCombos = NumberRevitProjectLoadCombos + 1

        Try
            With RevitProjectLoadCombos(NumberRevitProjectLoadCombos)
                .GUIDS.RevitGUID = loadCombo.UniqueId
                .ID = loadCombo.Id.IntegerValue
                .Name = loadCombo.Name
                Dim loadComponents As IList(Of LoadComponent) = loadCombo.GetComponents()
                .NumberLoadCases = 0
                For Each component As LoadComponent In loadComponents
                    Dim loadCaseId As ElementId = component.LoadCaseOrCombinationId
                    ' Components are resolved in the active UI document. TryCast gives Nothing for
                    ' any element that is not a LoadCase, such as a nested combination, and those
                    ' components are skipped.
                    Dim revitLoadCase As LoadCase = TryCast(pApplication.ActiveUIDocument.Document.GetElement(loadCaseId), LoadCase)
                    If Not revitLoadCase Is Nothing Then
                        .NumberLoadCases += 1
                        ' Factors and LoadCases are parallel 1-based arrays, grown by one together
                        ' so that index n pairs a factor with its case name.
                        ReDim Preserve .Factors(.NumberLoadCases), .LoadCases(.NumberLoadCases)
                        .Factors(.NumberLoadCases) = component.Factor
                        .LoadCases(.NumberLoadCases) = revitLoadCase.Name
                    End If
                Next
            End With

        Catch ex As Exception
            AddWarning(ex.Message, loadCombo.Id.IntegerValue, "export load combo")
            NumberRevitProjectLoadCombos = NumberRevitProjectLoadCombos - 1
            ExportOneLoadCombo = False
            Exit Function
        End Try

        ' Unlike the load exporters, the tally on row 12 is refreshed after every combination.
        sForm.lstActivity.Items.Item(12) = "  Total Load Combos Processed...(" + Trim(Str(NumberRevitProjectLoadCombos)) + "/" + Trim(Str(MaxRevitLoadCombos)) + ")"
        sForm.lstActivity.Refresh()
        ExportOneLoadCombo = True

    End Function

    ''' <summary>
    ''' Same add-count-fill-or-roll-back pattern, storing the level's name and elevation.
    ''' </summary>
    Private Function ExportOneLevel(ByVal revitLevel As Level) As Boolean

        If revitLevel Is Nothing Then
            ExportOneLevel = False
            Exit Function
        End If

        XMLMainElementAdd("Level", "1", 0, Nothing, Nothing)

        NumberRevitProjectLevels = NumberRevitProjectLevels + 1

        Try
            With RevitProjectLevels(NumberRevitProjectLevels)
                .GUIDS.RevitGUID = revitLevel.UniqueId
                .ID = revitLevel.Id.IntegerValue
                .Name = revitLevel.Name
                ' ProjectElevation is Revit's project-relative elevation, stored without any unit
                ' conversion.
                .Elevation = revitLevel.ProjectElevation
            End With

        Catch ex As Exception
            AddWarning(ex.Message, revitLevel.Id.IntegerValue, "export level")
            NumberRevitProjectLevels = NumberRevitProjectLevels - 1
            ExportOneLevel = False
            Exit Function
        End Try

        ' The level tally uses row 2 and is refreshed after every level.
        sForm.lstActivity.Items.Item(2) = "  Total Levels Processed...(" + Trim(Str(NumberRevitProjectLevels)) + "/" + Trim(Str(MaxRevitLevels)) + ")"
        sForm.lstActivity.Refresh()
        ExportOneLevel = True

    End Function

End Module
