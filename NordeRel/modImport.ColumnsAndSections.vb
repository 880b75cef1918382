#If RVT_VER = 2020 Then
Imports Autodesk.Revit.UI
#End If
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Structure
Partial Module modImport

    ''' <summary>
    ''' Builds a bound line from the lower end of the first line to the upper end of the second
    ''' line. For example, if z1=30 and z2=10, Reverse1 is True and OffsetPoint2 is the start.
    ''' </summary>
    Private Function CreateRevitSlantedColumnCurve(csiline1 As rvtLines, zenlelixLine2 As rvtLines) As Curve

        ' returns the location line for the column

        Dim Reverse1 As Boolean = (csiline1.z2 < csiline1.z1)
        Dim Reverse2 As Boolean = (zenlelixLine2.z2 < zenlelixLine2.z1)

        Dim EleNode1 = csiline1.NodePoint1
        Dim EleNode2 = csiline1.NodePoint2

        Dim revitPole As XYZ = If(Reverse1, csiline1.OffsetPoint2, csiline1.OffsetPoint1)
        Dim revitOtherPole As XYZ = If(Reverse2, zenlelixLine2.OffsetPoint1, zenlelixLine2.OffsetPoint2)

        Return Line.CreateBound(revitPole, revitOtherPole)

    End Function
    ''' <summary>
    ''' Places one column spanning the analysis lines listed in LineNos. The first entry supplies
    ''' the base and the last entry supplies the top, and a single entry serves as both. Returns
    ''' InvalidElementId when the inputs are rejected or the instance cannot be created.
    ''' </summary>
    Private Function PlaceColumn(AutoDeskModel As S_AutoDeskModel, LineNos As List(Of Integer), columnType As FamilySymbol,
                                 baseLevel As Level, topLevel As Level, bottomSpliceHeight As Double,
                                 topSpliceHeight As Double, matName As String) As ElementId
        ' place a new column - based on two existing Zenlelix Lines
        ' also allows for redundant nodes 

        If LineNos Is Nothing Or AutoDeskModel.RevitLines Is Nothing Then Return ElementId.InvalidElementId
        Dim lineNumber As Integer = LineNos.First()
        Dim lineNumber2 As Integer = LineNos(LineNos.Count - 1)
        If lineNumber <= 0 Or lineNumber2 <= 0 Then Return ElementId.InvalidElementId

        Dim ReverseZ1 As Boolean = (AutoDeskModel.RevitLines(lineNumber).z1 > AutoDeskModel.RevitLines(lineNumber).z2)
        Dim ReverseZ2 As Boolean = (AutoDeskModel.RevitLines(lineNumber2).z1 > AutoDeskModel.RevitLines(lineNumber2).z2)

        ' Bottom is the lower z of the first line and top is the higher z of the last line, each
        ' shifted by its splice height. For example, lines at 0–12 and 12–24 with splices 0 and 4
        ' give 0 and 28.
        Dim ColumnBotzElev As Double = Math.Min(AutoDeskModel.RevitLines(lineNumber).z1, AutoDeskModel.RevitLines(lineNumber).z2)
        Dim ColumnTopzElev As Double = Math.Max(AutoDeskModel.RevitLines(lineNumber2).z1, AutoDeskModel.RevitLines(lineNumber2).z2)
        ColumnBotzElev = ColumnBotzElev + bottomSpliceHeight
        ColumnTopzElev = ColumnTopzElev + topSpliceHeight

        Dim columnID = ElementId.InvalidElementId

        Try

            Dim columnloc = AutoDeskModel.RevitLines(lineNumber).OffsetPoint1
            ' Only XY is taken from the first line's offset point. Z is pinned to the base level,
            ' and the real heights come from the level offsets set below.
            Dim pt2 = New XYZ(columnloc.X, columnloc.Y, baseLevel.ProjectElevation)

            Dim insert As FamilyInstance = pApplication.ActiveUIDocument.Document.Create.NewFamilyInstance(pt2, columnType, baseLevel, StructuralType.Column)

            If insert Is Nothing Then
                AddWarning("call to Document.Create.NewFamilyInstance failed", 0, "add new column")
                Return ElementId.InvalidElementId
            End If

            ' The id is captured before the remaining settings, so an exception after this point
            ' still returns the created column with a warning.
            columnID = insert.Id

            Dim Slanted As Boolean = False
            If Not isETABSVerticalColumn(AutoDeskModel.RevitLines(lineNumber)) Then
                If MakeRevitColumnSlanted(insert, True) Then
                    Slanted = True
                    Dim CbeColumnLine = TryCast(insert.Location, LocationCurve)
                    Dim x = CreateRevitSlantedColumnCurve(AutoDeskModel.RevitLines(lineNumber), AutoDeskModel.RevitLines(lineNumber2))
                End If
            End If

            Call SetColumnLevelandOffsetParameters(insert, baseLevel, topLevel, ColumnTopzElev, ColumnBotzElev)

            ' The orientation angle changes sign when the first line runs downward (z1 above z2).
            Dim angle = If(ReverseZ1, -AutoDeskModel.RevitLines(lineNumber).OrientationAngle, AutoDeskModel.RevitLines(lineNumber).OrientationAngle)
            ' Slanted columns use framing rotation. Vertical columns turn about a vertical axis
            ' through pt2, starting from an assumed rotation of 0.
            If Slanted = True Then
                Call SetFramingMemberRotation(insert, angle, False)
            Else
                RotateVerticalColumn(insert, pt2, angle, 0, False)
            End If
            Call SetFamilyInstanceMaterial(insert, matName, False)

            ' GUIDs from every line of the stack are passed along. Assignment happens only when
            ' the first line has a GUID, even if later lines have one.
            Dim ETABSGUIDs = New List(Of String)                            ' cycle through the following elments to get a list of ETABSGUIDS that match this super column
            For Each intVal As Integer In LineNos
                If String.IsNullOrEmpty(AutoDeskModel.RevitLines(intVal).GUIDS.ETABSGUID) = False Then
                    ETABSGUIDs.Add(AutoDeskModel.RevitLines(intVal).GUIDS.ETABSGUID)
                End If
            Next
            If String.IsNullOrEmpty(AutoDeskModel.RevitLines(lineNumber).GUIDS.ETABSGUID) = False Then
                AssignETABSGUID(insert, AutoDeskModel.RevitLines(lineNumber).GUIDS.ETABSGUID, True, ETABSGUIDs)
            End If

            Call AssignSharedParameter2(insert, "SAP2000 Name", AutoDeskModel.RevitLines(lineNumber).Name)

            ' The reverse flags let releases and offsets be mapped to the correct physical ends
            ' when a line runs top to bottom.
            Call UpdateOneColumnEndReleases(AutoDeskModel.RevitLines(lineNumber), AutoDeskModel.RevitLines(lineNumber2), ReverseZ1, ReverseZ2, insert, False)

            Call UpdateOneFrameEndOffsets(AutoDeskModel.RevitLines(lineNumber), AutoDeskModel.RevitLines(lineNumber2), ReverseZ1, ReverseZ2, insert)

        Catch ex As Exception
            AddWarning(ex.Message, 0, "add new column")
        End Try

        Return columnID

    End Function
    ''' <summary>
    ''' Offsets are absolute elevations minus each level's ProjectElevation. For example, ElevBot
    ''' 0.5 over a level at 0 gives 0.5, and ElevTop 28 under a level at 24 gives 4.
    ''' </summary>
    Private Sub SetColumnLevelandOffsetParameters(column As FamilyInstance, baseLevel As Level, topLevel As Level, ElevTop As Double, ElevBot As Double)

        ' sets column start and end levels

        Dim result As Boolean
        SetIdParameter(column, BuiltInParameter.FAMILY_BASE_LEVEL_PARAM, baseLevel.Id, result)
        Dim offset As Double = ElevBot - baseLevel.ProjectElevation
        SetDoubleParameter(column, BuiltInParameter.FAMILY_BASE_LEVEL_OFFSET_PARAM, offset, 0.01, result)
        SetIdParameter(column, BuiltInParameter.FAMILY_TOP_LEVEL_PARAM, topLevel.Id, result)
        offset = ElevTop - topLevel.ProjectElevation
        SetDoubleParameter(column, BuiltInParameter.FAMILY_TOP_LEVEL_OFFSET_PARAM, offset, 0.01, result)

    End Sub
    ''' <summary>
    ''' Truss members are left untouched. Existing level assignments are kept and only the offsets
    ''' change. A level is chosen from zMin or zMax only when the column has none.
    ''' </summary>
    Private Sub UpdateColumnLevelOffsetParameters(column As FamilyInstance, zMin As Double, zMax As Double, bottomSpliceHeight As Double, topSpliceHeight As Double, logIt As Boolean)

        If Not IsATrussMember(column.Id) Then

            Dim z01 = zMax + topSpliceHeight
            Dim z02 = zMin + bottomSpliceHeight

            Dim storyBotIdInt, storyTopIdInt As ElementId
            storyBotIdInt = ElementId.InvalidElementId
            storyTopIdInt = ElementId.InvalidElementId

            Call GetIdParameter(column, BuiltInParameter.FAMILY_BASE_LEVEL_PARAM, storyBotIdInt)
            Call GetIdParameter(column, BuiltInParameter.FAMILY_TOP_LEVEL_PARAM, storyTopIdInt)
            Dim storyBot = pApplication.ActiveUIDocument.Document.GetElement(storyBotIdInt)
            Dim storyTop = pApplication.ActiveUIDocument.Document.GetElement(storyTopIdInt)

            Dim baseLevel = CType(storyBot, Level)
            Dim topLevel = CType(storyTop, Level)

            If baseLevel Is Nothing Then
                baseLevel = GetStoryLevelForSAPImport(zMin, True)
            End If
            If topLevel Is Nothing Then
                topLevel = GetStoryLevelForSAPImport(zMax, False)
            End If

            If baseLevel Is Nothing Or topLevel Is Nothing Then
                AddWarning("", column.Id.IntegerValue, "Set column splice location due to missing column level parameters")
                Exit Sub
            End If

            Dim result As Boolean
            Dim Offset As Double = z02 - baseLevel.ProjectElevation
            ' A failed base write aborts with a warning only when a splice larger than 0.01 was
            ' requested. Aborting also skips the top offset.
            If SetDoubleParameter(column, BuiltInParameter.FAMILY_BASE_LEVEL_OFFSET_PARAM, Offset, 0.01, result) = False Then
                If Math.Abs(bottomSpliceHeight) > 0.01 Then
                    AddWarning("", column.Id.IntegerValue, "Set column splice location due to missing column level parameters")
                    Exit Sub
                End If
            End If
            If logIt And result = True Then
                LogChange("Changed Column base splice location", column.Id, "")
            End If

            Offset = z01 - topLevel.ProjectElevation
            If SetDoubleParameter(column, BuiltInParameter.FAMILY_TOP_LEVEL_OFFSET_PARAM, Offset, 0.01, result) = False Then
                If Math.Abs(topSpliceHeight) > 0.01 Then
                    AddWarning("", column.Id.IntegerValue, "Set column splice location due to missing column level parameters")
                    Exit Sub
                End If
            End If
            If logIt And result = True Then
                LogChange("Changed Column top splice location", column.Id, "")
            End If
        End If

    End Sub
    ''' <summary>
    ''' Does nothing for an empty name, a name missing from m_materialsMap, or an invalid material
    ''' id. Without the built-in structural material parameter, every geometry-group material
    ''' parameter and any parameter named "Column Material" or "Beam Material" is set, each with its
    ''' own log entry.
    ''' </summary>
    Private Sub SetFamilyInstanceMaterial(member As FamilyInstance, matName As String, logIt As Boolean)

        If String.IsNullOrEmpty(matName) OrElse m_materialsMap.ContainsKey(matName) = False Then
            Exit Sub
        End If

        Dim materialID As ElementId = m_materialsMap(matName).Id
        If materialID = ElementId.InvalidElementId Then
            Exit Sub
        End If

        Dim result As Boolean

        Dim MaterialParam = member.Parameter(BuiltInParameter.STRUCTURAL_MATERIAL_PARAM)
        If MaterialParam IsNot Nothing Then
            Call SetIdParameter(MaterialParam, materialID, result)
            If logIt And result = True Then
                LogChange("Changed Member material ", member.Id, "to " & matName)
            End If
        Else
            For Each param As Parameter In member.Parameters
                Dim paramName = param.Definition.Name
                Dim pDef As Definition = param.Definition
                If param.StorageType = StorageType.ElementId AndAlso pDef.ParameterGroup = BuiltInParameterGroup.PG_GEOMETRY AndAlso pDef.ParameterType = ParameterType.Material Then
                    Call SetIdParameter(param, materialID, result)
                    If logIt And result = True Then LogChange("Changed Member material ", member.Id, "to " & matName)
                ElseIf paramName = "Column Material" Or paramName = "Beam Material" Then
                    Call SetIdParameter(param, materialID, result)
                    If logIt And result = True Then LogChange("Changed Member material ", member.Id, "to " & matName)
                End If
            Next
        End If

    End Sub
    ''' <summary>
    ''' Section names absent from SelectedColumnTypes are ignored silently. An already-loaded symbol
    ''' is swapped only when the family or type name differs, ignoring case. Otherwise the family is
    ''' loaded and the type is looked up again.
    ''' </summary>
    Private Sub SetOneColumnSection(col As FamilyInstance, ZENLELIXSectionName As String)

        ' change the column section
        If SelectedColumnTypes.ContainsKey(ZENLELIXSectionName) = False Then Exit Sub

        Dim values = SelectedColumnTypes(ZENLELIXSectionName)
        Dim match As FamilySymbol = Nothing
        Dim priorsymbolName = col.Symbol.Name

        If ProjectColumnFamilyTypesByFamily.ContainsKey(values) = True AndAlso ProjectColumnFamilyTypesByFamily(values) IsNot Nothing Then
            match = ProjectColumnFamilyTypesByFamily(values)
            If String.Compare(col.Symbol.FamilyName, match.FamilyName, True) <> 0 Or String.Compare(priorsymbolName, match.Name, True) <> 0 Then
                col.Symbol = match
                ' The log records the analysis section name, not the Revit type name.
                LogChange("Changed Column section", col.Id, "from " & priorsymbolName & " to " & ZENLELIXSectionName)
            End If
        ElseIf LoadFamilyNameForColumn(values.fName, values.tName) = True Then
            match = FindIfSectionExistsInProject(values.fName, values.tName, 3)
            If match IsNot Nothing Then
                col.Symbol = match
                LogChange("Changed Column section", col.Id, "from " & priorsymbolName & " to " & ZENLELIXSectionName)
            Else
                AddWarning("'" & Trim(values.tName) & "' unavailable in the Revit database.", col.Id.IntegerValue, "update column type")
            End If
        Else
            AddWarning("'" & Trim(values.tName) & "' unavailable in the Revit database.", col.Id.IntegerValue, "update column type")

        End If

    End Sub

    ''' <summary>
    ''' The precast slab map is used only when the flag is set and the map exists. Otherwise
    ''' SelectedBeamTypes applies, even for precast slabs.
    ''' </summary>
    Private Sub SetOneBeamSection(beam As FamilyInstance, ZENLELIXSectionName As String, isPrecastSlab As Boolean)

        Dim values As New PairStrings("", "")
        If isPrecastSlab And SelectedPrecastSlabBeamTypes IsNot Nothing Then
            If SelectedPrecastSlabBeamTypes.ContainsKey(ZENLELIXSectionName) = False Then Exit Sub
            values = SelectedPrecastSlabBeamTypes(ZENLELIXSectionName)
        Else
            If SelectedBeamTypes.ContainsKey(ZENLELIXSectionName) = False Then Exit Sub
            values = SelectedBeamTypes(ZENLELIXSectionName)
        End If

        Dim match As FamilySymbol = Nothing
        Dim priorsymbolName = beam.Symbol.Name

        If ProjectFramingFamilyTypesByFamily.ContainsKey(values) = True AndAlso ProjectFramingFamilyTypesByFamily(values) IsNot Nothing Then
            match = ProjectFramingFamilyTypesByFamily(values)
            If String.Compare(beam.Symbol.FamilyName, match.FamilyName, True) <> 0 Or String.Compare(priorsymbolName, match.Name, True) <> 0 Then
                beam.Symbol = match
                LogChange("Changed Beam section", beam.Id, "from " & priorsymbolName & " to " & ZENLELIXSectionName)
            End If
        ElseIf LoadFamilyNameForBeam(values.fName, values.tName) = True Then
            match = FindIfSectionExistsInProject(values.fName, values.tName, 2)
            If match IsNot Nothing Then
                beam.Symbol = match
                LogChange("Changed Beam section", beam.Id, "from " & priorsymbolName & " to " & ZENLELIXSectionName)
            Else
                AddWarning("'" & Trim(ZENLELIXSectionName) & "' unavailable in the Revit database", 0, "update beam type")
            End If
        Else
            AddWarning("'" & Trim(ZENLELIXSectionName) & "' unavailable in the Revit database", 0, "update beam type")

        End If

    End Sub
    ''' <summary>
    ''' Braces share the framing type map and the beam family loader.
    ''' </summary>
    Private Sub SetOneBraceSection(brace As FamilyInstance, ZENLELIXSectionName As String)


        If SelectedBraceTypes.ContainsKey(ZENLELIXSectionName) = False Then Exit Sub

        Dim values = SelectedBraceTypes(ZENLELIXSectionName)
        Dim match As FamilySymbol = Nothing
        Dim priorsymbolName = brace.Symbol.Name

        If ProjectFramingFamilyTypesByFamily.ContainsKey(values) = True AndAlso ProjectFramingFamilyTypesByFamily(values) IsNot Nothing Then
            match = ProjectFramingFamilyTypesByFamily(values)
            If String.Compare(brace.Symbol.FamilyName, match.FamilyName, True) <> 0 Or String.Compare(brace.Symbol.Name, match.Name, True) <> 0 Then
                brace.Symbol = match
                LogChange("Changed Brace section", brace.Id, "from " & priorsymbolName & " to " & ZENLELIXSectionName)
            End If
        ElseIf LoadFamilyNameForBeam(values.fName, values.tName) = True Then
            match = FindIfSectionExistsInProject(values.fName, values.tName, 3)
            If match IsNot Nothing Then
                brace.Symbol = match
                LogChange("Changed Brace section", brace.Id, "from " & priorsymbolName & " to " & ZENLELIXSectionName)
            Else
                AddWarning("'" & Trim(ZENLELIXSectionName) & "'  unavailable in the Revit database", 0, "update brace type")
            End If
        Else
            AddWarning("'" & Trim(ZENLELIXSectionName) & " unvailable in the Revit database.", 0, "update brace type")
        End If

        Exit Sub

    End Sub

    ''' <summary>
    ''' Rotates by angle minus currentRotation about a vertical axis through point. Changes within
    ''' 0.0001 rad of 0 or ±2π are skipped, so a value of 6.2832 against 0 leaves the column
    ''' unchanged.
    ''' </summary>
    Private Sub RotateVerticalColumn(ByRef column As FamilyInstance, point As XYZ, angle As Double, currentRotation As Double, logIt As Boolean)

        Dim AngleChange = angle - currentRotation
        Dim allowableError As Double = 0.0001

        If Math.Abs(AngleChange) > allowableError And Math.Abs(AngleChange - 2 * Math.PI) > allowableError And Math.Abs(AngleChange + 2 * Math.PI) > allowableError Then

            Dim zAxis As New XYZ(0, 0, 1)          ' revit up vector
            Dim axis As Line = Line.CreateUnbound(point, zAxis)
            ' Rotation needs a point-located column, so curve-located instances only produce a
            ' warning.
            If column Is Nothing OrElse TryCast(column.Location, LocationPoint) Is Nothing Then
                AddWarning("location point not found", column.Id.IntegerValue, "rotate column")
            ElseIf TryCast(column.Location, LocationPoint).Rotate(axis, AngleChange) = False Then
                AddWarning("", column.Id.IntegerValue, "rotate column")
            Else
                If logIt Then
                    ' For example, π/2 radians logs as 90.
                    Dim degrees As Double = AngleChange * 180 / Math.PI
                    If logIt Then LogChange("Rotated Column", column.Id, "by " & degrees.ToString)
                End If
            End If

        End If
    End Sub

    ''' <summary>
    ''' Applies only to structural framing. A zero or negative camber or stud count writes an empty
    ''' string, which clears any earlier value. For example, 24 studs become "(24)".
    ''' </summary>
    Private Sub SetBeamCamberAndStuds(beam As FamilyInstance, csiline As rvtLines, logIt As Boolean)

        Dim result As Boolean
        Dim result2, result3, result4 As Boolean
        If beam.Category.Id.IntegerValue = BuiltInCategory.OST_StructuralFraming Then

            Dim ZENLELIXCamber As String = ""
            If csiline.CamberSize > 0 Then ZENLELIXCamber = "C=" & ConvertToArchitectUnits(csiline.CamberSize)
            SetStringParameter(beam, BuiltInParameter.STRUCTURAL_CAMBER, ZENLELIXCamber, result)
            If logIt And result = True Then LogChange("Changed Beam camber", beam.Id, "to " & If(String.IsNullOrEmpty(ZENLELIXCamber), """""", ZENLELIXCamber))

            Dim shearstuds As String = ""
            If csiline.NumberOfstuds > 0 Then shearstuds = "(" & csiline.NumberOfstuds.ToString & ")"
            SetStringParameter(beam, BuiltInParameter.STRUCTURAL_NUMBER_OF_STUDS, shearstuds, result2)
            If logIt And result2 = True Then LogChange("Changed Beam shear studs", beam.Id, "to " & If(String.IsNullOrEmpty(shearstuds), """""", shearstuds))

            Dim ZENLELIXReaction As String
            ' A shear of 0 gives an empty string, and other values get one decimal, so 12.345
            ' becomes "12.3".
            ZENLELIXReaction = If(csiline.MaximumShearI = 0, "", csiline.MaximumShearI.ToString("F1"))
            Call AssignStringSharedParameter(beam, "Start Max. Shear Reaction", ZENLELIXReaction, result3)
            ZENLELIXReaction = If(csiline.MaximumShearJ = 0, "", csiline.MaximumShearJ.ToString("F1"))
            Call AssignStringSharedParameter(beam, "End Max. Shear Reaction", ZENLELIXReaction, result4)
            ' One log entry covers both ends if either end changed.
            If logIt And (result3 Or result4) Then LogChange("Changed Beam end reactions", beam.Id, "")

        End If

    End Sub

    ''' <summary>
    ''' Returns distinct ids of elements that exist, ordered by integer value rather than input
    ''' order. Null input gives an empty list, and an id that throws is skipped. Unpinning modifies
    ''' the document, so an open transaction is needed when unpin is True.
    ''' </summary>
    Private Function MakeListOfElementIds(idNos As IEnumerable(Of ElementId), Optional unpin As Boolean = True) As List(Of ElementId)
        '  make a list of unique elementids - avoiding duplicates
        If idNos Is Nothing Then Return New List(Of ElementId)

        Dim output As New List(Of ElementId)
        Dim sorter As New SortedSet(Of Integer)

        For Each idNo As ElementId In idNos
            Try
                ' Duplicates are rejected before lookup, so each element is fetched and unpinned
                ' once.
                If sorter.Contains(idNo.IntegerValue) = True Then
                    Continue For
                End If
                Dim tmp = pApplication.ActiveUIDocument.Document.GetElement(idNo)
                If tmp Is Nothing Then
                    Continue For
                End If
                If unpin AndAlso tmp.Pinned Then tmp.Pinned = False
                sorter.Add(idNo.IntegerValue)
            Catch ex As Exception

            End Try
        Next

        For Each item As Integer In sorter
            output.Add(New ElementId(item))
        Next

        Return output

    End Function
End Module
