' Counts the entities in a set of Revit element ids by kind, exports single load cases into the
' shared load-case table, and maps load nature names to integer categories. FindNumberOfEntities
' walks the ids once, filling its ByRef counters and calling CountStructuralMemberExportLines to
' count the line segments each enabled column, beam or brace contributes. ExportOneLoadCase
' appends to RevitProjectLoadCases using NumberRevitProjectLoadCases as the slot index, and uses
' ConvertLoadNatureNameToInteger to set the category. Both report progress through rows of
' sForm.lstActivity.
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.DB.Structure


Partial Module modExport

    ''' <summary>
    ''' Every counter is reset to zero before counting, so the caller's values are overwritten
    ''' rather than added to.
    ''' </summary>
    Friend Sub FindNumberOfEntities(ByVal elements As ICollection(Of ElementId),
                                    ByRef NoLevels As Integer,
                                    ByRef NoGrids As Integer,
                                    ByRef NoWalls As Integer,
                                    ByRef NoFloors As Integer,
                                    ByRef NoOpenings As Integer,
                                    ByRef NoLines As Integer,
                                    ByRef NoColumns As Integer,
                                    ByRef NoBeams As Integer,
                                    ByRef NoBraces As Integer,
                                    ByRef NoFootings As Integer,
                                    ByRef NoLoadCases As Integer,
                                    ByRef NoLoadCombos As Integer,
                                    ByRef NoPointLoads As Integer,
                                    ByRef NoLineLoads As Integer,
                                    ByRef NoAreaLoads As Integer,
                                    ByRef NoMaterials As Integer)

        NoLevels = 0 : NoWalls = 0 : NoGrids = 0 : NoFloors = 0 : NoOpenings = 0
        NoLines = 0 : NoColumns = 0 : NoBeams = 0 : NoBraces = 0 : NoFootings = 0
        NoLoadCases = 0 : NoLoadCombos = 0 : NoPointLoads = 0 : NoLineLoads = 0
        NoAreaLoads = 0 : NoMaterials = 0 : NoFootings = 0

        Dim modelObjectCount As Integer
        Dim model As AnalyticalModel
        Dim doc As Document = pApplication.ActiveUIDocument.Document
        ' One Try wraps the whole loop, so the first exception stops counting, shows its message,
        ' and leaves the counters holding whatever was reached by then.
        Try
            For Each theId As ElementId In elements
                Dim elem As Element = doc.GetElement(theId)
                modelObjectCount += 1
                ' The progress row is refreshed on the first element and on every 25th after it
                ' (1, 25, 50, …), so large selections do not repaint the list for every element.
                If modelObjectCount = 1 Or (modelObjectCount Mod 25) = 0 Then
                    If Not sForm Is Nothing Then
                        sForm.lstActivity.Items(1) = "Counting entities..." & Trim(Str(modelObjectCount))
                        sForm.lstActivity.Refresh()
                    End If
                End If

                ' Each element lands in at most one counter because the tests form a single ElseIf
                ' chain; element types not listed are skipped.
                If TypeOf elem Is Level Then
                    NoLevels += 1

                ElseIf TypeOf elem Is Wall Then
                    ' Walls and floors count only when they have an analytical model and it is
                    ' enabled.
                    model = CType(elem, Wall).GetAnalyticalModel()
                    If Not model Is Nothing Then
                        If model.IsEnabled() Then NoWalls += 1
                    End If

                ElseIf TypeOf elem Is Grid Then
                    NoGrids += 1

                ElseIf TypeOf elem Is Floor Then
                    model = CType(elem, Floor).GetAnalyticalModel()
                    If Not model Is Nothing Then
                        If model.IsEnabled() Then NoFloors += 1
                    End If

                ElseIf TypeOf elem Is Opening Then
                    NoOpenings += 1

                ElseIf TypeOf elem Is FamilyInstance Then
                    Dim famInst As FamilyInstance = CType(elem, FamilyInstance)
                    model = famInst.GetAnalyticalModel()
                    If Not model Is Nothing Then
                        If model.IsEnabled() Then
                            ' Only columns, beams and braces add analytical line segments to
                            ' NoLines. Footings are counted but add no lines, and other structural
                            ' types are not counted at all.
                            Dim sType As StructuralType = famInst.StructuralType
                            Select Case sType
                                Case StructuralType.Column
                                    NoColumns += 1
                                    NoLines += CountStructuralMemberExportLines(model)
                                Case StructuralType.Beam
                                    NoBeams += 1
                                    NoLines += CountStructuralMemberExportLines(model)
                                Case StructuralType.Brace
                                    NoBraces += 1
                                    NoLines += CountStructuralMemberExportLines(model)
                                Case StructuralType.Footing
                                    NoFootings += 1
                            End Select

                        End If
                    End If
                ElseIf TypeOf elem Is LoadCase Then
                    NoLoadCases += 1

                ElseIf TypeOf elem Is LoadCombination Then
                    NoLoadCombos += 1

                ElseIf TypeOf elem Is PointLoad Then
                    NoPointLoads += 1

                ElseIf TypeOf elem Is LineLoad Then
                    NoLineLoads += 1

                ElseIf TypeOf elem Is AreaLoad Then
                    NoAreaLoads += 1

                ElseIf TypeOf elem Is Material Then
                    NoMaterials += 1
                    Dim pMaterial As Material = CType(elem, Material)

                End If
            Next
        Catch ex As Exception

            MsgBox(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Returns how many straight segments a member's analytical geometry gives. Each curve counts
    ''' as its tessellated point count minus one, for example 5 points give 4 segments.
    ''' </summary>
    Private Function CountStructuralMemberExportLines(model As AnalyticalModel) As Integer
        Dim modelcurves As IList(Of Curve) = model.GetCurves(AnalyticalCurveType.ActiveCurves)
        Dim addCurves As IList(Of Curve) = model.GetCurves(AnalyticalCurveType.ActiveAdditionalCurves)
        ' The member counts as parametric only when there is exactly one active additional curve
        ' and that curve is an Arc. In that case the arc is what gets tessellated.
        Dim bIsParamatric As Boolean = (Not addCurves Is Nothing) AndAlso (addCurves.Count = 1) AndAlso (TypeOf addCurves(0) Is Arc)
        Dim iCount As Integer

        ' A member with no active curves gives 0, even if it has a parametric arc among its
        ' additional curves.
        If modelcurves Is Nothing OrElse modelcurves.Count = 0 Then Return 0

        iCount = 0
        ' With several active curves and no parametric arc, the segments of every curve are
        ' summed. For example, curves tessellating to 2, 2 and 5 points give 1 + 1 + 4 = 6.
        If modelcurves.Count > 1 And (bIsParamatric = False) Then
            For Each theCurve As Curve In modelcurves
                Dim nodes As IList(Of XYZ) = New List(Of XYZ)(theCurve.Tessellate())
                iCount = iCount + (nodes.Count - 1)
            Next
        Else
            Dim firstCurve As Curve = modelcurves(0)
            ' A single straight Line counts as one segment without tessellating it.
            If (TypeOf firstCurve Is Line) And (bIsParamatric = False) Then
                iCount = iCount + 1
            ElseIf bIsParamatric Then
                Dim nodes As IList(Of XYZ) = New List(Of XYZ)(addCurves(0).Tessellate())
                iCount = iCount + (nodes.Count - 1)
            Else
                Dim nodes As IList(Of XYZ) = New List(Of XYZ)(firstCurve.Tessellate())
                iCount = iCount + (nodes.Count - 1)
            End If
        End If
        CountStructuralMemberExportLines = iCount
    End Function

    ''' <summary>
    ''' Returns False without touching the counter or the table when given Nothing, and also when
    ''' filling the slot throws.
    ''' </summary>
    Private Function ExportOneLoadCase(ByVal LoadCase As Autodesk.Revit.DB.Structure.LoadCase) As Boolean
        If LoadCase Is Nothing Then Return False

        XMLMainElementAdd("LoadCase", "9", 0, Nothing, Nothing)
        ' This runs before the Try. A case that fails afterwards has the count taken back in the
        ' Catch, so its partly filled slot is not counted and is reused by the next case.
        NumberRevitProjectLoadCases += 1
        Dim loadNatureId As ElementId = Nothing
        Dim loadSubCategory As ElementId = Nothing
        Try

            loadNatureId = LoadCase.NatureId
            ' The counter was just incremented, so the first exported case fills slot 1, the
            ' second slot 2, and so on.
            With RevitProjectLoadCases(NumberRevitProjectLoadCases)
                .GUIDS.RevitGUID = LoadCase.UniqueId
                .ID = LoadCase.Id.IntegerValue
                .Name = LoadCase.Name
                loadSubCategory = LoadCase.SubcategoryId

                ' The category comes from the case's load nature name when the nature id is valid
                ' and resolves to a LoadNature element.
                If loadNatureId <> ElementId.InvalidElementId Then
                    Dim nature As LoadNature = TryCast(pApplication.ActiveUIDocument.Document.GetElement(loadNatureId), LoadNature)
                    If Not nature Is Nothing Then
                        .Category = ConvertLoadNatureNameToInteger(nature.Name)
                    End If
                End If
                ' A category of 0 means no nature was resolved or its name had no match in
                ' ConvertLoadNatureNameToInteger. In that case the subcategory id's integer value
                ' is used instead, when that id is valid.
                If .Category = 0 Then
                    If loadSubCategory <> ElementId.InvalidElementId Then
                        .Category = loadSubCategory.IntegerValue
                    End If
                End If

            End With
        Catch ex As Exception
            ' The warning carries the failing case's element id, so the skipped case can be
            ' traced.
            AddWarning(ex.Message, LoadCase.Id.IntegerValue, "update load case")
            NumberRevitProjectLoadCases -= 1
            Return False
        End Try
        ' The progress row shows cases processed so far against MaxRevitLoadCases. It is only
        ' updated for cases that were stored successfully.
        sForm.lstActivity.Items(8) = "  Total Loads Cases Processed...(" & Trim(Str(NumberRevitProjectLoadCases)) & "/" & Trim(Str(MaxRevitLoadCases)) & ")"
        sForm.lstActivity.Refresh()

        Return True
    End Function

    ''' <summary>
    ''' Maps a load nature name to an integer category by exact match after UCASEX. Some names map
    ''' to large negative values, some to small positive ones and some to small negative ones.
    ''' </summary>
    Public Function ConvertLoadNatureNameToInteger(ByVal loadNatureName As String) As Integer
        Select Case UCASEX(loadNatureName)
            Case "DEAD"
                Return -2005211
            Case "SUPER DEAD"
                Return 2
            Case "LIVE"
                Return -2005212
            Case "REDUCIBLE LIVE"
                Return 4
            Case "QUAKE"
                Return -2005218
            Case "WIND"
                Return -2005213
            Case "SNOW"
                Return -2005214
            Case "OTHER"
                Return -2005216
            Case "VEHICLE LIVE"
                Return 9
            Case "TEMPERATURE"
                Return -2005217
            Case "ROOF LIVE"
                Return -2005215
            Case "NOTIONAL"
                Return 12
            Case "PATTERN LIVE"
                Return 13
            Case "WAVE"
                Return 14
            Case "BRAKING"
                Return 15
            Case "CENTRIFUGAL"
                Return 16
            Case "FRICTION"
                Return 17
            Case "ICE"
                Return 18
            Case "WIND - LIVE LOAD"
                Return 19
            Case "HOR EARTH PR"
                Return 20
            Case "VER EARTH PR"
                Return 21
            Case "EARTH SURCH"
                Return 22
            Case "DOWNDRAG"
                Return 23
            Case "VEHICLE COLLISION"
                Return 24
            Case "VESSEL COLLISION"
                Return 25
            Case "TEMP GRAD"
                Return 26
            Case "SETTLEMENT"
                Return 27
            Case "SHRINKAGE"
                Return 28
            Case "CREEP"
                Return 29
            Case "WATER PR"
                Return 30
            Case "LL SURCHR"
                Return 31
            Case "LOCKED IN"
                Return 32
            Case "PEDESTRIAN LL"
                Return 33
            Case "PRESTRESS"
                Return 34
            Case "HYPERSTATIC"
                Return 35
            Case "BOUYANCY"
                Return 36
            Case "STREAM FLOW"
                Return 37
            Case "IMPACT"
                Return 38
            Case "CONSTRUCTION"
                Return 39
            Case "WEARING SURFACE"
                Return 40
            Case "WATER DL"
                Return 41
            Case "DEAD MANUFACTURE"
                Return 42
            Case "HYDROSTATIC"
                Return 43
            Case "PASSIVE EARTH PR"
                Return 44
            Case "ACTIVE EARTH PR"
                Return 45
            Case "PEDESTRIAN LL REDUCED"
                Return 46
            Case "SNOW HIGHALTITUDE"
                Return 47
            Case "EURO LOADMODEL1 CHARACTER"
                Return 48
            Case "EURO LOADMODEL1 FREQUENT"
                Return 49
            Case "EURO LOADMODEL2"
                Return 50
            Case "EURO LOADMODEL3"
                Return 51
            Case "EURO LOADMODEL4"
                Return 52
            Case "SEASTATE"
                Return 53
            Case "PERMIT VEH LIVE"
                Return 54
            Case "VEHICLE FATIGUE"
                Return 55
            Case "PERMIT VEH FATIGUE"
                Return 56
            Case "VEHICLE DEFLECTION"
                Return 57
            Case "HYPERSTATIC LOAD"
                Return -34
            Case "PRESTRESS-TRANSFER"
                Return -35
            Case "PATTERN LIVE - AUTO"
                Return -36
            Case "SEISMIC (DRIFT)"
                Return -37
            Case "SEISMIC VERTICAL"
                Return -50
            ' Any name not listed gives 0. ExportOneLoadCase treats that 0 as "no category yet"
            ' and falls back to the subcategory id.
            Case Else
                Return 0
        End Select

    End Function

End Module
