' Converts Revit opening elements into records in RevitProjectFloors, each marked as an opening.
' ExportOneOpening skips some categories and openings with no boundary, then claims the next slot
' and fills its identity fields. For shaft openings it takes elevations from
' ExportOneShaftParameters. It then builds the outline from BoundaryCurves through
' ArrangeCurvesInSequence and SetFloorOpenArea, or from BoundaryRect through
' SetFloorAreaFromBoundaryRect when there are no curves. Both outline writers fill the record's
' flat X/y/z arrays and its 1-based Areas point lists in step. ExportOneFloorLayerParameters
' separately copies formed-deck properties of a compound-structure layer into a section's
' parameter list.
Option Strict Off
Option Explicit On
Imports Autodesk.Revit.DB

Partial Module modExport

	''' <summary>
	''' Fills one area of aFloor from the ordered opening curves. Each point is the start of a curve
	''' in walking direction, and arcNo holds the exported arc number for arcs or 0 for lines. A
	''' lone unbound arc, a full circle, is stored as one point: its centre, with arcNo from
	''' ExportOneCircle.
	''' </summary>
	Private Sub SetFloorOpenArea(ByRef aFloor As modVer3.rvtFloors, ByVal openCurves As Autodesk.Revit.DB.CurveArray)
		Dim curve As Autodesk.Revit.DB.Curve
		Dim pt As Autodesk.Revit.DB.XYZ, arc As Autodesk.Revit.DB.Arc
		Dim i As Integer
		Dim isOpposite As List(Of Boolean) = New List(Of Boolean)()

		' Arrange openCurves so that points are not repeated or skipped, so set of points forms a clean closed shape
		Dim openSequence As List(Of Curve) = ArrangeCurvesInSequence(openCurves, isOpposite)

		ReDim Preserve aFloor.Areas(1)
		aFloor.NumberAreas = 1

		aFloor.NumberPoints = openSequence.Count()
		' X/y/z are redimensioned without Preserve, so earlier points are discarded; the extra
		' slot past the last point is set to 0 at the end.
		ReDim aFloor.X(aFloor.NumberPoints + 1)
		ReDim aFloor.y(aFloor.NumberPoints + 1)
		ReDim aFloor.z(aFloor.NumberPoints + 1)

		aFloor.Areas(1).NumberPoints = aFloor.NumberPoints
		ReDim Preserve aFloor.Areas(1).Ptx(aFloor.NumberPoints)
		ReDim Preserve aFloor.Areas(1).Pty(aFloor.NumberPoints)
		ReDim Preserve aFloor.Areas(1).Ptz(aFloor.NumberPoints)
		ReDim Preserve aFloor.Areas(1).arcNo(aFloor.NumberPoints)

		If openSequence.Count = 1 AndAlso TypeOf openSequence.Item(0) Is Autodesk.Revit.DB.Arc Then
			arc = openSequence.Item(0)
			aFloor.X(1) = arc.Center.X
			aFloor.y(1) = arc.Center.Y
			aFloor.z(1) = arc.Center.Z
			aFloor.Areas(1).Ptx(1) = aFloor.X(1)
			aFloor.Areas(1).Pty(1) = aFloor.y(1)
			aFloor.Areas(1).Ptz(1) = aFloor.z(1)
			aFloor.Areas(1).arcNo(1) = ExportOneCircle(arc)
		Else
			For i = 0 To openSequence.Count - 1

				curve = openSequence.Item(i)

				Dim isReversed As Boolean = isOpposite.Item(i)
				' A reversed curve is walked from its stored end, so GetEndPoint(1) is its
				' starting point in the outline.
				pt = If(isReversed, curve.GetEndPoint(1), curve.GetEndPoint(0))

				aFloor.X(i + 1) = pt.X
				aFloor.y(i + 1) = pt.Y
				aFloor.z(i + 1) = pt.Z
				aFloor.Areas(1).Ptx(i + 1) = pt.X
				aFloor.Areas(1).Pty(i + 1) = pt.Y
				aFloor.Areas(1).Ptz(i + 1) = pt.Z

				If TypeOf (curve) Is Autodesk.Revit.DB.Arc Then
					arc = curve
					aFloor.Areas(1).arcNo(i + 1) = ExportOneArc(arc)
				Else
					aFloor.Areas(1).arcNo(i + 1) = 0
				End If
			Next
		End If
		aFloor.X(aFloor.NumberPoints + 1) = 0
		aFloor.y(aFloor.NumberPoints + 1) = 0
		aFloor.z(aFloor.NumberPoints + 1) = 0

	End Sub

	''' <summary>
	''' Chains curves end to start, beginning with the first curve. It repeatedly searches the
	''' unused curves for one whose start, or else whose end (then flagged reversed), lies within
	''' 0.01 of the current exit point. Example: A p0→p1, B p2→p1, C p2→p0 give A, B, C with
	''' reversals False, True, False. The walk stops at the first curve with no match, so curves not
	''' reachable from the first are left out. The first match found is taken, not the nearest.
	''' </summary>
	Private Function ArrangeCurvesInSequence(ByVal openCurves As Autodesk.Revit.DB.CurveArray, reversals As List(Of Boolean)) As List(Of Curve)
		' A single curve is kept only if it is an unbound arc; any other single curve yields an
		' empty list and so zero points.
		If openCurves.Size = 1 Then
			If openCurves.Item(0).IsBound = False AndAlso TypeOf (openCurves.Item(0)) Is Autodesk.Revit.DB.Arc Then
				Return New List(Of Curve) From {
					openCurves(0)
				}
			Else
				Return New List(Of Curve)
			End If
		End If

		' Make copy of curve list in order to remove points not wanted in sequence
		Dim orderedCurves = New List(Of Curve)()
		Dim unusedCurves = New List(Of Curve)()
		reversals.Clear()
		For i = 0 To openCurves.Size - 1
			unusedCurves.Add(openCurves.Item(i))
		Next
		' pick any segment to start
		Dim beginCurve As Curve = unusedCurves(0)
		Dim beginIsReversed = False
		While (unusedCurves.Count >= 1)
			' The exit point is GetEndPoint(1) normally and GetEndPoint(0) when the curve is
			' walked backwards.
			Dim beginPoint = If(beginIsReversed, beginCurve.GetEndPoint(0), beginCurve.GetEndPoint(1))
			' remove this curve from further consideration
			unusedCurves.Remove(beginCurve)
			' now find a segment to attach to it
			Dim foundIsReversed = False
			Dim j As Integer = 0
			Dim foundNext = False
			For j = 0 To unusedCurves.Count - 1
				Dim nextCurve = unusedCurves.Item(j)
				Dim earlyPoint = nextCurve.GetEndPoint(0)
				Dim laterPoint = nextCurve.GetEndPoint(1)
				If CydeRenGeom.SameDBXYZs(earlyPoint, beginPoint, 0.01) = True Then
					foundNext = True
					foundIsReversed = False
					Exit For
				End If
				If CydeRenGeom.SameDBXYZs(laterPoint, beginPoint, 0.01) = True Then
					foundNext = True
					foundIsReversed = True
					Exit For
				End If

			Next

			' The current curve is recorded even when no successor exists, so the last curve of
			' the chain is included.
			orderedCurves.Add(beginCurve)
			reversals.Add(beginIsReversed)
			' Process next iteration with remaining curves
			If (Not foundNext) Then
				Exit While
			End If
			' j still holds the index where the search stopped; it is valid here only because
			' foundNext was checked first.
			beginCurve = unusedCurves.Item(j)
			beginIsReversed = foundIsReversed
		End While

		Return orderedCurves
	End Function

	''' <summary>
	''' Two points are taken as opposite corners of a vertical rectangle. Any other count is read as
	''' a flat list of points split into closed loops, one area each, with all arcNo set to 0.
	''' </summary>
	Private Sub SetFloorAreaFromBoundaryRect(ByRef aFloor As modVer3.rvtFloors, br As IList(Of XYZ))
		Dim nArea, nPoints As Integer

		Dim pathCount = br.Count
		If pathCount = 2 Then
			aFloor.NumberPoints = 4
			ReDim aFloor.X(aFloor.NumberPoints)
			ReDim aFloor.y(aFloor.NumberPoints)
			ReDim aFloor.z(aFloor.NumberPoints)
			nArea = 1
			nPoints = 4
			ReDim Preserve aFloor.Areas(nArea)
			aFloor.NumberAreas = nArea
			aFloor.Areas(nArea).NumberPoints = 4
			ReDim Preserve aFloor.Areas(nArea).Ptx(nPoints)
			ReDim Preserve aFloor.Areas(nArea).Pty(nPoints)
			ReDim Preserve aFloor.Areas(nArea).Ptz(nPoints)
			ReDim Preserve aFloor.Areas(nArea).arcNo(nPoints)
			' Example: (0,0,3) and (4,0,0) give (0,0,0), (0,0,3), (4,0,3), (4,0,0), a rectangle in
			' the vertical plane through both points.
			If br.Item(0).Z <> br.Item(1).Z Then
				' Make edge perfectly vertical
				Dim bottomZ As Double = Math.Min(br.Item(0).Z, br.Item(1).Z)
				Dim topZ As Double = Math.Max(br.Item(0).Z, br.Item(1).Z)
				aFloor.X(1) = br.Item(0).X
				aFloor.y(1) = br.Item(0).Y
				aFloor.z(1) = bottomZ
				aFloor.X(2) = br.Item(0).X
				aFloor.y(2) = br.Item(0).Y
				aFloor.z(2) = topZ
				aFloor.X(3) = br.Item(1).X
				aFloor.y(3) = br.Item(1).Y
				aFloor.z(3) = topZ
				aFloor.X(4) = br.Item(1).X
				aFloor.y(4) = br.Item(1).Y
				aFloor.z(4) = bottomZ
				For i = 1 To 4
					aFloor.Areas(nArea).Ptx(i) = aFloor.X(i)
					aFloor.Areas(nArea).Pty(i) = aFloor.y(i)
					aFloor.Areas(nArea).Ptz(i) = aFloor.z(i)
					aFloor.Areas(nArea).arcNo(i) = 0
				Next

				' This overrides the zero layers that ExportOneOpening sets before calling here.
				aFloor.Section.NumberLayers = -1
			Else
				' Opening without height is bogus, so return empty set of points
				aFloor.NumberPoints = 0
				ReDim aFloor.X(aFloor.NumberPoints)
				ReDim aFloor.y(aFloor.NumberPoints)
				ReDim aFloor.z(aFloor.NumberPoints)
				nArea = 1
				nPoints = 0
				ReDim Preserve aFloor.Areas(nArea)
				aFloor.NumberAreas = nArea
				ReDim Preserve aFloor.Areas(nArea).Ptx(nPoints)
				ReDim Preserve aFloor.Areas(nArea).Pty(nPoints)
				ReDim Preserve aFloor.Areas(nArea).Ptz(nPoints)
				ReDim Preserve aFloor.Areas(nArea).arcNo(nPoints)
				' NumberAreas stays 1 with empty point arrays, so readers see one area without
				' points rather than no area.
				aFloor.Section.NumberLayers = 0
				ReDim aFloor.Section.LayerMaterialID(1)
				ReDim aFloor.Section.LayerThickness(1)
			End If
		Else ' Linear array, use the point locations but ignore all arcs
			Dim lastPoint As New XYZ(0, 0, 0)
			Dim thisPoint As XYZ
			' Every point goes into the flat X/y/z arrays at its own 1-based index, whatever area
			' it belongs to, so those arrays hold all loops back to back.
			aFloor.NumberPoints = br.Count
			ReDim aFloor.X(aFloor.NumberPoints)
			ReDim aFloor.y(aFloor.NumberPoints)
			ReDim aFloor.z(aFloor.NumberPoints)
			nArea = 0
			nPoints = 0
			For i = 1 To br.Count
				thisPoint = br.Item(i - 1)
				aFloor.X(i) = thisPoint.X
				aFloor.y(i) = thisPoint.Y
				aFloor.z(i) = thisPoint.Z

				' Check if we are starting new area or adding to last one

				If nPoints = 0 Then
					nArea = nArea + 1
					ReDim Preserve aFloor.Areas(nArea)
					aFloor.NumberAreas = nArea
					' remember first point of set to check later if we have returned to it

					lastPoint = thisPoint
				End If
				nPoints = nPoints + 1
				aFloor.Areas(nArea).NumberPoints = nPoints
				ReDim Preserve aFloor.Areas(nArea).Ptx(nPoints)
				ReDim Preserve aFloor.Areas(nArea).Pty(nPoints)
				ReDim Preserve aFloor.Areas(nArea).Ptz(nPoints)
				ReDim Preserve aFloor.Areas(nArea).arcNo(nPoints)
				aFloor.Areas(nArea).Ptx(nPoints) = aFloor.X(i)
				aFloor.Areas(nArea).Pty(nPoints) = aFloor.y(i)
				aFloor.Areas(nArea).Ptz(nPoints) = aFloor.z(i)
				aFloor.Areas(nArea).arcNo(nPoints) = 0
				' The following point wraps to br(0) after the last one. When it matches the
				' current area's first point within 0.01, nPoints resets and the next point opens
				' a new area. Example: a, b, c, d with no repeated closing point form one area of
				' four points.
				Dim nextPoint As XYZ = If(i = br.Count, br.Item(0), br.Item(i))
				' Start new area if we have returned to the first point

				If CydeRenGeom.SameDBXYZs(lastPoint, nextPoint, 0.01) Then nPoints = 0
			Next

		End If
	End Sub

	''' <summary>
	''' Returns False only when the layer has no deck profile. Otherwise it returns True, even if
	''' the six parameters were not written because hr, rr, wr, Sr or Thickness is missing or the
	''' embedding type is neither listed case.
	''' </summary>
	Private Function ExportOneFloorLayerParameters(ByVal layerNumber As Integer, ByVal m_slabLayer As CompoundStructureLayer, ByRef Section As modVer3.rvtSection) As Boolean

		Dim hr_present As Boolean
		Dim rr_present As Boolean
		Dim wr_present As Boolean
		Dim sr_present As Boolean
		Dim th_present As Boolean
		Dim hr, rr, wr, sr, th As Double

		If (m_slabLayer.DeckProfileId.IntegerValue = -1) Then Return False
		' ----  Set type properties: formed deck reinforcing ratios etc
		Dim floorSym As Autodesk.Revit.DB.FamilySymbol

		floorSym = TryCast(pApplication.ActiveUIDocument.Document.GetElement(m_slabLayer.DeckProfileId), Autodesk.Revit.DB.FamilySymbol)

		Dim deckEmbedType As StructDeckEmbeddingType = m_slabLayer.DeckEmbeddingType

		Select Case deckEmbedType
			Case StructDeckEmbeddingType.Embedded, StructDeckEmbeddingType.Unembeded
				' Names are matched exactly, so the profile must use "Sr" but lowercase "hr", "rr"
				' and "wr".
				For Each pr As Autodesk.Revit.DB.Parameter In floorSym.Parameters
					Dim name As String = pr.Definition.Name
					Select Case name
						Case "hr"
							hr_present = True
							hr = pr.AsDouble
						Case "rr"
							rr_present = True
							rr = pr.AsDouble
						Case "wr"
							wr_present = True
							wr = pr.AsDouble
						Case "Sr"
							sr_present = True
							sr = pr.AsDouble
						Case "Thickness"
							th_present = True
							th = pr.AsDouble
						Case Else
							' do not digest
					End Select
				Next
		End Select
		If th_present And rr_present And wr_present And hr_present And sr_present Then
			Section.NumberParameters = 6
			' Parameters is 1-based with slot 0 unused, and any earlier parameters in Section are
			' discarded.
			ReDim Section.Parameters(Section.NumberParameters)
			Section.Parameters(1).Name = "Layer Number"
			Section.Parameters(1).DValue = layerNumber
			Section.Parameters(2).Name = "HR"
			Section.Parameters(2).DValue = hr
			Section.Parameters(3).Name = "WR"
			Section.Parameters(3).DValue = wr
			Section.Parameters(4).Name = "RR"
			Section.Parameters(4).DValue = rr
			Section.Parameters(5).Name = "SR"
			Section.Parameters(5).DValue = sr
			Section.Parameters(6).Name = "THICKNESS"
			Section.Parameters(6).DValue = th
		End If
		Return True
	End Function


	''' <summary>
	''' Returns False without keeping a record for the listed categories, for openings with neither
	''' boundary curves nor a boundary rectangle, or when filling throws; otherwise returns True.
	''' </summary>
	Private Function ExportOneOpening(ByVal Open As Autodesk.Revit.DB.Opening) As Boolean

		Dim botElev As Double
		Dim topElev As Double

		If Open Is Nothing Then Return False

		Dim openCategory As Category = [Open].Category
		Dim categoryId As Integer = If(openCategory IsNot Nothing, openCategory.Id.IntegerValue, -1)
		Select Case categoryId
			Case -2003417, -2000899, -2000897, -2000810
				Return False
			Case -2000995, -2000996
				Return False
		End Select

		Dim shafts As Autodesk.Revit.DB.CurveArray = [Open].BoundaryCurves

		If shafts Is Nothing Then
			If [Open].BoundaryRect Is Nothing Then
				Return False
			End If
		End If

		' The XML element is added before the record is filled and stays even if filling fails.
		modXMLWriter.XMLMainElementAdd("Opening", "8", 0, Nothing, Nothing)

		' The slot is claimed before it is filled, and the count is reduced again if filling fails.
		NumberRevitProjectFloors = NumberRevitProjectFloors + 1
		Try
			With RevitProjectFloors(NumberRevitProjectFloors)
				.GUIDS.RevitGUID = [Open].UniqueId
				.GUIDS.ETABSGUID = RetrieveETABSGUID([Open], True)
				.ID = [Open].Id.IntegerValue
				.Name = [Open].Name

				.Depth = 0.0
				.Width = 0.0
				' For a shaft, Depth receives the bottom elevation and Width the height from
				' bottom to top; both stay 0 for other openings.
				If categoryId = -2000996 Then ' shaft opening
					Call ExportOneShaftParameters([Open], botElev, topElev)
					.Depth = botElev
					.Width = topElev - botElev
				End If

				' This reset must come before the outline call, because the two-point rectangle
				' path then sets NumberLayers to -1.
				.Section.NumberLayers = 0
				ReDim .Section.LayerMaterialID(1)
				ReDim .Section.LayerThickness(1)

				If shafts Is Nothing Then
					SetFloorAreaFromBoundaryRect(RevitProjectFloors(NumberRevitProjectFloors), [Open].BoundaryRect)
				Else
					SetFloorOpenArea(RevitProjectFloors(NumberRevitProjectFloors), shafts)
				End If
				' X(0) = 9998 marks the record as an opening (rvtFloors.IsOpening).
				.X(0) = 9998
			End With
		Catch ex As Exception
			AddWarning(ex.Message, [Open].Id.IntegerValue, "export floor opening")
			NumberRevitProjectFloors = NumberRevitProjectFloors - 1
			Return False
		End Try

		' The progress line is updated for the first record, every fifth record and the record
		' equal to MaxRevitFloors, not on every record.
		If NumberRevitProjectFloors = 1 Or NumberRevitProjectFloors Mod 5 = 0 Or NumberRevitProjectFloors = MaxRevitFloors Then
			sForm.lstActivity.Items(6) = "  Total Floor Processed...(" & Trim(Str(NumberRevitProjectFloors)) & "/" & Trim(Str(MaxRevitFloors)) & ")"
			sForm.lstActivity.Refresh()
		End If
		Return True

	End Function

	''' <summary>
	''' bottomElev becomes the level's project elevation plus Base Offset, and topElev becomes
	''' bottomElev plus Unconnected Height. Example: level 10, Base Offset 2, Unconnected Height 12
	''' give bottom 12 and top 24. If the level is not found, bottomElev starts from the value the
	''' caller passed in. Exceptions are logged as warnings and return False.
	''' </summary>
	Private Function ExportOneShaftParameters(ByVal Open As Opening, ByRef bottomElev As Double, ByRef topElev As Double) As Boolean

		Try
			Dim base_constraint As Integer = 0
			Dim basemOffset As Double
			Dim floor As Autodesk.Revit.DB.ElementId = [Open].LevelId
			Dim floorLevel As Autodesk.Revit.DB.Level = TryCast(pApplication.ActiveUIDocument.Document.GetElement(floor), Autodesk.Revit.DB.Level)
			Dim unconnectedHeight As Double = 0.0

			If floorLevel IsNot Nothing Then
				bottomElev = floorLevel.ProjectElevation
				topElev = floorLevel.ProjectElevation
			End If
			For Each prm As Parameter In [Open].Parameters
				base_constraint = prm.AsElementId.IntegerValue
				Dim paramName As String = prm.Definition.Name
				If paramName = "Base Constraint" AndAlso base_constraint > 0 Then
					Dim baseElev As Double = prm.AsDouble()
				End If
				If paramName = "Top Constraint" AndAlso base_constraint > 0 Then
					Dim topConstraintElev As Double = prm.AsDouble()
				End If
				If paramName = "Top Offset" Then
					Dim TopOffset As Double = prm.AsDouble()
				End If
				If paramName = "Base Offset" Then
					basemOffset = prm.AsDouble()
				End If
				If paramName = "Unconnected Height" Then
					unconnectedHeight = prm.AsDouble()
				End If
			Next prm
			bottomElev = bottomElev + basemOffset
			topElev = bottomElev + unconnectedHeight
		Catch ex As Exception
			AddWarning(ex.Message, [Open].Id.IntegerValue, "export shaft opening")
			Return False
		End Try

		Return True
	End Function
End Module
