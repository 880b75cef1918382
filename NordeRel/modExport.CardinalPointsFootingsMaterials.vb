' Reads Revit structural elements and materials into this module's shared arrays and records.
' GetFrameCardinalPoint turns a frame's justification parameters into a 1 to 9 cardinal point and
' hands the geometry offsets back through ByRef arguments. The section helpers match family-symbol
' parameters by their upper-cased, ImperialFamilyOrParameterName-normalized names.
' ExportOneFootingModel appends footings to the 1-based RevitProjectFootings array. Material
' export prefers the material's structural asset and otherwise falls back to single parameters,
' read through SetDoubleFromParameter and SetIntegerFromParameter. ConvertForceUnitsToKipAndFt
' rescales loads already stored in the load arrays, so a second call would divide them again.
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.DB.Structure

Partial Module modExport

    ''' <summary>
    ''' Returns 1 to 9 in a 3x3 grid: rows 7-9 top, 4-6 middle, 1-3 bottom, and in each row left,
    ''' center, right. Returns 0 when a justification value falls outside 0 to 3. The four offsets
    ''' are ByRef outputs, and each keeps the caller's value when its parameter is absent.
    ''' </summary>
    Private Function GetFrameCardinalPoint(fam As FamilyInstance, ByRef startGeometryOffsetZ As Double, ByRef startGeometryOffsetY As Double, ByRef endGeometryOffsetZ As Double, ByRef endGeometryOffsetY As Double) As Integer
        Dim structtype As StructuralType = fam.StructuralType
        Dim par As Parameter
        ' True selects the beam END0/END1 parameter set. False selects the column justification
        ' and location-offset set, which is used only when the connection parameter reads exactly
        ' 1.
        Dim connectionWithOffsetParameters As Boolean = True
        par = fam.Parameter(BuiltInParameter.STRUCTURAL_CONNECTION_USE_TYPE_DEFINITION)
        If Not par Is Nothing Then
            If par.AsInteger = 1 Then
                connectionWithOffsetParameters = False
            End If
        End If
        ' default frame reference is centroid
        Dim zJust As Integer = If(structtype = StructuralType.Column, 1, 0)
        Dim yJust As Integer = 1
        ' The same variable par is reused for each lookup, so every read is guarded by its own
        ' null check.
        par = fam.Parameter(If(connectionWithOffsetParameters, BuiltInParameter.STRUCTURAL_BEAM_END0_JUSTIFY, BuiltInParameter.STRUCTURAL_COLUMN_JUSTIFICATION_NZ))
        If Not par Is Nothing Then
            zJust = par.AsInteger
        End If
        par = fam.Parameter(If(connectionWithOffsetParameters, BuiltInParameter.STRUCTURAL_BEAM_END0_ELEVATION, BuiltInParameter.STRUCTURAL_COLUMN_LOCATION_OFFSET_Y))
        If Not par Is Nothing Then
            startGeometryOffsetZ = par.AsDouble
        End If
        par = fam.Parameter(If(connectionWithOffsetParameters, BuiltInParameter.STRUCTURAL_BEAM_END0_PERPENDICULAR_OFFSET, BuiltInParameter.STRUCTURAL_COLUMN_LOCATION_OFFSET_X))
        If Not par Is Nothing Then
            startGeometryOffsetY = par.AsDouble
        End If
        ' The end offsets copy the start offsets. Separate END1 values are read only in the
        ' beam-style branch below.
        endGeometryOffsetZ = startGeometryOffsetZ
        endGeometryOffsetY = startGeometryOffsetY
        ' Only the beam-style parameter set has separate end values. On the column path, both ends
        ' share the start offsets.
        If connectionWithOffsetParameters Then
            par = fam.Parameter(BuiltInParameter.STRUCTURAL_BEAM_END1_ELEVATION)
            If Not par Is Nothing Then
                endGeometryOffsetZ = par.AsDouble
            End If
            par = fam.Parameter(BuiltInParameter.STRUCTURAL_BEAM_END1_PERPENDICULAR_OFFSET)
            If Not par Is Nothing Then
                endGeometryOffsetY = par.AsDouble
            End If
        End If
        ' This resets the horizontal justification to the center default before the second lookup.
        ' A missing parameter therefore gives a center column (yJust 1), whatever value was set
        ' earlier.
        yJust = 1
        par = fam.Parameter(If(connectionWithOffsetParameters, BuiltInParameter.STRUCTURAL_BEAM_END0_PERPENDICULAR_JUSTIFY, BuiltInParameter.STRUCTURAL_COLUMN_JUSTIFY_NY))
        If Not par Is Nothing Then
            yJust = par.AsInteger
        End If
        Dim cardinalPoint As Integer = 0
        ' Values 1 and 2 are both treated as the middle row or center column. For example, zJust 3
        ' with yJust 0 gives 1 (bottom left), and zJust 2 with yJust 2 gives 5.
        Select Case zJust
            Case 0
                Select Case yJust
                    Case 0
                        cardinalPoint = 7 ' top left
                    Case 1, 2
                        cardinalPoint = 8 ' top center
                    Case 3
                        cardinalPoint = 9 ' top right
                End Select
            Case 1, 2
                Select Case yJust
                    Case 0
                        cardinalPoint = 4 ' middle left
                    Case 1, 2
                        cardinalPoint = 5 ' middle center
                    Case 3
                        cardinalPoint = 6 ' middle right
                End Select
            Case 3
                Select Case yJust
                    Case 0
                        cardinalPoint = 1 ' bottom left
                    Case 1, 2
                        cardinalPoint = 2 ' bottom center
                    Case 3
                        cardinalPoint = 3 ' bottom right
                End Select
        End Select
        Return cardinalPoint
    End Function

''' <summary>
''' Fills Section.Parameters as a 1-based array: slot i+1 holds parameterNames(i). Each slot's
''' DValue comes from the family-symbol parameter whose normalized name matches. If parameterNames
''' is Nothing, Section is left unchanged.
''' </summary>
Private Sub ExportOneSectionParameters(ByRef Section As modVer3.rvtSection, parameterNames As List(Of String), famSym As FamilySymbol)
        Dim i As Integer
        If Not parameterNames Is Nothing Then
            Section.NumberParameters = parameterNames.Count
            ' ReDim to NumberParameters creates slots 0 to N. Slot 0 stays unused because of the
            ' 1-based indexing below.
            ReDim Section.Parameters(Section.NumberParameters)
            For i = 0 To parameterNames.Count - 1
                Section.Parameters(i + 1).Name = parameterNames(i)
            Next i
            For Each p As Parameter In famSym.Parameters
                ' Names are upper-cased and then passed through ImperialFamilyOrParameterName, so
                ' the entries in parameterNames must already be in that same normalized form to
                ' match.
                Dim paramName As String = RevitDBUtils.ImperialFamilyOrParameterName(UCase(p.Definition.Name))
                ' IndexOf returns the first match, so a name listed twice fills only its first
                ' slot. Listed names with no matching symbol parameter keep the DValue of a fresh
                ' array element.
                Dim index As Integer = parameterNames.IndexOf(paramName)
                If index > -1 Then
                    Section.Parameters(index + 1).DValue = p.AsDouble
                End If
            Next p
        End If

    End Sub

    ''' <summary>
    ''' First receives the width-like parameter and Second the depth-like parameter. When several
    ''' parameters map to the same field, the one met last in the enumeration wins.
    ''' </summary>
    Friend Function GetSectionFamilySymbolDimensions(famSym As FamilySymbol) As modImportNew.PairDoubles
        Dim returnPair As modImportNew.PairDoubles
        Dim familyName As String = UCASEX(RevitDBUtils.ImperialFamilyOrParameterName(famSym.Family.Name))
        ' For these four round families, one diameter-like value fills both fields. Whichever of
        ' width or depth is read last sets both of them.
        Dim circularSection As Boolean = (familyName = "ROUND BAR" OrElse familyName = "CONCRETE-ROUND-COLUMN" _
                                          OrElse familyName = "PIPE-COLUMN" OrElse familyName = "HSS-ROUND STRUCTURAL TUBING")
        For Each par As Parameter In famSym.Parameters
            Dim paramName As String = RevitDBUtils.ImperialFamilyOrParameterName(UCase(par.Definition.Name))
            Select Case paramName
                Case "B", "BF", "WIDTH"
                    returnPair.First = par.AsDouble
                    If circularSection Then
                        returnPair.Second = returnPair.First
                    End If
                Case "OD", "D", "H", "HEIGHT", "DEPTH"
                    returnPair.Second = par.AsDouble
                    If circularSection Then
                        returnPair.First = returnPair.Second
                    End If
            End Select
        Next par
        ' If no parameter name matched, both fields keep the values returnPair held when it was
        ' declared.
        Return returnPair
    End Function

    ''' <summary>
    ''' Returns False for Nothing, for a non-footing, for a footing without an enabled analytical
    ''' model, and when filling the record throws. Otherwise it appends one record to
    ''' RevitProjectFootings and returns True.
    ''' </summary>
    Private Function ExportOneFootingModel(familyInstance As Autodesk.Revit.DB.FamilyInstance) As Boolean
        Dim nodeFloor As Autodesk.Revit.DB.Structure.AnalyticalModel
        Dim famSym As Autodesk.Revit.DB.FamilySymbol
        Dim par As Parameter
        Dim PointWidth As Double, PointDepth As Double, PointLength As Double
        If familyInstance Is Nothing Then
            Return False
        End If
        If familyInstance.StructuralType <> StructuralType.Footing Then
            Return False
        End If
        ' The XML element is added before the analytical-model check. A footing rejected at the
        ' next step has therefore already been added here.
        XMLMainElementAdd("Footing", "6", 0, Nothing, Nothing)
        nodeFloor = familyInstance.GetAnalyticalModel()
        If nodeFloor Is Nothing OrElse Not nodeFloor.IsEnabled() Then
            Return False
        End If
        famSym = familyInstance.Symbol
        ' Symbol parameters that don't match keep width, length and depth at 0. If both THICKNESS
        ' and DEPTH exist, the one enumerated later sets PointDepth.
        For Each par In famSym.Parameters
            Select Case RevitDBUtils.ImperialFamilyOrParameterName(UCase(par.Definition.Name))
                Case "WIDTH"
                    PointWidth = par.AsDouble()
                Case "LENGTH"
                    PointLength = par.AsDouble()
                Case "THICKNESS", "DEPTH"
                    PointDepth = par.AsDouble()
            End Select
        Next par
        ' The count and array grow before the entry is filled. An exception in the Try takes the
        ' count back, so the partly filled slot is not counted.
        NumberRevitProjectFootings += 1
        ' ReDim Preserve to the new count keeps the 1-based layout, in which slot 0 is unused and
        ' the new record sits at index NumberRevitProjectFootings.
        ReDim Preserve RevitProjectFootings(NumberRevitProjectFootings)
        Try
            With RevitProjectFootings(NumberRevitProjectFootings)
                .GUIDS.RevitGUID = familyInstance.UniqueId
                .ID = familyInstance.Id.IntegerValue
                .Name = familyInstance.Name
                .NumberPoints = 1
                ' A footing is stored as a single point. The coordinate arrays are sized 0..1 and
                ' only index 1 is used, taken from the analytical model's point.
                ReDim .X(.NumberPoints)
                ReDim .y(.NumberPoints)
                ReDim .z(.NumberPoints)
                .X(1) = nodeFloor.GetPoint().X
                .y(1) = nodeFloor.GetPoint().Y
                .z(1) = nodeFloor.GetPoint().Z
                .Width = PointWidth
                .Depth = PointDepth
                .Length = PointLength
                ' The activity line is refreshed for the first footing, for every fifth footing
                ' (5, 10, 15, ...), and from MaxRevitFootings on. This keeps redraws rare on large
                ' models.
                If NumberRevitProjectFootings = 1 Or NumberRevitProjectFootings Mod 5 = 0 Or NumberRevitProjectFootings >= MaxRevitFootings Then
                    sForm.lstActivity.Items(7) = "  Total Footings Processed..." & "(" & Trim(Str(NumberRevitProjectFootings)) & "/" & Trim(Str(MaxRevitFootings)) & ")"
                    sForm.lstActivity.Refresh()
                End If
            End With
        Catch ex As Exception
            ' The warning records the element id, so the failed footing can be found after export
            ' while the loop over other footings goes on.
            AddWarning(ex.Message, familyInstance.Id.IntegerValue, " export footing")
            NumberRevitProjectFootings -= 1
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Divides every stored force and moment component by 3.28084, then by 4.44822162, then by
    ''' 1000. That is one overall factor of about 14593.9, so a stored 14593.9 becomes about 1.0.
    ''' Moments and line and area loads get the same factor. The loops run from 1 to each count,
    ''' matching the 1-based load arrays.
    ''' </summary>
    Friend Sub ConvertForceUnitsToKipAndFt()
        Dim i As Integer
        For i = 1 To NumberRevitProjectPointLoads
            With RevitProjectPointLoads(i)
                .Fx = .Fx / 3.28084 / 4.44822162 / 1000
                .Fy = .Fy / 3.28084 / 4.44822162 / 1000
                .Fz = .Fz / 3.28084 / 4.44822162 / 1000
                .MomentX = .MomentX / 3.28084 / 4.44822162 / 1000
                .MomentY = .MomentY / 3.28084 / 4.44822162 / 1000
                .MomentZ = .MomentZ / 3.28084 / 4.44822162 / 1000
            End With
        Next i
        For i = 1 To NumberRevitProjectLineLoads
            With RevitProjectLineLoads(i)
                .StartForceX = .StartForceX / 3.28084 / 4.44822162 / 1000
                .StartForceY = .StartForceY / 3.28084 / 4.44822162 / 1000
                .StartForceZ = .StartForceZ / 3.28084 / 4.44822162 / 1000
                .StartMomentX = .StartMomentX / 3.28084 / 4.44822162 / 1000
                .StartMomentY = .StartMomentY / 3.28084 / 4.44822162 / 1000
                .StartMomentZ = .StartMomentZ / 3.28084 / 4.44822162 / 1000
                .EndForceX = .EndForceX / 3.28084 / 4.44822162 / 1000
                .EndForceY = .EndForceY / 3.28084 / 4.44822162 / 1000
                .EndForceZ = .EndForceZ / 3.28084 / 4.44822162 / 1000
                .EndMomentX = .EndMomentX / 3.28084 / 4.44822162 / 1000
                .EndMomentY = .EndMomentY / 3.28084 / 4.44822162 / 1000
                .EndMomentZ = .EndMomentZ / 3.28084 / 4.44822162 / 1000
            End With
        Next i
        For i = 1 To NumberRevitProjectAreaLoads
            With RevitProjectAreaLoads(i)
                .LoadX = .LoadX / 3.28084 / 4.44822162 / 1000
                .LoadY = .LoadY / 3.28084 / 4.44822162 / 1000
                .LoadZ = .LoadZ / 3.28084 / 4.44822162 / 1000
            End With
        Next i
    End Sub

    ''' <summary>
    ''' materialType is reset to 0 before any lookup. A caller therefore sees 0 whenever no
    ''' structural asset is found, and gets the asset's class only on success.
    ''' </summary>
    Private Function RetrieveMaterialStructuralAsset(inMaterial As Autodesk.Revit.DB.Material, ByRef materialType As StructuralAssetClass) As StructuralAsset
        materialType = 0
        Dim propertyElement As PropertySetElement = RetrieveMaterialPropertySetElement(inMaterial)
        If propertyElement Is Nothing Then
            Return Nothing
        End If
        Dim structuralAsset As StructuralAsset = propertyElement.GetStructuralAsset
        If structuralAsset Is Nothing Then
            Return Nothing
        End If
        materialType = structuralAsset.StructuralAssetClass
        Return structuralAsset
    End Function

    ''' <summary>
    ''' The material's StructuralAssetId is resolved in the active UI document. TryCast yields
    ''' Nothing when that element is not a PropertySetElement.
    ''' </summary>
    Friend Function RetrieveMaterialPropertySetElement(inMaterial As Material) As PropertySetElement
        Dim id As Integer = inMaterial.StructuralAssetId.IntegerValue
        Return TryCast(pApplication.ActiveUIDocument.Document.GetElement(inMaterial.StructuralAssetId), PropertySetElement)
    End Function

    ''' <summary>
    ''' Fills outMaterial from the material's structural asset, or from its parameters when there is
    ''' no asset. If the id does not resolve to a Material, outMaterial and materialType are left
    ''' unchanged.
    ''' </summary>
    Private Sub ExportOneMaterialFromRevitMaterial(inMaterialId As ElementId, ByRef outMaterial As modVer3.rvtMaterials, ByRef materialType As StructuralAssetClass)
        Dim material As Material = TryCast(pApplication.ActiveUIDocument.Document.GetElement(inMaterialId), Autodesk.Revit.DB.Material)
        If material Is Nothing Then
            Return
        End If
        Dim structuralAsset As StructuralAsset = RetrieveMaterialStructuralAsset(material, materialType)
        If structuralAsset Is Nothing Then
            ' In the fallback, materialType arrives as 0 from RetrieveMaterialStructuralAsset. The
            ' parameter path may then override it from the material-type parameter.
            ExportOneMaterialFromRevitMaterialParameters(material, outMaterial, materialType)
            Return
        End If
        ' Initialize runs before the fields are assigned, so any property this path does not set
        ' keeps the value Initialize gives it.
        outMaterial.Initialize()
        outMaterial.ID = material.Id.IntegerValue
        outMaterial.GUIDS.RevitGUID = material.UniqueId
        outMaterial.MaterialName = material.Name
        ' Concrete maps to 1, Metal to 2, and every other asset class to 0.
        Select Case materialType
            Case StructuralAssetClass.Concrete
                outMaterial.MaterialType = 1
            Case StructuralAssetClass.Metal
                outMaterial.MaterialType = 2
            Case Else
                outMaterial.MaterialType = 0
        End Select
        outMaterial.Behaviour = CInt(structuralAsset.Behavior)
        ' Moduli and stresses are scaled by 0.334554; for example, 1000 becomes 334.554. Each axis
        ' is copied separately, so orthotropic values stay distinct.
        outMaterial.YoungsModulus(1) = structuralAsset.YoungModulus.X * 0.334554
        outMaterial.YoungsModulus(2) = structuralAsset.YoungModulus.Y * 0.334554
        outMaterial.YoungsModulus(3) = structuralAsset.YoungModulus.Z * 0.334554
        outMaterial.PoissonModulus(1) = structuralAsset.PoissonRatio.X
        outMaterial.PoissonModulus(2) = structuralAsset.PoissonRatio.Y
        outMaterial.PoissonModulus(3) = structuralAsset.PoissonRatio.Z
        outMaterial.ShearModulus(1) = structuralAsset.ShearModulus.X * 0.334554
        outMaterial.ShearModulus(2) = structuralAsset.ShearModulus.Y * 0.334554
        outMaterial.ShearModulus(3) = structuralAsset.ShearModulus.Z * 0.334554
        ' The thermal coefficient is multiplied by 5/9, so 1.8 becomes 1.0.
        outMaterial.ThermalExpCoeff(1) = structuralAsset.ThermalExpansionCoefficient.X * 5 / 9
        outMaterial.ThermalExpCoeff(2) = structuralAsset.ThermalExpansionCoefficient.Y * 5 / 9
        outMaterial.ThermalExpCoeff(3) = structuralAsset.ThermalExpansionCoefficient.Z * 5 / 9
        ' The density is multiplied by 0.010764 and then by 32.174, so 1.0 becomes about 0.3463.
        outMaterial.UnitWeight = structuralAsset.Density * 0.010764 * 32.174
        outMaterial.DampingRatio = structuralAsset.DampingRatio

        ' Concrete gets the reinforcement and compression fields. Metal and Generic both get
        ' minimum yield and tensile stress, and only Metal also gets the reduction factor and
        ' resistance strength.
        If materialType = StructuralAssetClass.Concrete Then
            outMaterial.BendingReinforcement = structuralAsset.ConcreteBendingReinforcement * 0.334554
            outMaterial.ShearReinforcement = structuralAsset.ConcreteShearReinforcement * 0.334554
            outMaterial.ConcreteCompression = structuralAsset.ConcreteCompression * 0.334554
            outMaterial.ConcreteLightWeight = CInt(structuralAsset.Lightweight)
            outMaterial.ConcreteShearStrengthReduction = structuralAsset.ConcreteShearStrengthReduction
        ElseIf materialType = StructuralAssetClass.Metal Or materialType = StructuralAssetClass.Generic Then
            outMaterial.SteelMinimumYieldStress = structuralAsset.MinimumYieldStress * 0.334554
            outMaterial.SteelMinimumTensileStrength = structuralAsset.MinimumTensileStrength * 0.334554
            If materialType = StructuralAssetClass.Metal Then
                outMaterial.SteelReductionFactor = structuralAsset.MetalReductionFactor
                outMaterial.ResistanceCalcStrength = structuralAsset.MetalResistanceCalculationStrength
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds the material record from the material's individual built-in parameters. Through the
    ''' Set helpers, each field whose parameter is missing or fails to read keeps its Initialize
    ''' value.
    ''' </summary>
    Private Sub ExportOneMaterialFromRevitMaterialParameters(inMaterial As Autodesk.Revit.DB.Material, ByRef outMaterial As modVer3.rvtMaterials, ByRef materialType As StructuralAssetClass)
        outMaterial.Initialize()
        outMaterial.ID = inMaterial.Id.IntegerValue
        outMaterial.MaterialName = inMaterial.Name
        Dim materialTypeParameter As Parameter = inMaterial.Parameter(BuiltInParameter.STRUCTURAL_MATERIAL_TYPE_PARAM)
        ' materialType is overwritten only when the parameter exists and has a value. Otherwise
        ' the value the caller passed in is kept.
        If Not materialTypeParameter Is Nothing AndAlso materialTypeParameter.HasValue Then
            materialType = materialTypeParameter.AsInteger()
        End If
        ' There is no Case Else, so any class other than Concrete or Metal leaves MaterialType at
        ' its Initialize value.
        Select Case materialType
            Case StructuralAssetClass.Concrete
                outMaterial.MaterialType = 1
            Case StructuralAssetClass.Metal
                outMaterial.MaterialType = 2
        End Select
        SetIntegerFromParameter(outMaterial.Behaviour, inMaterial.Parameter(BuiltInParameter.STRUCTURAL_MATERIAL_PARAM_BEHAVIOR))
        ' Behaviour 0 takes the single-value parameters and copies each one to all three axes. Any
        ' other Behaviour reads separate X, Y and Z parameters.
        If outMaterial.Behaviour = 0 Then
            SetDoubleFromParameter(outMaterial.YoungsModulus(1), inMaterial.Parameter(BuiltInParameter.MATERIAL_PARAM_YOUNGMODULUS), 0.334554)
            outMaterial.YoungsModulus(2) = outMaterial.YoungsModulus(1)
            outMaterial.YoungsModulus(3) = outMaterial.YoungsModulus(1)
            SetDoubleFromParameter(outMaterial.PoissonModulus(1), inMaterial.Parameter(BuiltInParameter.MATERIAL_PARAM_POISSONMODULUS), 1)
            outMaterial.PoissonModulus(2) = outMaterial.PoissonModulus(1)
            outMaterial.PoissonModulus(3) = outMaterial.PoissonModulus(1)
            SetDoubleFromParameter(outMaterial.ShearModulus(1), inMaterial.Parameter(BuiltInParameter.MATERIAL_PARAM_SHEARMODULUS), 0.334554)
            outMaterial.ShearModulus(2) = outMaterial.ShearModulus(1)
            outMaterial.ShearModulus(3) = outMaterial.ShearModulus(1)
            SetDoubleFromParameter(outMaterial.ThermalExpCoeff(1), inMaterial.Parameter(BuiltInParameter.STRUCTURAL_PARAM_THERMAL_COEFF_REVITTEMP), 5 / 9)
            outMaterial.ThermalExpCoeff(2) = outMaterial.ThermalExpCoeff(1)
            outMaterial.ThermalExpCoeff(3) = outMaterial.ThermalExpCoeff(1)
        Else
            SetDoubleFromParameter(outMaterial.YoungsModulus(1), inMaterial.Parameter(BuiltInParameter.STRUCTURAL_MATERIAL_PARAM_YOUNGMODULUS_X), 0.334554)
            SetDoubleFromParameter(outMaterial.YoungsModulus(2), inMaterial.Parameter(BuiltInParameter.STRUCTURAL_MATERIAL_PARAM_YOUNGMODULUS_Y), 0.334554)
            SetDoubleFromParameter(outMaterial.YoungsModulus(3), inMaterial.Parameter(BuiltInParameter.STRUCTURAL_MATERIAL_PARAM_YOUNGMODULUS_Z), 0.334554)
            SetDoubleFromParameter(outMaterial.PoissonModulus(1), inMaterial.Parameter(BuiltInParameter.STRUCTURAL_MATERIAL_PARAM_POISSON_X), 1)
            SetDoubleFromParameter(outMaterial.PoissonModulus(2), inMaterial.Parameter(BuiltInParameter.STRUCTURAL_MATERIAL_PARAM_POISSON_Y), 1)
            SetDoubleFromParameter(outMaterial.PoissonModulus(3), inMaterial.Parameter(BuiltInParameter.STRUCTURAL_MATERIAL_PARAM_POISSON_Z), 1)
            SetDoubleFromParameter(outMaterial.ShearModulus(1), inMaterial.Parameter(BuiltInParameter.STRUCTURAL_MATERIAL_PARAM_SHEARMODULUS_X), 0.334554)
            SetDoubleFromParameter(outMaterial.ShearModulus(2), inMaterial.Parameter(BuiltInParameter.STRUCTURAL_MATERIAL_PARAM_SHEARMODULUS_Y), 0.334554)
            SetDoubleFromParameter(outMaterial.ShearModulus(3), inMaterial.Parameter(BuiltInParameter.STRUCTURAL_MATERIAL_PARAM_SHEARMODULUS_Z), 0.334554)
            SetDoubleFromParameter(outMaterial.ThermalExpCoeff(1), inMaterial.Parameter(BuiltInParameter.STRUCTURAL_MATERIAL_PARAM_THERMEXPANCOEF_X), 5 / 9)
            SetDoubleFromParameter(outMaterial.ThermalExpCoeff(2), inMaterial.Parameter(BuiltInParameter.STRUCTURAL_MATERIAL_PARAM_THERMEXPANCOEF_Y), 5 / 9)
            SetDoubleFromParameter(outMaterial.ThermalExpCoeff(3), inMaterial.Parameter(BuiltInParameter.STRUCTURAL_MATERIAL_PARAM_THERMEXPANCOEF_Z), 5 / 9)
        End If
        ' The unit weight is scaled by 0.010764 only; the asset path above also multiplies by
        ' 32.174.
        SetDoubleFromParameter(outMaterial.UnitWeight, inMaterial.Parameter(BuiltInParameter.STRUCTURAL_MATERIAL_PARAM_UNITWEIGHT), 0.010764)
        SetDoubleFromParameter(outMaterial.DampingRatio, inMaterial.Parameter(BuiltInParameter.STRUCTURAL_MATERIAL_PARAM_DAMPINGRATIO), 1)
        ' The concrete and steel fields are read whatever materialType is. Each stays unchanged
        ' when the material does not carry that parameter.
        If Not inMaterial.Parameter(BuiltInParameter.STRUCTURAL_MATERIAL_PARAM_CONCRETE_REINFORCEMENT) Is Nothing Then
            SetDoubleFromParameter(outMaterial.BendingReinforcement, inMaterial.Parameter(BuiltInParameter.STRUCTURAL_MATERIAL_PARAM_CONCRETE_REINFORCEMENT), 0.334554)
        End If
        If Not inMaterial.Parameter(BuiltInParameter.STRUCTURAL_MATERIAL_PARAM_CONCRETE_STEEL_SHEAR) Is Nothing Then
            SetDoubleFromParameter(outMaterial.ShearReinforcement, inMaterial.Parameter(BuiltInParameter.STRUCTURAL_MATERIAL_PARAM_CONCRETE_STEEL_SHEAR), 0.334554)
        End If
        If Not inMaterial.Parameter(BuiltInParameter.STRUCTURAL_MATERIAL_PARAM_STEEL_REDUCTION_FACTOR) Is Nothing Then
            SetDoubleFromParameter(outMaterial.ResistanceCalcStrength, inMaterial.Parameter(BuiltInParameter.STRUCTURAL_MATERIAL_PARAM_STEEL_REDUCTION_FACTOR), 1)
        End If
        SetDoubleFromParameter(outMaterial.ConcreteCompression, inMaterial.Parameter(BuiltInParameter.STRUCTURAL_MATERIAL_PARAM_CONCRETE_COMPRESSION), 0.334554)
        Dim LightWeight As Integer = 0
        SetIntegerFromParameter(LightWeight, inMaterial.Parameter(BuiltInParameter.STRUCTURAL_MATERIAL_PARAM_LIGHTWEIGHT))
        outMaterial.ConcreteLightWeight = LightWeight
        SetDoubleFromParameter(outMaterial.ConcreteShearStrengthReduction, inMaterial.Parameter(BuiltInParameter.STRUCTURAL_MATERIAL_PARAM_SHEAR_STRENGTH_REDUCTION), 1)
        SetDoubleFromParameter(outMaterial.SteelMinimumYieldStress, inMaterial.Parameter(BuiltInParameter.STRUCTURAL_MATERIAL_PARAM_MINIMUM_YIELD_STRESS), 0.334554)
        SetDoubleFromParameter(outMaterial.SteelMinimumTensileStrength, inMaterial.Parameter(BuiltInParameter.STRUCTURAL_MATERIAL_PARAM_MINIMUM_TENSILE_STRESS), 0.334554)
        SetDoubleFromParameter(outMaterial.SteelReductionFactor, inMaterial.Parameter(BuiltInParameter.STRUCTURAL_MATERIAL_PARAM_REDUCTION_FACTOR), 1)
    End Sub

    ''' <summary>
    ''' Writes param.AsDouble times coeff into field; for example, 2.0 with coeff 0.334554 gives
    ''' 0.669108. If param is Nothing or the read throws, field keeps its previous value and the
    ''' error is discarded.
    ''' </summary>
    Private Sub SetDoubleFromParameter(ByRef field As Double, ByVal param As Parameter, coeff As Double)
        If param Is Nothing Then
            Return
        End If
        Try
            field = param.AsDouble * coeff
            Return
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Writes param.AsInteger into field. If param is Nothing or the read throws, field keeps its
    ''' previous value, so callers can set a default first.
    ''' </summary>
    Private Sub SetIntegerFromParameter(ByRef field As Integer, ByVal param As Parameter)
        If param Is Nothing Then
            Return
        End If
        Try
            field = param.AsInteger
            Return
        Catch ex As Exception
        End Try
    End Sub

End Module
