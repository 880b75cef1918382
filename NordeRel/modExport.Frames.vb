' Exports Revit framing family instances into the shared RevitProjectLines array, writing one
' entry per straight segment of each member's analytical curve. Both exporters first increment the
' shared NumberRevitProjectLines counter and then fill that slot with endpoints, ids and the GUID
' string. Section and auto-section data are built on the first segment of a member and copied to
' its later segments, and the material index is applied after them. Frame members also get
' cardinal point offsets, end releases and rigid links, attached to the first and last segments.
' Helper functions supply the polyline points, the GUID string read from extensible storage, and
' the rotation angle, and each export ends with the same progress refresh.
Option Strict Off
Option Explicit On

Imports Autodesk.Revit.ApplicationServices
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.ExtensibleStorage
Imports Autodesk.Revit.DB.Structure

Imports RvtV = NordeRel.modVer3

Imports REX.ContentGenerator.Converters
Imports REX.ContentGenerator.Families

Partial Module modExport


    ''' <summary>
    ''' Turns each active analytical curve of an in-place family into chained straight segments by
    ''' tessellating it, so a curve tessellated into 4 points yields 3 project lines. Returns False,
    ''' adding no lines, when the instance is Nothing or its analytical model is missing or
    ''' disabled.
    ''' </summary>
    Private Function ExportOneInPlaceFamilyModel(ByVal familyInstance As FamilyInstance) As Boolean

        XMLMainElementAdd("InPlaceFamily", "7", 0, Nothing, Nothing)

        If familyInstance Is Nothing Then Return False

        Dim analyticalModel As AnalyticalModel = familyInstance.GetAnalyticalModel()
        If analyticalModel Is Nothing OrElse Not analyticalModel.IsEnabled() Then Return False

        Dim numberOfSectionsPI As Integer

        Dim plinePoints As IList(Of XYZ)

        Dim materialIdx As Integer
        Dim firstProjectLine As Integer, lastProjectLine As Integer
        Dim index As Integer

        Dim structuralAsset As Autodesk.Revit.DB.StructuralAssetClass
        Dim parameterList As List(Of String)

        ' Records the first slot this member will use, because firstProjectLine is reassigned for
        ' every curve while the material loop below must cover the segments of all curves.
        Dim firstMemberLine As Integer = NumberRevitProjectLines + 1
        For Each analyticalCurve As Curve In analyticalModel.GetCurves(AnalyticalCurveType.ActiveCurves)
            plinePoints = analyticalCurve.Tessellate()
            ' Point plineIdx-1 is paired with point plineIdx, so a curve tessellated into fewer
            ' than two points adds no lines.
            For plineIdx As Integer = 1 To plinePoints.Count - 1

                NumberRevitProjectLines += 1
                ' Both markers are reset for each curve, so after the outer loop they refer to the
                ' first and last segments of the last curve only.
                If plineIdx = 1 Then firstProjectLine = NumberRevitProjectLines
                If plineIdx = plinePoints.Count - 1 Then lastProjectLine = NumberRevitProjectLines

                Try
                    XMLMainElementAdd("InPlaceFamily", "7", 0, Nothing, Nothing)
                    ' NumberRevitProjectLines has already been incremented, so if filling these
                    ' fields throws, a warning is added and the partly filled slot still counts as
                    ' a line.
                    With RevitProjectLines(NumberRevitProjectLines)
                        .GUIDS.RevitGUID = familyInstance.UniqueId
                        .ID = familyInstance.Id.IntegerValue
                        .GUIDS.ETABSGUID = RetrieveFrameMemberETABSGuids(familyInstance)
                        .Name = familyInstance.Name
                        .x1 = plinePoints(plineIdx - 1).X
                        .y1 = plinePoints(plineIdx - 1).Y
                        .z1 = plinePoints(plineIdx - 1).Z
                        .x2 = plinePoints(plineIdx).X
                        .NodeY2 = plinePoints(plineIdx).Y
                        .z2 = plinePoints(plineIdx).Z
                        .Name = familyInstance.Symbol.Name

                        Dim familyLocation As LocationPoint = TryCast(familyInstance.Location, LocationPoint)
                        ' Uses the negated rotation only when the instance is placed by a point; a
                        ' curve-placed instance keeps whatever OrientationAngle the slot already
                        ' held.
                        If Not familyLocation Is Nothing Then .OrientationAngle = -familyLocation.Rotation
                        ' A fresh release array with slots 0 to 6 is created for every segment.
                        .IR = New Integer(6) {}
                    End With

                Catch ex As Exception
                    AddWarning(ex.Message, familyInstance.Id.IntegerValue, "export in place family model")
                End Try

                ' The counter starts at 0 so the loop below can fill auto sections from index 1,
                ' leaving slot 0 unused on this path.
                RevitProjectLines(NumberRevitProjectLines).NumberAutoSections = 0
                Dim doc As Document = pApplication.ActiveUIDocument.Document
                ' Only the first segment of each curve lists the family's types; later segments
                ' copy that list from firstProjectLine instead of querying the document again.
                If plineIdx = 1 Then
                    ' When the family name is not recognised, parameterList is Nothing; the types
                    ' are still listed, but no section parameters are exported for them.
                    parameterList = IsKnownRevitSectionFamily(RevitDBUtils.ImperialFamilyOrParameterName(UCASEX(familyInstance.Symbol.FamilyName)))
                    Dim familySymbolIds As ISet(Of ElementId) = familyInstance.Symbol.Family.GetFamilySymbolIds()

                    ' Each type found grows both arrays by one with ReDim Preserve. For example,
                    ' three types give NumberAutoSections = 3 and arrays sized 0 to 3.
                    For Each eleId As ElementId In familySymbolIds
                        Dim fs As FamilySymbol = TryCast(doc.GetElement(eleId), FamilySymbol)
                        If Not fs Is Nothing Then
                            numberOfSectionsPI = RevitProjectLines(NumberRevitProjectLines).NumberAutoSections
                            numberOfSectionsPI += 1
                            RevitProjectLines(NumberRevitProjectLines).NumberAutoSections = numberOfSectionsPI
                            ReDim Preserve RevitProjectLines(NumberRevitProjectLines).AutoSectionNames(numberOfSectionsPI)
                            RevitProjectLines(NumberRevitProjectLines).AutoSectionNames(numberOfSectionsPI) = Trim(fs.Name)
                            ReDim Preserve RevitProjectLines(NumberRevitProjectLines).AutoSections(numberOfSectionsPI)
                            RevitProjectLines(NumberRevitProjectLines).AutoSections(numberOfSectionsPI).ID = fs.Id.IntegerValue

                            If Not parameterList Is Nothing Then
                                ExportOneSectionParameters(RevitProjectLines(NumberRevitProjectLines).AutoSections(numberOfSectionsPI), parameterList, fs)
                            End If

                            ' The current section is the type whose name matches the instance's
                            ' type name stored in .Name; if no type matches, Section keeps its
                            ' earlier value.
                            If fs.Name = RevitProjectLines(NumberRevitProjectLines).Name Then RevitProjectLines(NumberRevitProjectLines).Section = RevitProjectLines(NumberRevitProjectLines).AutoSections(numberOfSectionsPI)
                        End If
                    Next

                Else
                    ' Later segments take their count, names and sections from the first segment
                    ' of the same curve, so every segment of a curve shows the same auto-section
                    ' list.
                    numberOfSectionsPI = RevitProjectLines(firstProjectLine).NumberAutoSections
                    RevitProjectLines(NumberRevitProjectLines).NumberAutoSections = numberOfSectionsPI
                    ReDim Preserve RevitProjectLines(NumberRevitProjectLines).AutoSectionNames(numberOfSectionsPI)
                    ReDim Preserve RevitProjectLines(NumberRevitProjectLines).AutoSections(numberOfSectionsPI)
                    For index = 1 To numberOfSectionsPI
                        RevitProjectLines(NumberRevitProjectLines).AutoSectionNames(index) = RevitProjectLines(firstProjectLine).AutoSectionNames(index)
                        RevitProjectLines(NumberRevitProjectLines).AutoSections(index) = RevitProjectLines(firstProjectLine).AutoSections(index)
                    Next

                    RevitProjectLines(NumberRevitProjectLines).Section = RevitProjectLines(firstProjectLine).Section
                End If
            Next
        Next

        structuralAsset = CType(Autodesk.Revit.DB.StructuralAssetClass.Undefined, Autodesk.Revit.DB.StructuralAssetClass)
        ' The material is exported once per member, after all segments exist, and its index is
        ' applied to every one of them below.
        materialIdx = ExportOneMaterialFromFamilyInstanceAndModel(familyInstance, analyticalModel, structuralAsset)

        ' The same material index is written to every segment of every curve, from the member's
        ' first line to lastProjectLine.
        For index = firstMemberLine To lastProjectLine
            RevitProjectLines(index).Section.MatNo = materialIdx

            With RevitProjectMaterials(materialIdx)
                Select Case .MaterialType
                    Case 2
                    Case 3
                End Select
            End With
        Next

        ' The progress text is refreshed on the first line, at every multiple of 5 and at
        ' MaxRevitLines. A member can add several lines at once, so a jump from 4 to 7 lines
        ' passes 5 without a refresh.
        If (NumberRevitProjectLines = 1) Or (NumberRevitProjectLines Mod 5 = 0) Or (NumberRevitProjectLines = MaxRevitLines) Then
            sForm.lstActivity.Items.Item(4) = "  Total Frames Processed...(" & Trim(Str(NumberRevitProjectLines)) & "/" & Trim(Str(MaxRevitLines)) & ")"
            sForm.lstActivity.Refresh()
        End If

        Return True
    End Function


    ''' <summary>
    ''' Exports one structural framing member. Points, GUID string, rotation and material are
    ''' computed once and shared by all its segments. Any exception adds a warning and returns
    ''' False, but lines already added stay counted in NumberRevitProjectLines.
    ''' </summary>
    Private Function ExportOneFrameModel(ByVal familyInstance As FamilyInstance) As Boolean

        If familyInstance Is Nothing Then Return False
        Dim analyticalModel As AnalyticalModel = familyInstance.GetAnalyticalModel()
        If analyticalModel Is Nothing OrElse Not analyticalModel.IsEnabled() Then Return False

        XMLMainElementAdd("Frame", "5", 0, Nothing, Nothing)

        Try
            Dim numberArcPoints As Integer = 0
            ' numberArcPoints is passed ByRef and is only changed when the analytical model is a
            ' single arc; otherwise it stays 0.
            Dim plinePoints As List(Of XYZ) = GetFamilyInstancePoints(analyticalModel, numberArcPoints)
            If plinePoints Is Nothing Then
                AddWarning("analytical model points cannot be retrieved", familyInstance.Id.IntegerValue, "export frame element")
                Return False
            End If

            Dim etabsGUID As String = RetrieveFrameMemberETABSGuids(familyInstance)
            Dim orientationAngle As Double = GetFramingMemberRotation(familyInstance)

            Dim structuralAsset As Autodesk.Revit.DB.StructuralAssetClass = Autodesk.Revit.DB.StructuralAssetClass.Generic
            Dim materialIdx As Integer = ExportOneMaterialFromFamilyInstanceAndModel(familyInstance, analyticalModel, structuralAsset)
            Dim frameStructuralType As StructuralType = familyInstance.StructuralType
            Dim firstProjectLine As Integer, lastProjectLine As Integer
            ' Consecutive points are paired the same way as for in-place families: N points give
            ' N-1 segments.
            For plineIdx As Integer = 1 To plinePoints.Count - 1

                NumberRevitProjectLines += 1
                If plineIdx = 1 Then firstProjectLine = NumberRevitProjectLines
                If plineIdx = plinePoints.Count - 1 Then lastProjectLine = NumberRevitProjectLines

                ' set analytical line endpoints
                SetRvtLineEndPoints(RevitProjectLines(NumberRevitProjectLines), plinePoints(plineIdx - 1), plinePoints(plineIdx), plineIdx = 1, plineIdx = plinePoints.Count - 1)

                With RevitProjectLines(NumberRevitProjectLines)
                    .GUIDS.RevitGUID = familyInstance.UniqueId
                    .ID = familyInstance.Id.IntegerValue
                    .Name = familyInstance.Symbol.Name
                    .GUIDS.ETABSGUID = etabsGUID
                    .OrientationAngle = orientationAngle

                    .IR = New Integer(6) {}
                    ' Slot 0 of the release array holds 100 times the arc value, for example 300
                    ' for 3, and 0 for a straight member.
                    .IR(0) = 100 * numberArcPoints
                End With

                Dim familyTypeName As String = RevitDBUtils.ImperialFamilyOrParameterName(UCASEX(familyInstance.Symbol.FamilyName))
                ' A Metal asset skips the known-family lookup, and both Metal members and
                ' recognised families take the known-types path below.
                Dim knownFamilyParameterNames As List(Of String) = If(structuralAsset = Autodesk.Revit.DB.StructuralAssetClass.Metal, Nothing, IsKnownRevitSectionFamily(familyTypeName))
                If structuralAsset = Autodesk.Revit.DB.StructuralAssetClass.Metal Or Not knownFamilyParameterNames Is Nothing Then
                    ' The first segment exports the family types as its section and auto sections;
                    ' later segments duplicate them from firstProjectLine, so every segment
                    ' carries identical section data.
                    If plineIdx = 1 Then
                        ExportKnownFamilyTypesAsSectionAndAutoSections(familyInstance.Symbol, RevitProjectLines(NumberRevitProjectLines))
                    Else
                        DuplicateSectionAndAutoSections(RevitProjectLines(firstProjectLine), RevitProjectLines(NumberRevitProjectLines))
                    End If

                Else
                    ' handle special case of different REX section shapes
                    Dim rexSectFam As REXFamilyType_ParamSection = TryCast(rexConverter.GetFamily(familyInstance, ECategoryType.StructuralFraming), REXFamilyType_ParamSection)
                    ' When the REX converter returns no parametric section, section type 0 is
                    ' passed, and IsExportableREXSectionShape decides whether that shape can be
                    ' exported.
                    Dim section As REXSectionParamDescription = If(rexSectFam IsNot Nothing, rexSectFam.Parameters, Nothing)
                    If IsExportableREXSectionShape(If(section IsNot Nothing, section.SectionType, 0)) Then
                        ExportFamilySectionParametersWithRexConverter(section, familyInstance.Symbol.FamilyName, familyInstance.Symbol.Name, frameStructuralType, RevitProjectLines(NumberRevitProjectLines))
                    Else
                        ' For any other family, a placeholder is written: no auto sections, only
                        ' slot 0, naming the family, and a section with zero parameters.
                        With RevitProjectLines(NumberRevitProjectLines)
                            ReDim .AutoSectionNames(0)
                            ReDim .AutoSections(0)
                            .NumberAutoSections = 0

                            .AutoSectionNames(0) = RevitDBUtils.ImperialFamilyOrParameterName(familyInstance.Symbol.FamilyName)
                            .Section.Name = familyInstance.Symbol.Name
                            .Section.Type = RevitDBUtils.ImperialFamilyOrParameterName(familyInstance.Symbol.FamilyName)
                            .Section.NumberParameters = 0
                            ReDim .Section.Parameters(0)
                            .Section.Parameters(0).Name = familyInstance.Symbol.FamilyName
                        End With

                    End If
                End If

                ' Set after the section branches because those branches replace or fill the
                ' Section value, which could otherwise overwrite the material index.
                RevitProjectLines(NumberRevitProjectLines).Section.MatNo = materialIdx

                Dim frameCardinalPointOffsetI As Double = 0.0, frameCardinalPointOffsetJ As Double = 0.0, frameCardinalPointOffsetYI As Double = 0.0, frameCardinalPointOffsetYJ As Double = 0.0
                ' Returns the cardinal point value and fills the four offsets ByRef; it is
                ' evaluated again for each segment.
                Dim frameCardinalPointValue As Integer = GetFrameCardinalPoint(familyInstance, frameCardinalPointOffsetI, frameCardinalPointOffsetYI, frameCardinalPointOffsetJ, frameCardinalPointOffsetYJ)

                ' Some paths leave AutoSections as Nothing, so slot 0 is created here before the
                ' cardinal point data is written into it.
                If RevitProjectLines(NumberRevitProjectLines).AutoSections Is Nothing Then
                    ReDim RevitProjectLines(NumberRevitProjectLines).AutoSections(0)
                End If

                ' Slot 0 of AutoSections holds the cardinal point data as five named parameters at
                ' indices 1 to 5; parameter index 0 is left empty.
                With RevitProjectLines(NumberRevitProjectLines).AutoSections(0)
                    .NumberParameters = 5
                    ReDim .Parameters(5)

                    .Parameters(1).Name = "Cardinal Point"
                    .Parameters(1).LValue = frameCardinalPointValue

                    .Parameters(2).Name = "Offset I"
                    .Parameters(2).DValue = frameCardinalPointOffsetI

                    .Parameters(3).Name = "Offset J"
                    .Parameters(3).DValue = frameCardinalPointOffsetJ

                    .Parameters(4).Name = "OffsetY I"
                    .Parameters(4).DValue = frameCardinalPointOffsetYI

                    .Parameters(5).Name = "OffsetY J"
                    .Parameters(5).DValue = frameCardinalPointOffsetYJ
                End With

            Next

            ' Camber and stud count are read only for members made of one segment. Val reads the
            ' leading numeric text, so a non-numeric string gives 0.
            If firstProjectLine = lastProjectLine Then
                Dim elemParam As Parameter = familyInstance.Parameter(BuiltInParameter.STRUCTURAL_CAMBER)
                If Not elemParam Is Nothing Then RevitProjectLines(firstProjectLine).CamberSize = Val(elemParam.AsString())

                elemParam = familyInstance.Parameter(BuiltInParameter.STRUCTURAL_NUMBER_OF_STUDS)
                If Not elemParam Is Nothing Then
                    RevitProjectLines(firstProjectLine).NumberOfstuds = Val(elemParam.AsString())
                End If
            End If

            ' pick up end frame releases, if applicable
            If frameStructuralType = StructuralType.Column Then
                ' Columns take bottom releases on their first segment and top releases on their
                ' last; beams and braces take start and end releases; other structural types get
                ' no releases.
                GetColumnBottomReleases(analyticalModel, RevitProjectLines(firstProjectLine).IR)
                GetColumnTopReleases(analyticalModel, RevitProjectLines(lastProjectLine).IR)
            ElseIf frameStructuralType = StructuralType.Beam Or frameStructuralType = StructuralType.Brace Then
                GetStartFrameReleases(analyticalModel, RevitProjectLines(firstProjectLine).IR)
                GetEndFrameReleases(analyticalModel, RevitProjectLines(lastProjectLine).IR)
            End If

            ' pick up start & end rigid links
            ' first try to get info from dedicated analytical line tyes
            Dim hasStartRigidLink As Boolean = False
            ' A dedicated head or tail link is used only when exactly one curve of that type
            ' exists.
            Dim startRigidLinks As IList(Of Curve) = analyticalModel.GetCurves(AnalyticalCurveType.RigidLinkHead)
            If Not startRigidLinks Is Nothing AndAlso startRigidLinks.Count = 1 Then hasStartRigidLink = ExportStartRigidLink(RevitProjectLines(firstProjectLine), startRigidLinks(0))
            Dim hasEndRigidLink As Boolean = False
            Dim endRigidLinks As IList(Of Curve) = analyticalModel.GetCurves(AnalyticalCurveType.RigidLinkTail)
            If Not endRigidLinks Is Nothing AndAlso endRigidLinks.Count = 1 Then hasEndRigidLink = ExportEndRigidLink(RevitProjectLines(lastProjectLine), endRigidLinks(0))

            ' then for 2-rebar analytical models, try to figure out which is start and which is end rigid link
            Dim rigidLinks As IList(Of Curve) = analyticalModel.GetCurves(AnalyticalCurveType.RigidLink)
            ' Fallback used when exactly two generic rigid links exist: each end not yet linked
            ' takes the link whose midpoint is nearer that end's node. For example, distances of
            ' 0.2 and 5.0 select link 0, and equal distances select link 1.
            If rigidLinks.Count = 2 Then
                Dim rigidLink0 As Curve = rigidLinks(0)
                Dim rigidLink1 As Curve = rigidLinks(1)
                If Not rigidLink0 Is Nothing AndAlso Not rigidLink1 Is Nothing Then
                    Dim center0 As XYZ = CydeRenGeom.MidPointXYZ(rigidLink0.GetEndPoint(0), rigidLink0.GetEndPoint(1))
                    Dim center1 As XYZ = CydeRenGeom.MidPointXYZ(rigidLink1.GetEndPoint(0), rigidLink1.GetEndPoint(1))

                    If Not hasStartRigidLink Then
                        Dim startDist0 As Double = center0.DistanceTo(RevitProjectLines(firstProjectLine).NodePoint1)
                        Dim startDist1 As Double = center1.DistanceTo(RevitProjectLines(firstProjectLine).NodePoint1)
                        hasStartRigidLink = ExportStartRigidLink(RevitProjectLines(firstProjectLine), If(startDist0 < startDist1, rigidLinks(0), rigidLinks(1)))
                    End If

                    If Not hasEndRigidLink Then
                        Dim endDist0 As Double = center0.DistanceTo(RevitProjectLines(lastProjectLine).NodePoint2)
                        Dim endDist1 As Double = center1.DistanceTo(RevitProjectLines(lastProjectLine).NodePoint2)
                        hasEndRigidLink = ExportEndRigidLink(RevitProjectLines(lastProjectLine), If(endDist0 < endDist1, rigidLinks(0), rigidLinks(1)))
                    End If
                End If
            End If

        Catch ex As Exception
            AddWarning(ex.Message, familyInstance.Id.IntegerValue, "export framing member")
            Return False
        End Try

        If (NumberRevitProjectLines = 1) Or (NumberRevitProjectLines Mod 5 = 0) Or (NumberRevitProjectLines = MaxRevitLines) Then
            sForm.lstActivity.Items.Item(4) = "  Total Frames Processed...(" & Trim(Str(NumberRevitProjectLines)) & "/" & Trim(Str(MaxRevitLines)) & ")"
            sForm.lstActivity.Refresh()
        End If

        Return True
    End Function

    ''' <summary>
    ''' Returns the member's polyline points, or Nothing when the model or its active curves are
    ''' missing. A single arc is tessellated and also exported through ExportOneArc, whose result
    ''' goes to arcNo. Several non-arc curves are concatenated from their tessellations. A single
    ''' line gives its two endpoints, and any other single curve is tessellated.
    ''' </summary>
    Private Function GetFamilyInstancePoints(ByVal model As AnalyticalModel, ByRef arcNo As Integer) As List(Of XYZ)

        If model Is Nothing Then Return Nothing

        Dim linearCurves As IList(Of Curve) = model.GetCurves(AnalyticalCurveType.ActiveCurves)
        If linearCurves Is Nothing OrElse linearCurves.Count = 0 Then Return Nothing

        Dim arcs As IList(Of Curve) = model.GetCurves(AnalyticalCurveType.Arc)
        ' The arc case needs exactly one curve of type Arc, and when it holds it takes precedence
        ' over however many active curves exist.
        Dim isArcCase As Boolean = (Not arcs Is Nothing AndAlso arcs.Count = 1 AndAlso TypeOf (arcs(0)) Is Arc)

        Dim plinePoints As List(Of XYZ)
        If linearCurves.Count > 1 And Not isArcCase Then
            plinePoints = New List(Of XYZ)
            For Each crv As Curve In linearCurves
                plinePoints.AddRange(crv.Tessellate())
            Next

        Else
            Dim firstCurve As Curve = linearCurves(0)
            ' A straight line gives exactly two points, so the caller writes one project line for
            ' it.
            If TypeOf (firstCurve) Is Line And Not isArcCase Then
                Dim analyticalModelPointS As XYZ = firstCurve.GetEndPoint(0)
                Dim analyticalModelPointE As XYZ = firstCurve.GetEndPoint(1)
                plinePoints = New List(Of XYZ) From {analyticalModelPointS, analyticalModelPointE}

            ElseIf isArcCase Then
                plinePoints = New List(Of XYZ)(arcs(0).Tessellate())
                Dim arcObject As Arc = TryCast(arcs(0), Arc)
                arcNo = ExportOneArc(arcObject)

            Else
                plinePoints = New List(Of XYZ)(firstCurve.Tessellate())
            End If
        End If

        Return plinePoints
    End Function

    ''' <summary>
    ''' Builds a comma-separated GUID string from extensible storage. The newer schema is checked
    ''' first; if its entity is absent, the older schema is tried. For example, a stored list of "a"
    ''' and "b" gives "a,b".
    ''' </summary>
    Private Function RetrieveFrameMemberETABSGuids(ByVal f As FamilyInstance) As String

        If f Is Nothing Then Return ""

        Dim guidStringList As IList(Of String) = Nothing
        Try
            ' pick up ETABS guids
            Dim guidSchema As Schema = RevitDBUtils.GetCydeRen2018GuidSchema(False)
            Dim guidEntity As Entity = If(guidSchema IsNot Nothing, f.GetEntity(guidSchema), Nothing)

            ' here we check the current SChema first, and if that is not found, then the old one..
            If guidEntity IsNot Nothing AndAlso guidEntity.Schema IsNot Nothing Then
                Dim revitUniqueId As String = guidEntity.Get(Of String)(guidSchema.GetField("RevitUniqueId"))
                ' An entity whose stored unique id differs from this element's id is ignored and
                ' yields an empty string, without trying the old schema or the parameter.
                If f.UniqueId = revitUniqueId Then
                    guidStringList = guidEntity.Get(Of IList(Of String))(guidSchema.GetField("ETABSGuids"))
                Else
                    Return ""
                End If
            Else
                ' check the old schema
                Dim guidOldSchema As Schema = RevitDBUtils.GetCydeRen2013GuidSchema()
                Dim guidOldEntity As Entity = If(guidOldSchema IsNot Nothing, f.GetEntity(guidOldSchema), Nothing)
                If guidOldEntity IsNot Nothing AndAlso guidOldEntity.Schema IsNot Nothing Then
                    guidStringList = guidOldEntity.Get(Of IList(Of String))(guidOldSchema.GetField("ETABSGuids"))
                End If
            End If

            ' When neither schema gives a list, or any lookup throws, the result comes from the
            ' parameter-based RetrieveETABSGUID instead.
            If Not guidStringList Is Nothing Then
                Dim ETABSGuids As New System.Text.StringBuilder()
                Dim count As Integer = 0
                For Each guidText As String In guidStringList
                    If count > 0 Then ETABSGuids.Append(","c)
                    ETABSGuids.Append(guidText)
                    count += 1
                Next
                Return ETABSGuids.ToString()

            Else
                ' check for old style parameter
                Return RetrieveETABSGUID(f, False)
            End If

        Catch ex As Exception
            Return RetrieveETABSGUID(f, False)
        End Try

    End Function

    ''' <summary>
    ''' Set x1, y1, z1 and x2, y2, z2 based on the analytical model lines
    ''' </summary>
    Private Sub SetRvtLineEndPoints(ByRef rline As RvtV.rvtLines, ByVal pt1 As XYZ, ByVal pt2 As XYZ, ByVal isStart As Boolean, ByVal isEnd As Boolean)

        rline.x1 = pt1.X
        rline.y1 = pt1.Y
        rline.z1 = pt1.Z

        rline.x2 = pt2.X
        rline.NodeY2 = pt2.Y
        rline.z2 = pt2.Z
    End Sub


    ''' <summary>
    ''' Gets the rotation angle  using location (most cases) or 
    ''' STRUCTURAL_BEND_DIR_ANGLE for SOG, SFG and Wall Sweep tools
    ''' </summary>
    Private Function GetFramingMemberRotation(ByVal famInstance As FamilyInstance) As Double
        ' Fallback order: point rotation, then the bend direction parameter, then a parameter
        ' looked up by name, then the structural rotation angle, and finally 0.0. Parameter values
        ' are read with AsDouble in Revit internal units.
        Dim location As LocationPoint = TryCast(famInstance.Location, LocationPoint)

        If Not location Is Nothing Then
            Return location.Rotation
        Else
            'location as curve, path of wall sweep
            Dim param As Parameter = famInstance.Parameter(BuiltInParameter.STRUCTURAL_BEND_DIR_ANGLE)

            If Not param Is Nothing Then
                Return param.AsDouble()
            Else
                ' check for specific parameter definitions in project library
                ' (applies for custom modifications to basic family)

                Dim bendDirParName As String = strAngle
                ' In a Simplified Chinese session, the parameter name is taken from the resource
                ' string rather than from strAngle.
                If CurrentRevitLanguage = LanguageType.Chinese_Simplified Then
                    bendDirParName = My.Resources.Resources.strAngle
                End If
                param = famInstance.LookupParameter(bendDirParName)

                If Not param Is Nothing Then
                    Return param.AsDouble()

                Else
                    ' look for the rotation angle parameter
                    param = famInstance.Parameter(BuiltInParameter.STRUCTURAL_ROTATION_ANGLE)
                    Return If(param IsNot Nothing, param.AsDouble(), 0.0)
                End If
            End If
        End If
    End Function


End Module
