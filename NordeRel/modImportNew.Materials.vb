' Creates or updates Revit materials for each material in an imported model, and writes mechanical
' values into Revit structural property sets. ImportAddZENLELIXMaterial walks the model's material
' list once. Names already in m_materialsMap are updated in place. New names are made by
' duplicating a template material, chosen by material type and, where possible, by an exactly
' matching strength or modulus key from the grade maps. Each new material gets a structural
' property set (reused by name, duplicated from the template, the template's own asset, or a fresh
' one from CreatePropertySet) and is stored back into m_materialsMap, while failures for single
' materials are logged and the loop continues.
Option Strict Off
Option Explicit On

Imports ZenleLixAPIv1
Imports System.IO
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports ImportRVT
Imports NordeRel.modGlobal


Partial Friend Module modImportNew

    ''' <summary>
    ''' Returns True when the model has no materials or once the loop finishes, and False only when
    ''' m_structuralMaterialsMap is empty. Errors for single materials never change the result
    ''' because they are logged inside the loop. RefreshForm controls whether StatusForm is updated
    ''' after each material.
    ''' </summary>
    Friend Function ImportAddZENLELIXMaterial(ByVal AutodeskModel As modVer3.S_AutoDeskModel, ByVal RefreshForm As Boolean) As Boolean

        ' This check comes before the map check, so a model without materials succeeds even when
        ' no structural templates exist.
        If AutodeskModel.NumberRevitMaterials = 0 Then
            Return True
        End If

        Dim RevitMaterial As Material
        Dim concreteMaterial As Autodesk.Revit.DB.Material = Nothing
        Dim steelMaterial As Autodesk.Revit.DB.Material = Nothing
        Dim woodMaterial As Autodesk.Revit.DB.Material = Nothing
        Dim otherMaterial As Autodesk.Revit.DB.Material = Nothing
        If m_structuralMaterialsMap.Count = 0 Then
            Return False
        End If
        ' Picks one template per asset class. When several materials share a class, the one
        ' enumerated last wins, and materials of any other class are ignored.
        For Each pair As Material In m_structuralMaterialsMap.Values
            ' Does this one have the right MaterialClass?
            Dim materialClass As StructuralAssetClass = GetMaterialType(pair)
            If materialClass = StructuralAssetClass.Concrete Then
                concreteMaterial = pair
            ElseIf materialClass = StructuralAssetClass.Metal Then
                steelMaterial = pair
            ElseIf materialClass = StructuralAssetClass.Wood Then
                woodMaterial = pair
            ElseIf materialClass = StructuralAssetClass.Generic Then
                otherMaterial = pair
            Else : Continue For
            End If
        Next

        ' With neither a generic nor a wood template, this falls back to the first material whose
        ' name contains "Structure" or "STRUCTURE". The match is case-sensitive, so "structure" in
        ' lower case is not found.
        If otherMaterial Is Nothing AndAlso woodMaterial Is Nothing Then
            For Each pair As KeyValuePair(Of String, Material) In m_materialsMap
                If pair.Key.Contains("Structure") Or pair.Key.Contains("STRUCTURE") Then
                    otherMaterial = pair.Value
                    Exit For
                End If
            Next
        End If

        ' RevitMaterials is indexed from 1 up to NumberRevitMaterials inclusive.
        For i As Integer = 1 To AutodeskModel.NumberRevitMaterials
            Try
                ' An existing name is updated in place only when it is also a structural material;
                ' a name found in m_materialsMap alone is left untouched.
                If m_materialsMap.ContainsKey(AutodeskModel.RevitMaterials(i).MaterialName) Then
                    If m_structuralMaterialsMap.ContainsKey(AutodeskModel.RevitMaterials(i).MaterialName) Then
                        'Material is defined both in AutodeskModel and in the originally linked model
                        ModifyRevitMaterialFromZENLELIXMaterial(m_materialsMap.Item(AutodeskModel.RevitMaterials(i).MaterialName), AutodeskModel.RevitMaterials(i))
                    End If
                Else
                    ' The default template is the first entry of m_materialsMap. If that map is
                    ' empty, First throws and the outer Catch logs the material as a warning.
                    Dim duplicateMaterial As Autodesk.Revit.DB.Material = m_materialsMap.First().Value
                    'Create new RevitMaterial

                    Dim math As Double
                    ' MaterialType 1 is handled as concrete, 2 as steel, and every other value as
                    ' generic or wood.
                    Select Case AutodeskModel.RevitMaterials(i).MaterialType
                        Case 1
                            If Not concreteMaterial Is Nothing Then
                                duplicateMaterial = concreteMaterial
                            End If

                            ' The grade maps are keyed by Double and matched exactly. For example,
                            ' a compression of 1.338216 gives a key of about 4.0, which must equal
                            ' a stored key bit for bit; with no match the class template is kept.
                            Try
                                'Find a material with the same concrete strength
                                math = AutodeskModel.RevitMaterials(i).ConcreteCompression / 0.334554
                                If Not m_concreteMaterialsByGradeMap.ContainsKey(math) Then
                                Else
                                    duplicateMaterial = m_concreteMaterialsByGradeMap(math)
                                End If
                            Catch ex As Exception
                            End Try
                        Case 2
                            If Not steelMaterial Is Nothing Then
                                duplicateMaterial = steelMaterial
                            End If

                            Try
                                'Find a material with the same steel strength
                                math = AutodeskModel.RevitMaterials(i).SteelMinimumYieldStress / 0.334554
                                ' This is the same exact Double lookup as the concrete case, using
                                ' the minimum yield stress instead.
                                If Not m_steelMaterialsByGradeMap.ContainsKey(math) Then
                                Else
                                    duplicateMaterial = m_steelMaterialsByGradeMap(math)
                                End If
                            Catch ex5 As Exception
                            End Try
                        ' Generic is preferred over wood. When neither template exists, the
                        ' default from m_materialsMap is duplicated without any modulus lookup.
                        Case Else
                            'Find a material with the same modulus
                            If Not otherMaterial Is Nothing Then
                                duplicateMaterial = otherMaterial
                                Try
                                    ' Only the first Young's modulus component is used to build
                                    ' the lookup key.
                                    math = AutodeskModel.RevitMaterials(i).YoungsModulus(1) / 0.334554
                                    If Not m_otherMaterialsByEMap.ContainsKey(math) Then
                                    Else
                                        duplicateMaterial = m_otherMaterialsByEMap(math)
                                    End If
                                Catch ex2 As Exception
                                End Try
                            ElseIf Not woodMaterial Is Nothing Then
                                duplicateMaterial = woodMaterial
                                Try
                                    math = AutodeskModel.RevitMaterials(i).YoungsModulus(1) / 0.334554
                                    If Not m_woodMaterialsByEMap.ContainsKey(math) Then
                                    Else
                                        duplicateMaterial = m_woodMaterialsByEMap(math)
                                    End If
                                Catch ex4 As Exception
                                End Try
                            End If

                    End Select
                    ' The new material copies the chosen template under the imported name, and it
                    ' exists in the document even if no structural asset can be attached below.
                    RevitMaterial = duplicateMaterial.Duplicate(AutodeskModel.RevitMaterials(i).MaterialName)

                    ' This is the template's structural asset id, or InvalidElementId when the
                    ' template has none.
                    Dim assetId As Autodesk.Revit.DB.ElementId = duplicateMaterial.StructuralAssetId
                    Dim propertySet As PropertySetElement = Nothing
                    ' A property set already registered under this name is reused. Otherwise the
                    ' template's property set is duplicated with the material's name, or left
                    ' Nothing when the template has no valid asset or its element is not a
                    ' PropertySetElement.
                    If m_materialPropertySets.ContainsKey(AutodeskModel.RevitMaterials(i).MaterialName) Then
                        propertySet = m_materialPropertySets(AutodeskModel.RevitMaterials(i).MaterialName)
                    Else
                        Dim origPps As PropertySetElement = Nothing
                        If assetId <> ElementId.InvalidElementId Then
                            origPps = TryCast(pApplication.ActiveUIDocument.Document.GetElement(assetId), PropertySetElement)
                        End If
                        propertySet = If(origPps IsNot Nothing, origPps.Duplicate(pApplication.ActiveUIDocument.Document, AutodeskModel.RevitMaterials(i).MaterialName), Nothing)
                    End If

                    ' Asset id priority is the reused or duplicated property set first, then the
                    ' template's own asset shared as is, and a new set from CreatePropertySet only
                    ' when both are missing.
                    Dim newId As Autodesk.Revit.DB.ElementId = Autodesk.Revit.DB.ElementId.InvalidElementId
                    If Not propertySet Is Nothing Then
                        newId = propertySet.Id
                    ElseIf assetId <> ElementId.InvalidElementId Then
                        newId = assetId
                    Else

                        Try
                            ' CreatePropertySet returns Nothing on failure, so reading Id raises;
                            ' the empty Catch then leaves newId invalid and the warning below is
                            ' logged.
                            propertySet = CreatePropertySet(AutodeskModel.RevitMaterials(i).MaterialName, AutodeskModel.RevitMaterials(i).MaterialType)
                            newId = propertySet.Id

                        Catch ex6 As Exception
                        End Try
                    End If

                    ' The structural aspect is set first and the imported values are applied
                    ' afterwards. Storing the material in m_materialsMap means a later entry with
                    ' the same name is no longer duplicated.
                    If newId <> ElementId.InvalidElementId Then
                        RevitMaterial.SetMaterialAspectByPropertySet(MaterialAspect.Structural, newId)
                        ModifyRevitMaterialFromZENLELIXMaterial(RevitMaterial, AutodeskModel.RevitMaterials(i))
                        m_materialsMap.Item(AutodeskModel.RevitMaterials(i).MaterialName) = RevitMaterial
                    Else
                        ' On this path the duplicated material stays in the document but is not
                        ' added to m_materialsMap.
                        modLogFile.AddWarning("Missing structural assets", RevitMaterial.Id.IntegerValue, "set material '" & AutodeskModel.RevitMaterials(i).MaterialName & "' mechanical properties")
                    End If
                End If
            Catch ex8 As Exception
                ' Exceptions are logged with element id 0, and the loop moves on to the next
                ' material.
                modLogFile.AddWarning(ex8.Message, 0, "add material '" & AutodeskModel.RevitMaterials(i).MaterialName & "'")
            End Try
            If RefreshForm = True Then
                StatusForm.Activate()
                ' Str puts a leading space before positive numbers, which Trim removes, giving for
                ' example "Processing Material...(3/10)".
                StatusForm.lbl.Text = "Processing Material...(" + Trim(Str(i)) + "/" + Trim(Str(AutodeskModel.NumberRevitMaterials)) + ")"
                StatusForm.Refresh()
            End If

        Next

        Return True

    End Function

    ''' <summary>
    ''' Builds a new structural asset named matName and wraps it in a property set in the active
    ''' document. Type 1 maps to Concrete, 2 to Metal, and anything else to Undefined. Returns
    ''' Nothing if the asset or the property set cannot be created.
    ''' </summary>
    Private Function CreatePropertySet(ByVal matName As String, ByVal mt As Integer) As PropertySetElement
        Try
            Dim StructAssetClass As StructuralAssetClass = StructuralAssetClass.Undefined
            Select Case mt
                Case 1
                    StructAssetClass = StructuralAssetClass.Concrete
                Case 2
                    StructAssetClass = StructuralAssetClass.Metal
            End Select
            Dim SAC As Autodesk.Revit.DB.StructuralAsset = New Autodesk.Revit.DB.StructuralAsset(matName, StructAssetClass)
            Return PropertySetElement.Create(pApplication.ActiveUIDocument.Document, SAC)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Writes the imported mechanical values into an existing property set. Returns False for a
    ''' Nothing set or when any step throws, and writes already made before the exception stay in
    ''' place.
    ''' </summary>
    Private Function ModifyMaterialPropertySet(ByVal propertySet As PropertySetElement, ByVal ZENLELIXMaterial As modVer3.rvtMaterials) As Boolean
        If propertySet Is Nothing Then
            Return False
        End If

        Try
            ' Only types 1 and 2 change the asset class; for other types the class read from the
            ' set is kept.
            Dim assetClass As New StructuralAssetClass()
            assetClass = StructuralAssetClass.Undefined
            If ZENLELIXMaterial.MaterialType = 1 Then
                assetClass = StructuralAssetClass.Concrete
            ElseIf ZENLELIXMaterial.MaterialType = 2 Then
                assetClass = StructuralAssetClass.Metal
            End If

            Dim propertyClass As StructuralAssetClass = StructuralAssetClass.Undefined
            ' If the set has no asset-class parameter, propertyClass stays Undefined and the
            ' concrete or steel strength block is skipped.
            If Not propertySet.Parameter(BuiltInParameter.PROPERTY_SET_ASSET_CLASS) Is Nothing Then
                propertyClass = propertySet.Parameter(BuiltInParameter.PROPERTY_SET_ASSET_CLASS).AsInteger
                If assetClass = StructuralAssetClass.Concrete Then
                    If propertyClass <> StructuralAssetClass.Concrete Then
                        ' When the class is rewritten, propertyClass takes the value returned by
                        ' SetIntParameter, and that value decides the strength block later.
                        propertyClass = RevitDBUtils.SetIntParameter(propertySet.Parameter(BuiltInParameter.PROPERTY_SET_ASSET_CLASS), assetClass, Nothing)
                    End If
                ElseIf assetClass = StructuralAssetClass.Metal Then
                    If propertyClass <> assetClass Then
                        propertyClass = RevitDBUtils.SetIntParameter(propertySet.Parameter(BuiltInParameter.PROPERTY_SET_ASSET_CLASS), assetClass, Nothing)
                    End If
                End If
            End If


            ' The value returned from writing the behaviour parameter picks the layout: 0 writes
            ' the single isotropic parameters, and any other value writes the three directional
            ' ones. The same choice is repeated for the Poisson, shear and thermal values.
            Dim behaviourModified As Integer = RevitDBUtils.SetIntParameter(propertySet.Parameter(BuiltInParameter.PROPERTY_SET_MATERIAL_BEHAVIOR), ZENLELIXMaterial.Behaviour, Nothing)
            Dim youngsModulusConversionFactor As Double = 2101522.204724409
            If behaviourModified = 0 Then
                ' Modulus components are divided by 0.334554, like the lookup keys in
                ' ImportAddZENLELIXMaterial, and then passed to SetDoubleParameter with
                ' youngsModulusConversionFactor.
                RevitDBUtils.SetDoubleParameter(propertySet.Parameter(BuiltInParameter.PROPERTY_SET_ISOTROPIC_ELASTIC_MODULUS), ZENLELIXMaterial.YoungsModulus(1) / (0.334554), youngsModulusConversionFactor, Nothing)
            Else
                RevitDBUtils.SetDoubleParameter(propertySet.Parameter(BuiltInParameter.PROPERTY_SET_XDIRECTION_ELASTIC_MODULUS), ZENLELIXMaterial.YoungsModulus(1) / (0.334554), youngsModulusConversionFactor, Nothing)
                RevitDBUtils.SetDoubleParameter(propertySet.Parameter(BuiltInParameter.PROPERTY_SET_YDIRECTION_ELASTIC_MODULUS), ZENLELIXMaterial.YoungsModulus(2) / (0.334554), youngsModulusConversionFactor, Nothing)
                RevitDBUtils.SetDoubleParameter(propertySet.Parameter(BuiltInParameter.PROPERTY_SET_ZDIRECTION_ELASTIC_MODULUS), ZENLELIXMaterial.YoungsModulus(3) / (0.334554), youngsModulusConversionFactor, Nothing)
            End If


            ' Poisson ratios are passed without division. The same 0.001 factor is reused below
            ' for the concrete shear strength reduction.
            Dim poissonConversionFactor As Double = 0.001
            If behaviourModified = 0 Then
                RevitDBUtils.SetDoubleParameter(propertySet.Parameter(BuiltInParameter.PROPERTY_SET_ISOTROPIC_POISSON_RATIO), ZENLELIXMaterial.PoissonModulus(1), poissonConversionFactor, Nothing)
            Else
                RevitDBUtils.SetDoubleParameter(propertySet.Parameter(BuiltInParameter.PROPERTY_SET_NU12), ZENLELIXMaterial.PoissonModulus(1), poissonConversionFactor, Nothing)
                RevitDBUtils.SetDoubleParameter(propertySet.Parameter(BuiltInParameter.PROPERTY_SET_NU13), ZENLELIXMaterial.PoissonModulus(2), poissonConversionFactor, Nothing)
                RevitDBUtils.SetDoubleParameter(propertySet.Parameter(BuiltInParameter.PROPERTY_SET_NU23), ZENLELIXMaterial.PoissonModulus(3), poissonConversionFactor, Nothing)
            End If

            ' This factor is exactly one tenth of the Young's modulus factor (2101522.204724409 /
            ' 10), and it is also used for the concrete compression and steel strengths.
            Dim shearModulusConversionFactor As Double = 210152.2204724409
            If behaviourModified = 0 Then
                RevitDBUtils.SetDoubleParameter(propertySet.Parameter(BuiltInParameter.PROPERTY_SET_ISOTROPIC_SHEAR_MODULUS), ZENLELIXMaterial.ShearModulus(1) / (0.334554), shearModulusConversionFactor, Nothing)
            Else
                RevitDBUtils.SetDoubleParameter(propertySet.Parameter(BuiltInParameter.PROPERTY_SET_XYDIRECTION_SHEAR_MODULUS), ZENLELIXMaterial.ShearModulus(1) / (0.334554), shearModulusConversionFactor, Nothing)
                RevitDBUtils.SetDoubleParameter(propertySet.Parameter(BuiltInParameter.PROPERTY_SET_XZDIRECTION_SHEAR_MODULUS), ZENLELIXMaterial.ShearModulus(2) / (0.334554), shearModulusConversionFactor, Nothing)
                RevitDBUtils.SetDoubleParameter(propertySet.Parameter(BuiltInParameter.PROPERTY_SET_YZDIRECTION_SHEAR_MODULUS), ZENLELIXMaterial.ShearModulus(3) / (0.334554), shearModulusConversionFactor, Nothing)
            End If

            ' The factor scales with the coefficient itself and equals the written value divided
            ' by 10000. For example, a coefficient of 1e-5 writes 1.8e-5 with a factor of 1.8e-9,
            ' and the factor is capped at 1.0 once the coefficient reaches about 5555.6. Only the
            ' first component sets the factor for all three directions.
            Dim thermalExpansionCoeffConversionFactor As Double = Math.Min(ZENLELIXMaterial.ThermalExpCoeff(1) * 9 / 50000.0, 1.0)
            If behaviourModified = 0 Then
                RevitDBUtils.SetDoubleParameter(propertySet.Parameter(BuiltInParameter.PROPERTY_SET_ISOTROPIC_THERMAL_EXPANSION_COEFF), ZENLELIXMaterial.ThermalExpCoeff(1) * 9 / 5.0, thermalExpansionCoeffConversionFactor, Nothing)
            Else
                RevitDBUtils.SetDoubleParameter(propertySet.Parameter(BuiltInParameter.PROPERTY_SET_XDIRECTION_THERMAL_EXPANSION_COEFF), ZENLELIXMaterial.ThermalExpCoeff(1) * 9 / 5.0, thermalExpansionCoeffConversionFactor, Nothing)
                RevitDBUtils.SetDoubleParameter(propertySet.Parameter(BuiltInParameter.PROPERTY_SET_YDIRECTION_THERMAL_EXPANSION_COEFF), ZENLELIXMaterial.ThermalExpCoeff(2) * 9 / 5.0, thermalExpansionCoeffConversionFactor, Nothing)
                RevitDBUtils.SetDoubleParameter(propertySet.Parameter(BuiltInParameter.PROPERTY_SET_ZDIRECTION_THERMAL_EXPANSION_COEFF), ZENLELIXMaterial.ThermalExpCoeff(3) * 9 / 5.0, thermalExpansionCoeffConversionFactor, Nothing)
            End If

            Dim sagConversionFactor As Double = 14.593904199475062
            ' Mass density comes from UnitWeight divided by 0.010764, and it is written for every
            ' behaviour and class.
            RevitDBUtils.SetDoubleParameter(propertySet.Parameter(BuiltInParameter.PROPERTY_SET_MASS_DENSITY), ZENLELIXMaterial.UnitWeight / (0.010764), sagConversionFactor, Nothing)

            ' propertyClass here is the class read from or written to the set above, not the
            ' imported MaterialType. So a set already marked Concrete receives concrete values
            ' even for other material types.
            If propertyClass = StructuralAssetClass.Concrete Then

                RevitDBUtils.SetDoubleParameter(propertySet.Parameter(BuiltInParameter.PROPERTY_SET_CONCRETE_COMPRESSION), ZENLELIXMaterial.ConcreteCompression / (0.334554), shearModulusConversionFactor, Nothing)
                ' ConcreteLightWeight is converted with CInt before being written as an integer
                ' parameter.
                RevitDBUtils.SetIntParameter(propertySet.Parameter(BuiltInParameter.PROPERTY_SET_LIGHTWEIGHT), CInt(ZENLELIXMaterial.ConcreteLightWeight), Nothing)
                RevitDBUtils.SetDoubleParameter(propertySet.Parameter(BuiltInParameter.PROPERTY_SET_SHEAR_STRENGTH_REDUCTION), ZENLELIXMaterial.ConcreteShearStrengthReduction, poissonConversionFactor, Nothing)

            ElseIf propertyClass = StructuralAssetClass.Metal Then

                ' Yield and tensile strengths use the same 0.334554 divisor and shear factor as
                ' concrete compression.
                RevitDBUtils.SetDoubleParameter(propertySet.Parameter(BuiltInParameter.PROPERTY_SET_STRUCTURAL_YIELD_STRENGTH), ZENLELIXMaterial.SteelMinimumYieldStress / (0.334554), shearModulusConversionFactor, Nothing)
                RevitDBUtils.SetDoubleParameter(propertySet.Parameter(BuiltInParameter.PROPERTY_SET_STRUCTURAL_ULTIMATE_STRENGTH), ZENLELIXMaterial.SteelMinimumTensileStrength / (0.334554), shearModulusConversionFactor, Nothing)

            End If
            Return True

        Catch ex As Exception
            Return False
        End Try

    End Function

End Module
