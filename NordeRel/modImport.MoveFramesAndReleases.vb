' Moves existing Revit framing members and columns onto the positions of imported analytical
' lines, and then brings their sections, justifications, level offsets and end releases into line
' with those imported lines. SameFrameModelLocation decides whether an imported run of lines
' already matches an element's analytical curve and reports the displacement. MoveRevitFrames then
' walks the elements to move and sends each one through MoveRevitFrame to either the column path
' or the framing path. The release routines share one pattern for each end: work out a release
' type with ComputeReleasesRevitType, write that type only when it differs, and write the six
' individual flags only when the type ends up as 3.
Option Explicit On

Imports Autodesk.Revit
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.DB.Structure
Imports ZenleLixAPIv1
Imports REX.Common
Imports REX.Common.PRO
Imports System.Windows.Forms.DialogResult
Imports System.Windows.Forms.ComboBox


Partial Module modImport



    Friend Function SameFrameModelLocation(AutodeskModel As modVer3.S_AutoDeskModel,
                                        firstLineNo As Integer, lastLineNo As Integer,
                                        bottomSpliceHeight As Double, topSpliceHeight As Double,
                                        aModel As AnalyticalModel,
                                        ByRef reversed As Boolean, ByRef displacement As XYZ) As Boolean
        'Checks if the line represented by the start point of line1 and the end point of line 2 coincide within a tolerance with an existing Revit analytical model in document
        ' A Revit analytical model is represented by the modVer3.rvtline structure of AutoDeskModel
        Dim pt1 As XYZ = AutodeskModel.RevitLines(firstLineNo).NodePoint1
        ' The candidate line runs from the start node of the first imported line to the end node
        ' of the last, so a member split into several strands is compared as one span.
        Dim pt2 As XYZ = AutodeskModel.RevitLines(lastLineNo).NodePoint2
        ' Splice heights shift only the z of each end. For example, a start node at z 10 with a
        ' bottom splice of 0.5 is compared at z 10.5.
        Dim ptz1 As New XYZ(0, 0, bottomSpliceHeight)
        Dim ptz2 As New XYZ(0, 0, topSpliceHeight)
        pt1 = pt1.Add(ptz1)
        pt2 = pt2.Add(ptz2)

        Dim linetype As Integer = AutodeskModel.RevitLines(firstLineNo).LineType
        ' Line type 2 is compared through its plan offset points and every other type through its
        ' offset points. Both the curved match and the brace fallback below use these points
        ' rather than the spliced node points.
        Dim planPt1 As XYZ = If(linetype = 2, AutodeskModel.RevitLines(firstLineNo).PlanOffsetPoint1, AutodeskModel.RevitLines(firstLineNo).OffsetPoint1)
        Dim planPt2 As XYZ = If(linetype = 2, AutodeskModel.RevitLines(lastLineNo).PlanOffsetPoint2, AutodeskModel.RevitLines(lastLineNo).OffsetPoint2)
        Dim cNo As Integer = AutodeskModel.RevitLines(firstLineNo).ArcNo
        Try
            ' the curve that represents the reference elevation isn't neweccessarly the first one in list of curves. For truss objects, generically it is the last one.
            Dim crvs As IList(Of Curve) = aModel.GetCurves(AnalyticalCurveType.ActiveCurves)
            'VIP 21 August 2014 - For beams consisting of multiple strands, all strands coinside but stored in no particular order
            ' if other strands are stored first then the code fails to match them. Esp. those stored in a descending order
            ' To resolve this issue, it is best to loop over the array of curves and:
            '    1- look for the strand being one in the list of frames of an imported AutodeskModel
            '    2- stop the loop once one is found.
            '----------------------------------------------------------------------------------------------------
            Dim crvsSupports As IList(Of Curve) = aModel.GetCurves(AnalyticalCurveType.SupportCurves)
            ' An element counts as curved only when it has exactly one support curve and that
            ' curve is an Arc.
            Dim isModelCurved As Boolean = crvsSupports IsNot Nothing AndAlso crvsSupports.Count = 1 AndAlso TypeOf crvsSupports(0) Is Arc
            If crvs Is Nothing OrElse crvs.Count = 0 Then Return False
            ' If there is more than 1 curve in the list of curves of the analytical model then it is a truss.
            ' for a truss member (aka model), the active curve is the last one in the list of curves
            'VIP 21 August 2014
            ' The assumption that comparing the active curve in an analytical model is no longer valid.  If the analytical model is a polyline with
            '    multiple curves then the code crashes.  Anyway, the code now matches eash curve of an analytical model to imported members.  So no need
            '    for extra handling of these situations
            'The other change is to compare any of the comming frames with each curve of the analytical model for curved beams
            If crvs.Count > 1 And Not isModelCurved Then Return False
            Dim crv As Curve = If(isModelCurved, crvsSupports.Item(0), crvs.Item(0))
            If isModelCurved Then
                Return SameCurveLocation(AutodeskModel, crv, planPt1, planPt2, cNo, reversed, displacement)
            End If
            'For straight beam, check the available curve if it coincides with the new multiple strands curve
            Dim SameCurve = SameCurveLocation(AutodeskModel, crv, pt1, pt2, cNo, reversed, displacement)
            ' The straight check runs first against the first active curve, using the spliced node
            ' points and the caller's displacement.
            If SameCurve Then Return True
            'For truss straight curve, continue with the brace curve
            crv = crvsSupports.Item(0)
            ' The brace comparison writes its displacement into this local. The caller keeps
            ' whatever the first comparison left in displacement.
            Dim braceDisplacement As New XYZ
            Return SameCurveLocation(AutodeskModel, crv, planPt1, planPt2, cNo, reversed, braceDisplacement)
            '----------------------------------------------------------------------------------------------------
        Catch ex As Exception
            ' Any failure while reading curves or comparing them is reported as no match rather
            ' than passed to the caller.
            Return False
        End Try
    End Function

    Friend Sub MoveRevitFrames(AutodeskModel As modVer3.S_AutoDeskModel,
                                frameToMoveIds As SortedDictionary(Of Integer, Integer),
                                frameDisplacements As SortedDictionary(Of Integer, XYZ),
                                movedFrames As List(Of ElementId),
                                framesWontMove As SortedDictionary(Of Integer, Integer))
        ' frameToMoveIds maps element id to the index of the imported line. frameDisplacements is
        ' looked up by the same element id.
        If frameToMoveIds Is Nothing OrElse frameToMoveIds.Count = 0 Then Return
        Dim i As Integer = 1
        Dim n As Integer = 0
        Dim ntot As Integer = frameToMoveIds.Count
        Dim fIDs As New List(Of Integer)(frameToMoveIds.Keys)
        ' The keys come out of the SortedDictionary in ascending order, so reversing them
        ' processes elements from the highest id down.
        fIDs.Reverse()
        For Each fi As Integer In fIDs
            i = i + 1
            ' The counter is incremented before it is used, so the first element sees 2. The
            ' message loop is pumped on every 25th counter value to keep the form responsive
            ' during long runs.
            If i Mod 25 = 0 Then Application.DoEvents()
            Dim dp As New XYZ
            If frameDisplacements.ContainsKey(fi) Then dp = frameDisplacements(fi)
            ' An element with no displacement entry gets a zero vector and is skipped, just like
            ' one whose recorded displacement is zero.
            If dp.IsZeroLength Then Continue For
            Dim eid As New ElementId(fi)
            Dim lineNo As Integer = frameToMoveIds(fi)
            If lineNo <= 0 Then Continue For
            If Not MoveRevitFrame(AutodeskModel, eid, lineNo, i, ntot) Then
                ' Elements that could not be relocated are recorded by element id with their line
                ' index, so the caller can tell them apart from skipped ones.
                framesWontMove(fi) = lineNo
                Continue For
            End If
            movedFrames.Add(eid)
            LogMove("Structural Member", eid, dp)
            n += 1
            If n > ntot Then Continue For
            ' Entry 5 of the activity list shows a running count of moved frames against the total
            ' number of ids passed in.
            sForm.lstActivity.Items(5) = "  Total Frames Moved...(" & Trim(Str(n)) & "/" & Trim(Str(ntot)) & ")"
            sForm.lstActivity.Refresh()
        Next
    End Sub

    Friend Function MoveRevitFrame(AutodeskModel As modVer3.S_AutoDeskModel, elementId As ElementId, lineNo As Integer, tot As Integer, n As Integer) As Boolean
        ' Only FamilyInstance elements can be moved. Any other element, and any non-positive line
        ' index, returns False.
        Dim elem As FamilyInstance = TryCast(pApplication.ActiveUIDocument.Document.GetElement(elementId), FamilyInstance)
        If elem Is Nothing OrElse lineNo <= 0 Then Return False
        ' The status line is refreshed only when the fourth argument is 1 or a multiple of 5. It
        ' shows the element name and the fifth argument.
        If tot = 1 Or (tot Mod 5 = 0) Then
            sForm.lstActivity.Items(1) = "Processing " & elem.Name & "..." & Trim(Str(n))
            sForm.lstActivity.Refresh()
        End If
        ' Columns that are not truss members take the column path. Every other member, including
        ' truss columns, is treated as framing along a single imported line.
        If AutodeskModel.RevitLines(lineNo).LineType = modVer3.enumLineType.alColumn And Not IsATrussMember(elementId) Then
            Dim botZ, topZ As Double
            ' GetPhysicalColumn returns the indices of the imported lines that make up one
            ' physical column and fills botZ and topZ. The last index gives the top segment, so a
            ' column spanning several storeys is placed as one element.
            Dim strtindices As List(Of Integer) = AutodeskModel.GetPhysicalColumn(lineNo, botZ, topZ)
            If strtindices Is Nothing Then Return False
            Dim endindex As Integer = strtindices(strtindices.Count - 1)
            Return UpdateOneColumnLocation(elem, AutodeskModel.RevitLines(lineNo), AutodeskModel.RevitLines(endindex), botZ, topZ)
        Else
            Return UpdateOneFrameLocation(elem, AutodeskModel.RevitLines(lineNo), AutodeskModel.RevitArcs)
        End If
    End Function

    Private Function UpdateOneFrameLocation(fam As FamilyInstance, ZENLELIXLine As modVer3.rvtLines, zenlelixArcs As modVer3.rvtArcs()) As Boolean
        Dim revitCrv As Curve
        Try
            ' The element is unpinned first. If it stays pinned, for example because the pin
            ' cannot be released, the move is refused instead of attempted.
            If fam.Pinned Then fam.Pinned = False
            If fam.Pinned Then Return False
            Dim locObj As Location = fam.Location
            If locObj Is Nothing Then Return False
            Dim loType As Type = locObj.GetType
            ' The type comparison is exact, so only a location whose runtime type is LocationCurve
            ' is accepted here.
            If loType IsNot GetType(LocationCurve) Then Return False
            Dim rev As Boolean = False
            revitCrv = CreateRevitMemberCurve(ZENLELIXLine, zenlelixArcs, rev)
            If revitCrv Is Nothing Then Return False
            Dim locCurve As LocationCurve = TryCast(locObj, LocationCurve)
            ' Assigning a new curve moves the member in place, so the element keeps its id, its
            ' type and its other parameters.
            locCurve.Curve = revitCrv
            Return True
        Catch ex As Exception
            ' Any failure while building or assigning the curve is reported as a failed move to
            ' MoveRevitFrames.
            Return False
        End Try
    End Function

    Private Function UpdateOneColumnLocation(fam As FamilyInstance, ZENLELIXLine1 As modVer3.rvtLines, zenlelixLine2 As modVer3.rvtLines, bottomSpliceHeight As Double, topSpliceHeight As Double) As Boolean
        Try
            If fam.Pinned Then fam.Pinned = False
            If fam.Pinned Then Return False
            Dim isVertical As Boolean = isETABSVerticalColumn(ZENLELIXLine1)
            ' The slanted state is set from the first imported line before the location is read
            ' below. The branch that follows therefore sees the location kind that results from
            ' this call.
            MakeRevitColumnSlanted(fam, Not isVertical)
            ' A line whose first z is above its second is treated as upside down, and the
            ' placement point is then taken from its second offset point.
            Dim upsidedown As Boolean = ZENLELIXLine1.z1 > ZENLELIXLine1.z2
            Dim bMin As Double = Math.Min(ZENLELIXLine1.z1, ZENLELIXLine1.z2) 'new UI defined bottom roof
            ' The bottom comes from the lower end of the first line and the top from the upper end
            ' of the last line. For example, lines with z 0 to 12 and 24 to 36 give bMin 0 and
            ' tMax 36. Splices of 0.5 and -0.5 then give botZ 0.5 and topZ 35.5.
            Dim tMax As Double = Math.Max(zenlelixLine2.z1, zenlelixLine2.z2) 'new UI defined top roof

            Dim botLev As Level = GetStoryLevelForSAPImport(bMin, True)
            Dim topLev As Level = GetStoryLevelForSAPImport(tMax, False)
            Dim botZ As Double = bMin + bottomSpliceHeight
            Dim topZ As Double = tMax + topSpliceHeight
            ' Both story levels must resolve before the element is touched, so a missing level
            ' leaves the column where it was.
            If (botLev Is Nothing) Or (topLev Is Nothing) Then Return False
            Dim locObj As Location = fam.Location
            If locObj Is Nothing Then Return False
            ' A point-based column is moved to its lower end. A curve-based column gets a new
            ' curve that spans from the first line to the last.
            If TypeOf locObj Is LocationPoint Then
                Dim pt As XYZ = If(upsidedown, ZENLELIXLine1.OffsetPoint2, ZENLELIXLine1.OffsetPoint1)
                Dim locPoint As LocationPoint = TryCast(locObj, LocationPoint)
                locPoint.Point = pt
            ElseIf TypeOf locObj Is LocationCurve Then
                Dim locCurve As LocationCurve = TryCast(fam.Location, LocationCurve)
                Dim newCrv As Curve = CreateRevitSlantedColumnCurve(ZENLELIXLine1, zenlelixLine2)
                locCurve.Curve = newCrv
            End If
            ' Levels and offsets are applied last, after the location, with the spliced elevations
            ' computed above.
            SetColumnLevelandOffsetParameters(fam, botLev, topLev, topZ, botZ)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    Private Sub UpdateOneFrameSection(ZENLELIXSectionName As String, ltype As Integer, memb As FamilyInstance, isPrecastSlab As Boolean)
        Dim isColumn As Boolean = (memb.Category.Id.IntegerValue = BuiltInCategory.OST_StructuralColumns)
        Try
            ' A truss member is given line type 3 before the dispatch below, whatever type the
            ' imported line had.
            If modImportNew.IsATrussMember(memb.Id) Then ltype = 3
            Select Case ltype
                Case modVer3.enumLineType.alColumn, modVer3.enumLineType.alBrace
                    ' Column and brace line types share one case. The element's category decides
                    ' which setter runs, so a structural-column element always gets a column
                    ' section.
                    If isColumn Then
                        SetOneColumnSection(memb, ZENLELIXSectionName)
                    Else
                        SetOneBraceSection(memb, ZENLELIXSectionName)
                    End If
                Case modVer3.enumLineType.alBeam
                    SetOneBeamSection(memb, ZENLELIXSectionName, isPrecastSlab)
            End Select
        Catch ex As Exception
            ' A failed section assignment is recorded as a warning that names the section, and
            ' processing goes on.
            AddWarning(ex.Message, memb.Id.IntegerValue, "assign '" & ZENLELIXSectionName & "'.")
        End Try
    End Sub

    Private Sub UpdateOneFrameCardinalPoint(OneLine As modVer3.rvtLines, ByRef famInstance As FamilyInstance, logIt As Boolean)
        Dim zz As Integer = 0
        Dim ll As Integer = 0

        Dim CardinalPoint As Parameter = famInstance.Parameter(BuiltInParameter.STRUCTURAL_ANALYSIS_CARDINAL_POINT)
        If CardinalPoint IsNot Nothing Then
            Dim cp As Integer = CardinalPoint.AsInteger()
        End If
        Try
            With OneLine.AutoSections(0)
                ' The cardinal point is read only from the first auto section. That section must
                ' have at least three parameters, and its second one must be named "Cardinal
                ' Point". Otherwise the justifications are left as they are.
                If .NumberParameters < 3 Then Return
                If Not (.Parameters(1).Name = "Cardinal Point") Then Return
                GetFrameZDirAndlatDirFromCardinalPoint(.Parameters(1).LValue, zz, ll)

                Dim vertip As Integer = 0
                RevitDBUtils.GetIntegerParameter(famInstance, BuiltInParameter.Z_JUSTIFICATION, vertip)
                Dim changed0 As Boolean
                ' The vertical justification is written only when its current value is not 3. An
                ' element already holding 3 keeps it.
                If vertip <> 3 Then
                    RevitDBUtils.SetIntegerParameter(famInstance, BuiltInParameter.Z_JUSTIFICATION, zz, changed0)
                    If logIt And changed0 Then LogChange("Changed Beam vertical justification", famInstance.Id, "")
                End If
                Dim changed1 As Boolean
                Dim lattip As Integer = 0
                RevitDBUtils.GetIntegerParameter(famInstance, BuiltInParameter.Y_JUSTIFICATION, lattip)
                ' A current lateral value of 2 is kept when the cardinal point maps to 1. For
                ' example, cardinal point 8 gives 1, so an element already at 2 is not rewritten.
                If lattip = 2 And ll = 1 Then ll = lattip
                If ll <> lattip Then
                    RevitDBUtils.SetIntegerParameter(famInstance, BuiltInParameter.Y_JUSTIFICATION, ll, changed1)
                    If logIt And changed1 Then LogChange("Changed Beam horizontal justification", famInstance.Id, "")
                End If

            End With
        Catch ex As Exception
            ' Errors from either justification are reported under a single warning and do not stop
            ' the caller.
            AddWarning(ex.Message, famInstance.Id.IntegerValue, "set cardinal point or member offsets")
        End Try

    End Sub
    Friend Sub UpdateOneFrameCardinalPointsAndOffsetsForBeam(OneLine As modVer3.rvtLines, ByRef Elem As FamilyInstance,
                                                             BottomLevelElevation As Double, z0 As Double, z1 As Double, logIt As Boolean)
        If Elem Is Nothing Then Return
        Dim rp As Parameter
        ' Offsets are in the model's length units. A difference of 1/120 or less is treated as
        ' zero and is not written. For example, with a base level of 10, a z0 of 10.005 differs by
        ' 0.005 and leaves the start offset as it is.
        Dim deltaOffset As Double = 1 / 120
        If (Math.Abs(z0 - BottomLevelElevation) > deltaOffset) Then
            rp = Elem.Parameter(BuiltInParameter.SCHEDULE_BASE_LEVEL_OFFSET_PARAM)
            If rp IsNot Nothing Then
                If rp.IsReadOnly Then
                    AddWarning("Parameter is read only ", Elem.Id.IntegerValue, "set 'Start Level Offset'")
                Else
                    ' Both the start and end offsets are measured from the same bottom level
                    ' elevation, so a sloped beam gets two different offsets.
                    rp.Set(z0 - BottomLevelElevation)
                End If
            End If
        End If
        If (Math.Abs(z1 - BottomLevelElevation) > deltaOffset) Then
            rp = Elem.Parameter(BuiltInParameter.SCHEDULE_TOP_LEVEL_OFFSET_PARAM)
            If rp IsNot Nothing Then
                If rp.IsReadOnly Then
                    AddWarning("Parameter is read only ", Elem.Id.IntegerValue, "set 'End Level Offset'")
                Else
                    rp.Set(z1 - BottomLevelElevation)
                End If
            End If
        End If
        ' The justification is updated after the offsets, whether or not either offset was
        ' written.
        UpdateOneFrameCardinalPoint(OneLine, Elem, logIt)
    End Sub

    Private Sub GetFrameZDirAndlatDirFromCardinalPoint(InCardinalPoint As Integer, ByRef zDir As Integer, ByRef latDir As Integer)
        ' Cardinal points 1 to 9 form a three-by-three grid. Each row fixes the z value (3 for
        ' points 1 to 3, 1 for points 4 to 6, 0 for points 7 to 9). Each column fixes the lateral
        ' value (0, 1 and 3 from left to right). Point 10 gives 2 for both, and any other value
        ' falls back to the same result as point 5.
        Select Case InCardinalPoint
            Case 1
                latDir = 0 : zDir = 3
            Case 2
                latDir = 1 : zDir = 3
            Case 3
                latDir = 3 : zDir = 3
            Case 4
                latDir = 0 : zDir = 1
            Case 5
                latDir = 1 : zDir = 1
            Case 6
                latDir = 3 : zDir = 1
            Case 7
                latDir = 0 : zDir = 0
            Case 8
                latDir = 1 : zDir = 0
            Case 9
                latDir = 3 : zDir = 0
            Case 10
                latDir = 2 : zDir = 2
            Case Else
                latDir = 1 : zDir = 1
        End Select
    End Sub

    Friend Sub UpdateOneColumnEndReleases(FirstLine As modVer3.rvtLines, lastLine As modVer3.rvtLines,
                                          upsideDown1 As Boolean, upsideDown2 As Boolean,
                                          Elem As FamilyInstance, logIt As Boolean)
        ' Truss members are returned from at once, so their releases are never changed.
        If IsATrussMember(Elem.Id) Then Return ' Releases not supported
        ' The bottom of the column takes its releases from whichever end of the first line is
        ' lower, and the top from whichever end of the last line is higher. An upside-down line
        ' swaps its start and end lists.
        Dim startRel As List(Of Integer) = If(upsideDown1, FirstLine.EndReleases, FirstLine.StartReleases)
        Dim endRel As List(Of Integer) = If(upsideDown2, lastLine.StartReleases, lastLine.EndReleases)

        Dim lineType As Integer = FirstLine.LineType
        Dim aModel As AnalyticalModel = Elem.GetAnalyticalModel
        Dim rElem As Element = Elem
        ' Releases are written to the enabled analytical model when there is one, and to the
        ' column element itself otherwise.
        If aModel IsNot Nothing AndAlso aModel.IsEnabled Then rElem = aModel
        Try
            Dim previousReleases As Integer = rElem.Parameter(BuiltInParameter.MEMBER_BOTTOM_RELEASES_PARAM).AsInteger
            Dim releases As Integer = ComputeReleasesRevitType(startRel)
            ' A column already set to type 3 whose six stored bottom flags equal the wanted list
            ' keeps type 3, even when the list matches a preset. This avoids switching it to that
            ' preset.
            If previousReleases = 3 AndAlso GetColumnBottomReleasesList(rElem).SequenceEqual(startRel) Then releases = 3
            Dim changed0 As Boolean
            If previousReleases <> releases Then
                If Not RevitDBUtils.SetIntegerParameter(rElem, BuiltInParameter.MEMBER_BOTTOM_RELEASES_PARAM, releases, changed0) Then
                    AddWarning("", Elem.Id.IntegerValue, "Unable to set column bottom releases")
                Else
                    ' The stored type is read back after a successful write, so the next check
                    ' works with what the parameter actually holds.
                    previousReleases = rElem.Parameter(BuiltInParameter.MEMBER_BOTTOM_RELEASES_PARAM).AsInteger
                    If logIt And changed0 Then LogChange("Changed Column bottom releases", Elem.Id, "")
                End If
            End If
            ' The six individual flags are written only when both the computed type and the stored
            ' type are 3.
            If releases = 3 And previousReleases = 3 Then
                If Not SetRevitUserBottomReleases(rElem, startRel, logIt) Then AddWarning("", Elem.Id.IntegerValue, "Unable to set column bottom releases")
            End If

            Dim previousReleasesTop As Integer = rElem.Parameter(BuiltInParameter.MEMBER_TOP_RELEASES_PARAM).AsInteger
            Dim releasesTop As Integer = ComputeReleasesRevitType(endRel)
            ' The top end repeats the bottom logic with the top-release parameters and the last
            ' line's list.
            If previousReleasesTop = 3 AndAlso GetColumnTopReleasesList(rElem).SequenceEqual(endRel) Then releasesTop = 3
            Dim changed1 As Boolean

            If previousReleasesTop <> releasesTop Then
                If Not RevitDBUtils.SetIntegerParameter(rElem, BuiltInParameter.MEMBER_TOP_RELEASES_PARAM, releasesTop, changed1) Then
                    AddWarning("", Elem.Id.IntegerValue, "Unable to set column top releases")
                Else
                    previousReleasesTop = rElem.Parameter(BuiltInParameter.MEMBER_TOP_RELEASES_PARAM).AsInteger
                    If logIt And changed1 Then LogChange("Changed Column top releases", Elem.Id, "")
                End If
            End If
            If releasesTop = 3 And previousReleasesTop = 3 Then
                If Not SetRevitUserTopReleases(rElem, endRel, logIt) Then AddWarning("", Elem.Id.IntegerValue, "Unable to set column top releases")
            End If
        Catch ex As Exception
            AddWarning(ex.Message, Elem.Id.IntegerValue, "set member releases ")
        End Try
    End Sub

    Friend Sub UpdateOneFrameEndReleases(ZenlelixLine As modVer3.rvtLines, reversed As Boolean, ByRef Elem As FamilyInstance,
                                         logIt As Boolean)
        ' Truss members are returned from at once, so their releases are never changed.
        If IsATrussMember(Elem.Id) Then Return

        ' A reversed element swaps the imported start and end release lists, so each list lands on
        ' the matching physical end.
        Dim startRel As List(Of Integer) = If(reversed, ZenlelixLine.EndReleases, ZenlelixLine.StartReleases)
        Dim endRel As List(Of Integer) = If(reversed, ZenlelixLine.StartReleases, ZenlelixLine.EndReleases)

        Dim lineType As Integer = ZenlelixLine.LineType
        Dim AnModel As AnalyticalModel = Elem.GetAnalyticalModel
        ' Framing releases are written only to an enabled analytical model. Without one, a warning
        ' is added and nothing is changed.
        If AnModel Is Nothing OrElse Not AnModel.IsEnabled Then
            AddWarning("", Elem.Id.IntegerValue, "Unable to set framing member releases")
            Return
        End If

        Try
            Dim previousReleases As Integer = AnModel.Parameter(BuiltInParameter.STRUCTURAL_BEHAVIOR_LEFTSIDE_RELEASED).AsInteger
            Dim releases As Integer = ComputeReleasesRevitType(startRel)
            ' An element already at type 3 whose six stored start flags equal the wanted list
            ' keeps type 3 instead of switching to a preset.
            If previousReleases = 3 AndAlso GetStartFrameReleasesList(AnModel).SequenceEqual(startRel) Then releases = 3
            Dim changed0 As Boolean
            If previousReleases <> releases Then
                If Not RevitDBUtils.SetIntegerParameter(AnModel, BuiltInParameter.STRUCTURAL_BEHAVIOR_LEFTSIDE_RELEASED, releases, changed0) Then
                    AddWarning("", Elem.Id.IntegerValue, "Unable to set framing member start releases")
                Else
                    previousReleases = AnModel.Parameter(BuiltInParameter.STRUCTURAL_BEHAVIOR_LEFTSIDE_RELEASED).AsInteger
                    If logIt And changed0 Then LogChange("Changed Framing member start releases", Elem.Id, "")
                End If
            End If
            ' Individual start flags are written only when both the computed and the stored start
            ' types are 3.
            If releases = 3 And previousReleases = 3 Then
                If Not SetRevitUserStartReleases(AnModel, startRel, logIt) Then AddWarning("", Elem.Id.IntegerValue, "Unable to set framing member start releases")
            End If

            Dim previousReleasesTop As Integer = AnModel.Parameter(BuiltInParameter.STRUCTURAL_BEHAVIOR_RIGHTSIDE_RELEASED).AsInteger
            Dim releasesTop As Integer = ComputeReleasesRevitType(endRel)
            ' The end side repeats the start logic with the right-side parameters.
            If previousReleasesTop = 3 AndAlso GetEndFrameReleaseslist(AnModel).SequenceEqual(endRel) Then releasesTop = 3
            Dim changed1 As Boolean

            If previousReleasesTop <> releasesTop Then
                If Not RevitDBUtils.SetIntegerParameter(AnModel, BuiltInParameter.STRUCTURAL_BEHAVIOR_RIGHTSIDE_RELEASED, releasesTop, changed1) Then
                    AddWarning("", Elem.Id.IntegerValue, "Unable to set framing member end releases")
                Else
                    previousReleasesTop = AnModel.Parameter(BuiltInParameter.STRUCTURAL_BEHAVIOR_RIGHTSIDE_RELEASED).AsInteger
                    If logIt And changed1 Then LogChange("Changed Framing member end releases", Elem.Id, "")
                End If
            End If
            If releasesTop = 3 And previousReleasesTop = 3 Then
                If Not SetRevitUserEndReleases(AnModel, endRel, logIt) Then AddWarning("", Elem.Id.IntegerValue, "Unable to set framing member end releases")
            End If
        Catch ex As Exception
            AddWarning(ex.Message, Elem.Id.IntegerValue, "set member releases ")
        End Try
    End Sub

    Private Function ComputeReleasesRevitType(someRel As List(Of Integer)) As Integer
        ' Static locals are built once and shared by every call. They are only compared against,
        ' never changed.
        Static CachedLineIndexes As New List(Of Integer) From {0, 0, 0, 1, 1, 1}
        Static CachedFloorIndexes As New List(Of Integer) From {0, 0, 0, 0, 1, 1}
        Dim revitReleases As Integer
        ' A file version of 3, or a list with only zeros, gives type 0. An empty list also counts
        ' as all zeros here.
        If EXRFileVersionNumber <> 3 AndAlso Not someRel.All(Function(item As Integer) item = 0) Then

            ' An exact match with 0,0,0,1,1,1 gives type 1 and an exact match with 0,0,0,0,1,1
            ' gives type 2. Anything else, for example 0,0,0,0,0,1, gives type 3, which callers
            ' then fill flag by flag.
            If someRel.SequenceEqual(CachedLineIndexes) Then
                revitReleases = 1
            ElseIf someRel.SequenceEqual(CachedFloorIndexes) Then
                revitReleases = 2
            Else
                revitReleases = 3
            End If
        Else
            revitReleases = 0
        End If
        Return revitReleases
    End Function

    Private Function SetRevitUserBottomReleases(ByRef elem As Element, startRel As List(Of Integer), logIt As Boolean) As Boolean
        Dim previousReleases As Integer = elem.Parameter(BuiltInParameter.MEMBER_BOTTOM_RELEASES_PARAM).AsInteger
        ' The type is forced to 3 before the individual flags are written. If that write fails, no
        ' flag is written.
        If previousReleases <> 3 Then
            Dim changed0 As Boolean
            If Not RevitDBUtils.SetIntegerParameter(elem, BuiltInParameter.MEMBER_BOTTOM_RELEASES_PARAM, 3, changed0) Then Return False
        End If
        Dim changeX0, changeY0, changeZ0 As Boolean
        Dim changeXX0, changeYY0, changeZZ0 As Boolean
        ' The list must hold at least six entries, or indexing throws, which the caller's Try
        ' reports as a warning. Because of AndAlso, writing stops at the first failure, and the
        ' later flags keep their old values.
        Dim successFlag As Boolean = RevitDBUtils.SetIntegerParameter(elem, BuiltInParameter.MEMBER_COLUMN_BOTTOM_RELEASED_DIRECTION_X, startRel(0), changeX0) _
                                AndAlso RevitDBUtils.SetIntegerParameter(elem, BuiltInParameter.MEMBER_COLUMN_BOTTOM_RELEASED_DIRECTION_Y, startRel(1), changeY0) _
                                AndAlso RevitDBUtils.SetIntegerParameter(elem, BuiltInParameter.MEMBER_COLUMN_BOTTOM_RELEASED_DIRECTION_Z, startRel(2), changeZ0) _
                                AndAlso RevitDBUtils.SetIntegerParameter(elem, BuiltInParameter.MEMBER_COLUMN_BOTTOM_RELEASED_ROTATION_X, startRel(3), changeXX0) _
                                AndAlso RevitDBUtils.SetIntegerParameter(elem, BuiltInParameter.MEMBER_COLUMN_BOTTOM_RELEASED_ROTATION_Y, startRel(4), changeYY0) _
                                AndAlso RevitDBUtils.SetIntegerParameter(elem, BuiltInParameter.MEMBER_COLUMN_BOTTOM_RELEASED_ROTATION_Z, startRel(5), changeZZ0)
        ' Change is logged once if any of the flags written before writing stopped actually
        ' changed.
        Dim changedBottom As Boolean = changeX0 Or changeY0 Or changeZ0 Or changeXX0 Or changeYY0 Or changeZZ0
        If logIt And changedBottom Then LogChange("Changed Column bottom releases", elem.Id, "")
        Return successFlag
    End Function

    Private Function SetRevitUserTopReleases(ByRef elem As Element, endRel As List(Of Integer), logIt As Boolean) As Boolean
        Dim previousReleases As Integer = elem.Parameter(BuiltInParameter.MEMBER_TOP_RELEASES_PARAM).AsInteger
        ' The top type is forced to 3 before the flags are written, in the same way as the bottom
        ' routine. A failed type write returns False without touching any flag.
        If previousReleases <> 3 Then
            Dim changed0 As Boolean
            If Not RevitDBUtils.SetIntegerParameter(elem, BuiltInParameter.MEMBER_TOP_RELEASES_PARAM, 3, changed0) Then Return False
        End If
        Dim changeX1, changeY1, changeZ1 As Boolean
        Dim changeXX1, changeYY1, changeZZ1 As Boolean
        ' Entries 0 to 2 set the translation flags and entries 3 to 5 set the rotation flags.
        ' Writing stops at the first failed write.
        Dim successFlag As Boolean = RevitDBUtils.SetIntegerParameter(elem, BuiltInParameter.MEMBER_COLUMN_TOP_RELEASED_DIRECTION_X, endRel(0), changeX1) _
                                    AndAlso RevitDBUtils.SetIntegerParameter(elem, BuiltInParameter.MEMBER_COLUMN_TOP_RELEASED_DIRECTION_Y, endRel(1), changeY1) _
                                    AndAlso RevitDBUtils.SetIntegerParameter(elem, BuiltInParameter.MEMBER_COLUMN_TOP_RELEASED_DIRECTION_Z, endRel(2), changeZ1) _
                                    AndAlso RevitDBUtils.SetIntegerParameter(elem, BuiltInParameter.MEMBER_COLUMN_TOP_RELEASED_ROTATION_X, endRel(3), changeXX1) _
                                    AndAlso RevitDBUtils.SetIntegerParameter(elem, BuiltInParameter.MEMBER_COLUMN_TOP_RELEASED_ROTATION_Y, endRel(4), changeYY1) _
                                    AndAlso RevitDBUtils.SetIntegerParameter(elem, BuiltInParameter.MEMBER_COLUMN_TOP_RELEASED_ROTATION_Z, endRel(5), changeZZ1)
        ' Only flags reached before writing stopped can report a change, so the log reflects what
        ' was actually written.
        Dim changedTop As Boolean = changeX1 Or changeY1 Or changeZ1 Or changeXX1 Or changeYY1 Or changeZZ1
        If logIt And changedTop Then LogChange("Changed Column top releases", elem.Id, "")
        Return successFlag
    End Function

End Module
