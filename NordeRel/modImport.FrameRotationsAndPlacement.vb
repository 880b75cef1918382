' Creates and updates Revit structural columns, beams and braces from an imported analytical line
' model. AddOneZENLELIXFrameObject picks a family type from section-name mappings, a material and
' base and top levels through GetStoryLevelForSAPImport, then hands off to the column, beam or
' brace placer. Beam and brace placement builds a curve that starts at the lower end, and the
' reversed flag this produces drives the sign of the rotation and the choice of release and offset
' ends. Separate routines update existing members: rotation, start and end releases, and rigid-end
' offsets on the analytical model. Family loaders load types from file dictionaries keyed by
' family name, and all routines share module-level dictionaries, default types, warning flags and
' the active document through pApplication.
Option Explicit On

Imports Autodesk.Revit.ApplicationServices
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Structure
Imports Autodesk.Revit.UI

Partial Module modImport

    ''' <summary>
    ''' Writes six start release flags in the order translation X, Y, Z then rotation X, Y, Z, so
    ''' startRel must hold at least six entries indexed 0 to 5. The start release mode is first
    ''' switched to the ParameterValueSelect value when it holds anything else. If that switch
    ''' fails, the function returns False without writing any component.
    ''' </summary>
    Private Function SetRevitUserStartReleases(ByRef elem As AnalyticalModel, ByVal startRel As List(Of Integer), logIt As Boolean) As Boolean
        ' Reading the current mode first avoids a write when the mode is already set.
        If elem.Parameter(BuiltInParameter.STRUCTURAL_MEMBER_RELEASE_START).AsInteger <> CInt(Parameters.ParameterValueElemFlags.ParameterValueSelect) Then
            Dim gotit As Boolean
            gotit = RevitDBUtils.SetIntegerParameter(elem, BuiltInParameter.STRUCTURAL_MEMBER_RELEASE_START, CInt(Parameters.ParameterValueElemFlags.ParameterValueSelect), False)
            If Not gotit Then
                Return False
            End If
        End If

        Dim changed1, changed2, changed3, changed4, changed5, changed6 As Boolean

        Dim success As Boolean


        ' VB's And evaluates every operand, so all six parameters are written even after one
        ' fails. success is True only when every write succeeded, and each changedN flag reports
        ' whether that write altered the stored value.
        success = RevitDBUtils.SetIntegerParameter(elem, BuiltInParameter.STRUCTURAL_MEMBER_START_RELEASE_TRANSLATION_X, startRel.Item(0), changed1) _
                  And RevitDBUtils.SetIntegerParameter(elem, BuiltInParameter.STRUCTURAL_MEMBER_START_RELEASE_TRANSLATION_Y, startRel.Item(1), changed2) _
                  And RevitDBUtils.SetIntegerParameter(elem, BuiltInParameter.STRUCTURAL_MEMBER_START_RELEASE_TRANSLATION_Z, startRel.Item(2), changed3) _
                  And RevitDBUtils.SetIntegerParameter(elem, BuiltInParameter.STRUCTURAL_MEMBER_START_RELEASE_ROTATION_X, startRel.Item(3), changed4) _
                  And RevitDBUtils.SetIntegerParameter(elem, BuiltInParameter.STRUCTURAL_MEMBER_START_RELEASE_ROTATION_Y, startRel.Item(4), changed5) _
                  And RevitDBUtils.SetIntegerParameter(elem, BuiltInParameter.STRUCTURAL_MEMBER_START_RELEASE_ROTATION_Z, startRel.Item(5), changed6)


        ' The change is logged once per member, and only when logging is requested and at least
        ' one of the six values changed. A call where every value already matched logs nothing.
        Dim changed As Boolean = changed1 Or changed2 Or changed3 Or changed4 Or changed5 Or changed6
        If logIt And changed Then
            modLogFile.LogChange("Changed Framing member start releases", elem.Id, "")
        End If

        Return success
    End Function

    ''' <summary>
    ''' Works like the start-release routine but for the member end, with endRel in the same
    ''' translation X, Y, Z, rotation X, Y, Z order. A failed switch of the end release mode returns
    ''' False before any component is written.
    ''' </summary>
    Private Function SetRevitUserEndReleases(ByRef elem As AnalyticalModel, ByVal endRel As List(Of Integer), logIt As Boolean) As Boolean
        If elem.Parameter(BuiltInParameter.STRUCTURAL_MEMBER_RELEASE_END).AsInteger <> CInt(Parameters.ParameterValueElemFlags.ParameterValueSelect) Then
            Dim gotit As Boolean
            gotit = RevitDBUtils.SetIntegerParameter(elem, BuiltInParameter.STRUCTURAL_MEMBER_RELEASE_END, 3, False)
            If Not gotit Then
                Return False
            End If
        End If

        Dim changed1, changed2, changed3, changed4, changed5, changed6 As Boolean

        Dim success As Boolean

        ' All six writes run regardless of earlier failures, for the same reason as at the start
        ' end.
        success = RevitDBUtils.SetIntegerParameter(elem, BuiltInParameter.STRUCTURAL_MEMBER_END_RELEASE_TRANSLATION_X, endRel.Item(0), changed1) _
                  And RevitDBUtils.SetIntegerParameter(elem, BuiltInParameter.STRUCTURAL_MEMBER_END_RELEASE_TRANSLATION_Y, endRel.Item(1), changed2) _
                  And RevitDBUtils.SetIntegerParameter(elem, BuiltInParameter.STRUCTURAL_MEMBER_END_RELEASE_TRANSLATION_Z, endRel.Item(2), changed3) _
                  And RevitDBUtils.SetIntegerParameter(elem, BuiltInParameter.STRUCTURAL_MEMBER_END_RELEASE_ROTATION_X, endRel.Item(3), changed4) _
                  And RevitDBUtils.SetIntegerParameter(elem, BuiltInParameter.STRUCTURAL_MEMBER_END_RELEASE_ROTATION_Y, endRel.Item(4), changed5) _
                  And RevitDBUtils.SetIntegerParameter(elem, BuiltInParameter.STRUCTURAL_MEMBER_END_RELEASE_ROTATION_Z, endRel.Item(5), changed6)

        Dim changed As Boolean = changed1 Or changed2 Or changed3 Or changed4 Or changed5 Or changed6
        If logIt And changed Then
            modLogFile.LogChange("Changed Framing member end releases", elem.Id, "")
        End If

        Return success
    End Function

    ''' <summary>
    ''' Applies the imported orientation angle to an existing member. When the member's curve was
    ''' built reversed (lower end first), the angle is negated to follow the flipped direction; for
    ''' example, 0.5 rad becomes -0.5 rad.
    ''' </summary>
    Private Sub UpdateOneFrameRotation(OneLine As modVer3.rvtLines, ByVal reversed As Boolean, ByRef Elem As FamilyInstance, lt As Integer, logIt As Boolean)
        Dim newAngle As Double = If(reversed, -OneLine.OrientationAngle, OneLine.OrientationAngle)

        Dim isColumn As Boolean = Elem.Category.Id.IntegerValue = CInt(BuiltInCategory.OST_StructuralColumns)
        Try
            ' Vertical columns are rotated about their location point, with both the target angle
            ' and the current rotation passed in. Slanted columns, beams and braces instead go
            ' through the cross-section rotation parameter.
            If isColumn AndAlso Not IsRevitSlantedColumn(Elem) Then
                Dim locationPoint As LocationPoint = TryCast(Elem.Location, LocationPoint)
                ' A column without a point location is left unchanged.
                If locationPoint IsNot Nothing Then
                    RotateVerticalColumn(Elem, locationPoint.Point, newAngle, locationPoint.Rotation, logIt)
                End If
            Else
                SetFramingMemberRotation(Elem, newAngle, logIt)
            End If
        Catch ex2 As Exception
            modLogFile.AddWarning(ex2.Message, Elem.Id.IntegerValue, "set member rotation")
        End Try
    End Sub

    ''' <summary>
    ''' Sets a member's cross-section rotation in radians and skips truss members entirely. The
    ''' built-in bend direction angle is tried first, then a parameter found by its
    ''' language-dependent name. Whichever is accepted is written only when its current value
    ''' differs from rot by at least the tolerance, with a full turn also counted as equal.
    ''' </summary>
    Private Sub SetFramingMemberRotation(famInstance As FamilyInstance, rot As Double, logIt As Boolean)
        If IsATrussMember(famInstance.Id) Then
            Return
        End If
        Const tolerance As Double = 0.001
        Dim success As Boolean = False
        Dim param As Parameter = famInstance.Parameter(BuiltInParameter.STRUCTURAL_BEND_DIR_ANGLE)
        Dim oldangle As Double = 0
        If param IsNot Nothing Then
            oldangle = param.AsDouble
            ' A parameter is accepted if it is writable, or if it is read-only but already within
            ' tolerance of the target. Otherwise the angle parameter looked up by name is tried.
            success = Not param.IsReadOnly Or param.StorageType = StorageType.Double AndAlso Math.Abs(oldangle - rot) < tolerance
        End If

        If Not success Then
            '
            ' Need to use Angle parameter for family-format imports.
            ' Set the name depending on language.
            '
            Dim paramName As String = strAngle
            ' The German resource string replaces the default name when the Revit session runs in
            ' German.
            If CurrentRevitLanguage = LanguageType.German Then
                paramName = My.Resources.strAngle
            End If
            ' LookupParameter returns Nothing when no parameter of that name exists, which leaves
            ' success False and leads to the warning below.
            param = famInstance.LookupParameter(paramName)
            If param IsNot Nothing Then
                oldangle = param.AsDouble
                success = Not param.IsReadOnly Or param.StorageType = StorageType.Double AndAlso Math.Abs(oldangle - rot) < tolerance
            End If
        End If

        If Not success Then
            modLogFile.AddWarning("", famInstance.Id.IntegerValue, "Unable to set member rotation")
            Return
        End If

        Dim changed As Boolean = False
        ' A read-only parameter only reaches this point when it is already within tolerance of
        ' rot, so the check below returns before any write is attempted.
        oldangle = param.AsDouble
        ' Angles that differ by a full turn count as equal. With the 0.001 tolerance, an old value
        ' of 6.2830 and a target of 0 give 6.2830 - 0 - 2π ≈ -0.0002, so nothing is written.
        If Math.Abs(oldangle - rot) < tolerance Or Math.Abs(oldangle - rot - Math.PI * 2) < tolerance Or Math.Abs(oldangle - rot + Math.PI * 2) < tolerance Then
            Return
        End If
        ' The helper receives the same tolerance and reports through changed whether the stored
        ' value moved. A False result is logged as a warning and the routine stops.
        success = RevitDBUtils.SetDoubleParameter(param, rot, tolerance, changed)
        If Not success Then
            modLogFile.AddWarning("", famInstance.Id.IntegerValue, "Unable to set member rotation")
            Return
        End If
        ' The logged difference is signed and in degrees: moving from 0 to π/2 logs 90, and moving
        ' back logs -90.
        Dim degdiff As Double = (rot - oldangle) * 180 / Math.PI
        If logIt Then
            modLogFile.LogChange("Rotated Framing member", famInstance.Id, "by " & degdiff.ToString)
        End If
    End Sub

    ''' <summary>
    ''' Transfers rigid-link end offsets from the imported lines to the member's analytical model.
    ''' firstLine supplies the start and lastLine the end, so a member spanning several lines takes
    ''' its offsets from its outer ends. Returns True when there is nothing to set or all offsets
    ''' were applied. Returns False when the analytical model is missing or disabled, or when an
    ''' exception is raised.
    ''' </summary>
    Friend Function UpdateOneFrameEndOffsets(firstLine As modVer3.rvtLines, lastLine As modVer3.rvtLines, reversed1 As Boolean, reversed2 As Boolean, ByRef Elem As FamilyInstance) As Boolean
        Try
            Dim offset1 As XYZ = If(reversed1, firstLine.RigidLinkJ.Offset, firstLine.RigidLinkI.Offset) 'link offset is the change back to link.
            Dim offset2 As XYZ = If(reversed2, lastLine.RigidLinkI.Offset, lastLine.RigidLinkJ.Offset)
            'But not if zero length.
            If offset1.IsZeroLength AndAlso offset2.IsZeroLength Then
                Return True
            End If
            'Switch sign of offsets to be new offset needed by Revit (reverse of existing offsets).
            Dim offsetRevit1 As XYZ = offset1.Negate
            ' Example: a stored offset of (0.5, 0, 0) is applied to Revit as (-0.5, 0, 0).
            Dim offsetRevit2 As XYZ = offset2.Negate
            Dim structModel As AnalyticalModel = Elem.GetAnalyticalModel
            ' The model is checked only after the zero-offset shortcut, so members with no offsets
            ' succeed even without an enabled analytical model.
            If structModel Is Nothing OrElse Not structModel.IsEnabled Then
                modLogFile.AddWarning("analytical model not found", Elem.Id.IntegerValue, "set member end offsets")
                Return False
            End If
            ' Each end is set only when its own offset is non-zero, which leaves an existing
            ' offset at the other end untouched.
            If Not offset1.IsZeroLength Then
                structModel.SetOffset(AnalyticalElementSelector.Start, offsetRevit1)
            End If
            If Not offset2.IsZeroLength Then
                structModel.SetOffset(AnalyticalElementSelector.End, offsetRevit2)
            End If
        Catch ex2 As Exception
            modLogFile.AddWarning(ex2.Message, Elem.Id.IntegerValue, "set member end offsets")
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Loads the type named inSectionName from the column family file registered for inFamilyName
    ''' and returns the Revit load result. An unregistered family name returns False without
    ''' touching the document. A load exception is logged as a warning with element id 0 and also
    ''' returns False.
    ''' </summary>
    Private Function LoadFamilyNameForColumn(inFamilyName As String, inSectionName As String) As Boolean 'not used for beams and braces which may be slanted columns, but never framing

        If Not ColumnFamilyFilenames.ContainsKey(inFamilyName) Then
            Return False
        End If

        Try
            Dim filename As String = ColumnFamilyFilenames.Item(inFamilyName)

            Dim ftype As FamilySymbol = Nothing
            Dim loadOpt As New continueloadingfamilyclass
            Dim activeDoc As Document = pApplication.ActiveUIDocument.Document
            Return activeDoc.LoadFamilySymbol(filename, inSectionName, loadOpt, ftype)

        Catch ex As Exception
            modLogFile.AddWarning(ex.Message, 0, " load column family '" & inFamilyName & "'")
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Chooses the loader by member kind: lt 1 uses the column file list, and 2 or 3 use the
    ''' framing list. Any other value returns False without loading anything.
    ''' </summary>
    Friend Function LoadFamilyNameForMember(lt As Integer, inFamilyName As String, inSymbolName As String) As Boolean
        Select Case lt
            Case 1 'Column
                Return LoadFamilyNameForColumn(inFamilyName, inSymbolName)
            Case 2, 3 'brace, beam
                Return LoadFamilyNameForBeam(inFamilyName, inSymbolName)
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Loads the requested type from the registered framing family file. When a symbol comes back,
    ''' every type of that family is recorded in ProjectFramingFamilyTypesByFamily under the pair
    ''' (family name converted by ImperialFamilyOrParameterName, type name), so
    ''' AddOneZENLELIXFrameObject can later find any of them by name. Returns True whenever no
    ''' exception is raised, even when the load reports False. Unregistered names and exceptions
    ''' return False.
    ''' </summary>
    Private Function LoadFamilyNameForBeam(inFamilyName As String, inSymbolName As String) As Boolean 'currently used for beams and braces which may be slanted columns, but never framing
        If Not FramingFamilyFilenames.ContainsKey(inFamilyName) Then
            Return False
        End If

        Dim activeDoc As Document = pApplication.ActiveUIDocument.Document
        Try
            Dim filename As String = FramingFamilyFilenames.Item(inFamilyName)
            Dim loadOpt As New continueloadingfamilyclass
            Dim fs As FamilySymbol = Nothing
            Dim gotnewtype As Boolean = activeDoc.LoadFamilySymbol(filename, inSymbolName, loadOpt, fs)
            If gotnewtype AndAlso fs IsNot Nothing Then
                Dim family As Family = fs.Family
                Dim ids As ICollection(Of ElementId) = family.GetFamilySymbolIds
                For Each oneId As ElementId In ids
                    Dim aType As FamilySymbol = TryCast(activeDoc.GetElement(oneId), FamilySymbol)
                    If aType IsNot Nothing Then
                        Dim aFamilyName As String = RevitDBUtils.ImperialFamilyOrParameterName(aType.FamilyName)
                        ' Assigning through the indexer replaces an earlier entry with the same
                        ' pair instead of throwing on a duplicate key.
                        Dim framingKey = New PairStrings(aFamilyName, aType.Name)
                        'keep a reference to the symbol so we can access totally by name.
                        ProjectFramingFamilyTypesByFamily(framingKey) = aType
                    End If
                Next
            End If

            Return True

        Catch ex As Exception
            modLogFile.AddWarning(ex.Message, 0, "load framing family '" & inFamilyName & "'")
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Creates one Revit column, beam or brace for a run of imported lines and returns its id, or
    ''' InvalidElementId when nothing is created. LineNos holds line numbers in order; type, section
    ''' and material come from the first line, the bottom elevation from the first line's z1 and the
    ''' top from the last line's z2. Only columns receive the whole run and the splice heights;
    ''' beams and braces are built from the first line alone.
    ''' </summary>
    Friend Function AddOneZENLELIXFrameObject(AutoDeskModel As modVer3.S_AutoDeskModel, LineNos As List(Of Integer), Optional bottomSpliceHeight As Double = 0, Optional topSpliceHeight As Double = 0) As ElementId

        ' VB's Or evaluates both sides, and the function returns early when either the list or the
        ' model's line array is absent.
        If LineNos Is Nothing Or AutoDeskModel.RevitLines Is Nothing Then
            Return ElementId.InvalidElementId
        End If
        ' LineNos must contain at least one number.
        Dim firstLineNo As Integer = LineNos.First ' id if only one line
        Dim lastLineNo As Integer = LineNos.Item(LineNos.Count - 1) ' same as first id if only one line

        ' Zero or a negative number at either end of the run means there is no valid line, so
        ' nothing is created.
        If firstLineNo <= 0 Or lastLineNo <= 0 Then
            Return ElementId.InvalidElementId
        End If
        Dim z1 As Double = AutoDeskModel.RevitLines(firstLineNo).z1 ' to remain consistent with prior code.
        Dim z2 As Double = AutoDeskModel.RevitLines(lastLineNo).z2 ' to remain consistent with prior code.
        ' zmin and zmax give a level range that does not depend on line direction: z1 = 12 and z2
        ' = 3 give a base from 3 and a top from 12.
        Dim zmin As Double = Math.Min(z1, z2)
        Dim zmax As Double = Math.Max(z1, z2)
        Dim lineType As Long = AutoDeskModel.RevitLines(firstLineNo).LineType ' Column, Beam, Brace
        Dim sectionName As String = AutoDeskModel.RevitLines(firstLineNo).Section.Name
        Try
            Dim symbolConstructor As FamilySymbol = Nothing

            ' For each kind, the project default type is the starting choice. It is replaced only
            ' when the section name maps to a (family, type) pair that is also among the project's
            ' loaded types. Columns use the column dictionaries, while beams and braces share the
            ' framing type dictionary but keep separate section mappings.
            Select Case lineType
                Case ObjectTypes.eColumn
                    symbolConstructor = defaultColumnType
                    If SelectedColumnTypes.ContainsKey(sectionName) Then
                        Dim symbolName As PairStrings = SelectedColumnTypes.Item(sectionName)
                        If ProjectColumnFamilyTypesByFamily.ContainsKey(symbolName) Then
                            symbolConstructor = ProjectColumnFamilyTypesByFamily.Item(symbolName)
                        End If
                    End If
                Case ObjectTypes.eBeam
                    symbolConstructor = defaultFramingType
                    If SelectedBeamTypes.ContainsKey(sectionName) Then
                        Dim symbolName As PairStrings = SelectedBeamTypes.Item(sectionName)
                        If ProjectFramingFamilyTypesByFamily.ContainsKey(symbolName) Then
                            symbolConstructor = ProjectFramingFamilyTypesByFamily.Item(symbolName)
                        End If
                    End If
                Case ObjectTypes.eBrace
                    symbolConstructor = defaultFramingType
                    If SelectedBraceTypes.ContainsKey(sectionName) Then
                        Dim symbolName As PairStrings = SelectedBraceTypes.Item(sectionName)
                        If ProjectFramingFamilyTypesByFamily.ContainsKey(symbolName) Then
                            symbolConstructor = ProjectFramingFamilyTypesByFamily.Item(symbolName)
                        End If
                    End If
            End Select

            Dim matName As String = ""
            Dim matNo As Integer = Math.Max(AutoDeskModel.RevitLines(firstLineNo).MatNo, AutoDeskModel.RevitLines(firstLineNo).Section.MatNo)
            If matNo > 0 AndAlso matNo <= AutoDeskModel.NumberRevitMaterials Then
                matName = AutoDeskModel.RevitMaterials(matNo).MaterialName
            End If

            ' The base level is looked up at or below the lowest end and the top level at or above
            ' the highest end, according to getBelow.
            Dim baseLevel As Level = GetStoryLevelForSAPImport(zmin)
            Dim topLevel As Level = GetStoryLevelForSAPImport(zmax, False)

            ' Columns and braces need both levels, while beams need only the base level. A line
            ' type other than column, beam or brace reaches none of the branches and returns
            ' InvalidElementId.
            If lineType = ObjectTypes.eColumn Then
                If baseLevel Is Nothing Or topLevel Is Nothing Then
                    Return ElementId.InvalidElementId
                End If
                ' Re-applying the default covers a selected entry stored as Nothing. If the
                ' default is also missing, the message box appears only while
                ' StructuralColumnWarning is False, and the flag is then set so later calls skip
                ' it; the beam and brace branches follow the same pattern.
                If symbolConstructor Is Nothing Then
                    symbolConstructor = defaultColumnType
                End If
                If symbolConstructor Is Nothing Then
                    If Not StructuralColumnWarning Then
                        MsgBox("No structural column family is present in Revit project. Unable to create new column.")
                    End If
                    StructuralColumnWarning = True
                    Return ElementId.InvalidElementId
                End If
                Dim elemid As ElementId = PlaceColumn(AutoDeskModel, LineNos, symbolConstructor, baseLevel, topLevel, bottomSpliceHeight, topSpliceHeight, matName)
                Return elemid
            ElseIf lineType = ObjectTypes.eBeam Then
                If baseLevel Is Nothing Then
                    Return ElementId.InvalidElementId
                End If
                If symbolConstructor Is Nothing Then
                    symbolConstructor = defaultFramingType
                End If
                If symbolConstructor Is Nothing Then
                    If Not StructuralBeamWarning Then
                        MsgBox("No structural framing family is present in Revit project. Unable to create new beam.")
                    End If
                    StructuralBeamWarning = True
                    Return ElementId.InvalidElementId
                End If

                Dim elemid As ElementId = PlaceBeam(AutoDeskModel.RevitLines(firstLineNo), AutoDeskModel.RevitArcs, baseLevel, symbolConstructor, z1, z2, matName)
                Return elemid
            ElseIf lineType = ObjectTypes.eBrace Then
                If baseLevel Is Nothing Or topLevel Is Nothing Then
                    Return ElementId.InvalidElementId
                End If
                If symbolConstructor Is Nothing Then
                    symbolConstructor = defaultFramingType
                End If
                If symbolConstructor Is Nothing Then
                    If Not StructuralBraceWarning Then
                        MsgBox("No structural framing family is present in Revit project. Unable to create new brace.")
                    End If
                    StructuralBraceWarning = True
                    Return ElementId.InvalidElementId
                End If
                Dim elemid As ElementId = PlaceBrace(AutoDeskModel.RevitLines(firstLineNo), AutoDeskModel.RevitArcs, baseLevel, topLevel, symbolConstructor, matName)
                Return elemid
            End If
        Catch ex As Exception
            modLogFile.AddWarning(ex.Message, 0, " add new framing element")
        End Try
        Return ElementId.InvalidElementId
    End Function

    ''' <summary>
    ''' Returns the name of the first other line whose envelope holds both node points of line i, or
    ''' Nothing when no line does. Lines are scanned from 1 to NumberRevitLines in order, and line i
    ''' is skipped so it never matches itself.
    ''' </summary>
    Friend Function IsLineObjectWithinOtherLineObject(i As Integer, AutodeskModel As modVer3.S_AutoDeskModel) As String
        Dim asa As modVer3.rvtLines = AutodeskModel.RevitLines(i)
        Dim firstpt As XYZ = asa.NodePoint1
        Dim secondpt As XYZ = asa.NodePoint2
        For j As Integer = 1 To AutodeskModel.NumberRevitLines
            If i = j Then
                Continue For
            End If
            Dim containerLine As modVer3.rvtLines = AutodeskModel.RevitLines(j)
            If containerLine.IsWithinEnvelope(firstpt) AndAlso containerLine.IsWithinEnvelope(secondpt) Then
                Return containerLine.Name
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Maps an elevation to a level in levelsDictionary, which is keyed by level elevation, and
    ''' treats its first and last entries as the lowest and highest levels. A tolerance of 0.01
    ''' applies throughout. A z more than 0.01 below the lowest level returns the lowest, and more
    ''' than 0.01 above the highest returns the highest, whatever getBelow says.
    ''' </summary>
    Friend Function GetStoryLevelForSAPImport(z As Double, Optional getBelow As Boolean = True) As Level
        If levelsDictionary.Count = 0 Then 'no levels
            Return Nothing
        End If

        ' For SAP2000 imports, z is first snapped to a cutoff elevation. The result must match a
        ' level key exactly, or Nothing is returned with no tolerance search or fallback.
        If SAP2000levelCutoffs.Count > 0 Then 'importing a SAP2000 model
            Dim eleva As Double = GetSAP2000LevelElevation(z)
            If levelsDictionary.ContainsKey(eleva) Then
                Return levelsDictionary(eleva)
            End If
            Return Nothing
        End If

        If z < levelsDictionary.First.Key - 0.01 Then 'z less than lowest level
            Return levelsDictionary.First.Value
        End If

        If z > levelsDictionary.Last.Key + 0.01 Then 'z above highest level
            Return levelsDictionary.Last.Value
        End If


        ' The exact-key test is a fast path. The loop below catches values that differ from a
        ' level only by rounding, such as 3.004 against level 3.
        If levelsDictionary.ContainsKey(z) Then 'z at exact elevation of level 
            Return levelsDictionary(z)
        End If

        For Each pair As KeyValuePair(Of Double, Level) In levelsDictionary
            If Math.Abs(z - pair.Key) <= 0.01 Then 'z within tolerance of a level
                Return pair.Value
            End If
        Next

        Dim zbot As Double = levelsDictionary.First.Key
        Dim lbot As Level = levelsDictionary.First.Value

        For Each pair As KeyValuePair(Of Double, Level) In levelsDictionary
            Dim eleva As Double = pair.Key
            Dim llevel As Level = pair.Value
            ' Levels are walked in dictionary order, with each pair tested against the previous
            ' level. Example with levels 0, 3 and 6: z = 4.5 returns level 3 when getBelow is set,
            ' otherwise level 6. A z within 0.01 of a level key has already been matched to
            ' that level above.
            If z > zbot And z < eleva - 0.01 Then ' z is between the two levels
                If getBelow Then
                    Return lbot
                Else
                    Return llevel
                End If
            End If
            zbot = eleva
            lbot = llevel
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the mapped elevation of the first cutoff, in dictionary order, whose key plus 0.01
    ''' is at least z; a z above every cutoff gets the last value. Example with cutoffs 3→0 and 6→3:
    ''' z = 2 or 3.005 gives 0, z = 5 gives 3, and z = 10 also gives 3.
    ''' </summary>
    Private Function GetSAP2000LevelElevation(ByVal z As Double) As Double
        For Each pair As KeyValuePair(Of Double, Double) In SAP2000levelCutoffs
            If z <= pair.Key + 0.01 Then
                Return pair.Value
            End If
        Next
        Return SAP2000levelCutoffs.Last.Value
    End Function

    ''' <summary>
    ''' Creates a beam along the imported line or arc on baseLevel and returns its id. The curve
    ''' runs from the lower end, and the reversed flag it reports sets the sign of the rotation, the
    ''' release and offset ends, and the order of z1 and z2 for the cardinal-point step. The id is
    ''' captured right after creation, so if a later step throws, the created element is still
    ''' returned and the exception is logged.
    ''' </summary>
    Private Function PlaceBeam(ZenlelixLine As modVer3.rvtLines, zenlelixArcs() As modVer3.rvtArcs, ByVal baseLevel As Level, ByVal beamType As FamilySymbol, ByVal z1 As Double, ByVal z2 As Double, matName As String) As ElementId
        Dim RetVal As ElementId = ElementId.InvalidElementId
        Try
            Dim sectionName As String = Trim(ZenlelixLine.Section.Name)
            Dim changed As Boolean
            '
            ' reverse nodes to put highest at position 1
            '
            Dim reversed As Boolean
            ' reversed starts False here and only the curve builder can set it True.
            Dim lineLocation As Curve = CreateRevitMemberCurve(ZenlelixLine, zenlelixArcs, reversed)
            If lineLocation Is Nothing Then
                Return ElementId.InvalidElementId
            End If
            Dim structuralType As StructuralType = StructuralType.Beam
            Dim newInstance As FamilyInstance = pApplication.ActiveUIDocument.Document.Create.NewFamilyInstance(lineLocation, beamType, baseLevel, structuralType)
            If newInstance Is Nothing Then
                Return ElementId.InvalidElementId
            End If
            'Set the property: Level At Start
            RetVal = newInstance.Id
            RevitDBUtils.SetIdParameter(newInstance, BuiltInParameter.SCHEDULE_LEVEL_PARAM, baseLevel.Id, changed)
            Dim rot As Double = If(reversed, -ZenlelixLine.OrientationAngle, ZenlelixLine.OrientationAngle)
            SetFramingMemberRotation(newInstance, rot, False)

            SetBeamCamberAndStuds(newInstance, ZenlelixLine, False)
            SetFamilyInstanceMaterial(newInstance, matName, False)

            ' The ETABS GUID is assigned only when the line carries one. The SAP2000 Name shared
            ' parameter is always written with the line name.
            If Not String.IsNullOrEmpty(ZenlelixLine.GUIDS.ETABSGUID) Then
                RevitDBUtils.AssignETABSGUID(newInstance, ZenlelixLine.GUIDS.ETABSGUID, True, Nothing)
            End If
            RevitDBUtils.AssignSharedParameter2(newInstance, "SAP2000 Name", ZenlelixLine.Name)
            UpdateOneFrameEndReleases(ZenlelixLine, reversed, newInstance, False)

            UpdateOneFrameEndOffsets(ZenlelixLine, ZenlelixLine, reversed, reversed, newInstance)
            ' When reversed, z2 becomes the start elevation and z1 the end, matching the swapped
            ' curve; both are passed along with the base level's project elevation.
            UpdateOneFrameCardinalPointsAndOffsetsForBeam(ZenlelixLine, newInstance, baseLevel.ProjectElevation, If(reversed, z2, z1), If(reversed, z1, z2), False)
        Catch ex As Exception
            modLogFile.AddWarning(ex.Message, 0, " add new beam")
        End Try
        Return RetVal
    End Function

    ''' <summary>
    ''' Creates a brace like a beam but with StructuralType.Brace, and also sets the reference and
    ''' top level parameters, so topLevel must not be Nothing. As with beams, the id is kept once
    ''' the instance exists, even if later steps throw.
    ''' </summary>
    Private Function PlaceBrace(csiline As modVer3.rvtLines, zenlelixArcs() As modVer3.rvtArcs, ByVal baseLevel As Level, ByVal topLevel As Level, ByVal braceType As FamilySymbol, matName As String) As ElementId
        Dim RetVal As ElementId = ElementId.InvalidElementId
        Try
            Dim sectionName As String = Trim(csiline.Section.Name)
            Dim changed As Boolean
            '
            ' reverse nodes to put highest at position 1
            '
            Dim reversed As Boolean
            Dim lineLocation As Curve = CreateRevitMemberCurve(csiline, zenlelixArcs, reversed)
            If lineLocation Is Nothing Then
                Return ElementId.InvalidElementId
            End If
            Dim structuralType As StructuralType = StructuralType.Brace
            Dim newInstance As FamilyInstance = pApplication.ActiveUIDocument.Document.Create.NewFamilyInstance(lineLocation, braceType, baseLevel, structuralType)
            If newInstance Is Nothing Then
                Return ElementId.InvalidElementId
            End If
            'Set the property: Level At Start
            RetVal = newInstance.Id
            RevitDBUtils.SetIdParameter(newInstance, BuiltInParameter.SCHEDULE_LEVEL_PARAM, baseLevel.Id, changed)
            RevitDBUtils.SetIdParameter(newInstance, BuiltInParameter.INSTANCE_REFERENCE_LEVEL_PARAM, baseLevel.Id, changed)
            RevitDBUtils.SetIdParameter(newInstance, BuiltInParameter.FAMILY_TOP_LEVEL_PARAM, topLevel.Id, changed)

            ' Negating the angle on a reversed curve follows the same rule as for beams and for
            ' existing members.
            Dim rot As Double = If(reversed, -csiline.OrientationAngle, csiline.OrientationAngle)
            SetFramingMemberRotation(newInstance, rot, False)

            SetFamilyInstanceMaterial(newInstance, matName, False)

            RevitDBUtils.AssignETABSGUID(newInstance, csiline.GUIDS.ETABSGUID, True, Nothing)
            RevitDBUtils.AssignSharedParameter2(newInstance, "SAP2000 Name", csiline.Name)

            UpdateOneFrameCardinalPoint(csiline, newInstance, False)

        Catch ex As Exception
            modLogFile.AddWarning(ex.Message, 0, "add new brace")
        End Try
        Return RetVal
    End Function

    ''' <summary>
    ''' Builds the member curve. A positive ArcNo gives an arc taken from the arcs array at that
    ''' number; otherwise the result is a bound line between the line's offset points rather than
    ''' its node points. The ends are swapped when the first is higher, so the curve starts at the
    ''' lower or equal end. Equal heights keep the input order and leave reversed untouched.
    ''' </summary>
    Private Function CreateRevitMemberCurve(csiline As modVer3.rvtLines, zenlelixArcs As modVer3.rvtArcs(), ByRef reversed As Boolean) As Curve
        If csiline.ArcNo > 0 Then
            Return CreateRevitArc(zenlelixArcs(csiline.ArcNo), reversed)
        End If
        Dim firstpt As XYZ = csiline.OffsetPoint1
        Dim secondpt As XYZ = csiline.OffsetPoint2

        If firstpt.Z > secondpt.Z Then
            Dim p As XYZ = firstpt
            firstpt = secondpt
            secondpt = p
            reversed = True
        End If

        ' Line.CreateBound raises an exception for coincident or too-close points, which the
        ' placing functions catch and log as a warning.
        Dim rLine As Line = Line.CreateBound(firstpt, secondpt)

        Return rLine
    End Function

    ''' <summary>
    ''' Builds an arc through the stored start, intermediate and end points, starting at the lower
    ''' end. Only the ends are swapped: the intermediate point lies on the same arc either way, so
    ''' the geometry stays the same and only its direction flips, which reversed reports to the
    ''' caller.
    ''' </summary>
    Friend Function CreateRevitArc(arc As modVer3.rvtArcs, ByRef reversed As Boolean) As Arc

        Dim firstpt As XYZ = arc.StartPoint
        Dim secondpt As XYZ = arc.EndPoint

        Dim mdpt As XYZ = arc.IntermediatePoint

        If firstpt.Z > secondpt.Z Then
            Dim p As XYZ = firstpt
            firstpt = secondpt
            secondpt = p
            reversed = True
        End If
        Dim rarc As Autodesk.Revit.DB.Arc
        rarc = Autodesk.Revit.DB.Arc.Create(firstpt, secondpt, mdpt)
        Return rarc
    End Function
End Module
