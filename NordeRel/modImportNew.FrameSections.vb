' Brings imported structural data into the active Revit document. It copies a ZENLELIX material's
' mechanical values onto a Revit material's structural asset, and it makes sure each selected
' frame section has an active family type in the project. Sections are handled by category:
' columns first, then beams, braces and optional precast slabs. The module's project column type
' lists are rebuilt after the columns, and the framing lists after all framing categories. For
' each selected section the family type is looked up, loaded if missing, created by duplicating a
' template type when only parametric dimensions are known, or has its dimension parameters
' rewritten when they drift. Most problems are reported through AddWarning rather than thrown, so
' one bad section or property does not stop the rest.
Option Explicit On
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.DB
Imports System.Math


Partial Module modImportNew


    ''' <summary>
    ''' Renames the material, then pushes each structural property into the asset, reads back what
    ''' Revit stored and notes any property that landed more than 1% from the requested value. Each
    ''' property is set in its own Try, so one failure only adds a warning. Returns True once the
    ''' asset exists. When the material has no structural asset, it returns whatever
    ''' ModifyMaterialPropertySet reported and skips everything below.
    ''' </summary>
    Friend Function ModifyRevitMaterialFromZENLELIXMaterial(ByRef mat2 As Material, ByVal ZENLELIXMaterial As rvtMaterials) As Boolean
        ModifyRevitMaterialFromZENLELIXMaterial = False

        ' The comparison ignores case, so a rename happens only when the names differ by more than
        ' letter case.
        If String.Compare(mat2.Name, ZENLELIXMaterial.MaterialName, True) <> 0 Then
            mat2.Name = ZENLELIXMaterial.MaterialName
        End If
        'changes to the material asset: density, elasticity and thermal expansion

        Dim srucAsset As PropertySetElement = TryCast(pApplication.ActiveUIDocument.Document.GetElement(mat2.StructuralAssetId), PropertySetElement)

        ' TryCast leaves srucAsset Nothing when the id does not resolve to a property set element,
        ' and pSa then stays Nothing too.
        Dim pSa As StructuralAsset = If(srucAsset IsNot Nothing, srucAsset.GetStructuralAsset(), Nothing)

        ' ModifyMaterialPropertySet runs before the asset check, so its result is the only one
        ' returned when pSa is Nothing.
        Dim bool1 As Boolean = ModifyMaterialPropertySet(srucAsset, ZENLELIXMaterial)

        If pSa Is Nothing Then
            ModifyRevitMaterialFromZENLELIXMaterial = bool1
            Exit Function
        End If

        ' The asset class is read once here and later decides which extra strength values
        ' (concrete, metal or generic) are written.
        Dim structClass As StructuralAssetClass = pSa.StructuralAssetClass

        Try
            If pSa.Behavior <> ZENLELIXMaterial.Behaviour Then
                pSa.Behavior = ZENLELIXMaterial.Behaviour
            End If
        Catch ex2 As Exception
            AddWarning(ex2.Message, mat2.Id.IntegerValue, "Unable to set material " & mat2.Name & " behavior")
        End Try

        ' Collects the display names of properties whose read-back value misses the requested one
        ' by more than 1%; it drives the summary warning at the end.
        Dim tstring As New List(Of String)
        Dim LightweightConcreteModificationFactor As Double = 1
        Dim FrictionCoefficientModificationFactor As Double = 1

        ' Fixed absolute tolerances: moduli and strengths are rewritten only when they differ from
        ' the scaled target by more than YMTolerance, ratios by more than PRTolerance.
        Dim YMTolerance As Double = 2101522.204724409
        Dim PRTolerance As Double = 0.001
        'this corresponds to about 1/1000 of density
        Dim revDenTolerance As Double = 14.593904199475062
        Dim valXYZ As XYZ
        Dim valdbl1 As Double
        Dim valdbl2 As Double
        Dim valdbl3 As Double
        Dim valdbl4 As Double
        Dim valdbl5 As Double
        Dim valdbl6 As Double
        Dim valdbl7 As Double

        'Young's modulus
        Try
            valXYZ = pSa.YoungModulus
            ' Behaviour 0 uses the scalar setter with only the first input component; any other
            ' behaviour writes all three components as an XYZ.
            If ZENLELIXMaterial.Behaviour = 0 Then
                ' Input moduli are divided by 0.334554 before comparing or storing, and the same
                ' scaled target is used in the ratio check so the comparison is like for like.
                If Abs(valXYZ(0) - ZENLELIXMaterial.YoungsModulus(1) / 0.334554) > YMTolerance Then

                    pSa.SetYoungModulus(ZENLELIXMaterial.YoungsModulus(1) / 0.334554)
                    valXYZ = pSa.YoungModulus
                    ' The ratio of target to stored value should be 1. When the stored value reads
                    ' 0 the target itself is used, so a zero read-back is flagged unless the
                    ' target is within 0.01 of 1. Example: target 200 and read-back 198 give
                    ' 1.0101, off by just over 0.01, so "Young's Modulus" is recorded.
                    valdbl1 = If(valXYZ(0) <> 0, ZENLELIXMaterial.YoungsModulus(1) / 0.334554 / valXYZ(0) _
                        , ZENLELIXMaterial.YoungsModulus(1) / 0.334554)


                    If Abs(valdbl1 - 1) > 0.01 Then tstring.Add("Young's Modulus")
                End If

            Else
                ' In this path the vector is written without a tolerance check. Each component is
                ' then checked separately, and any of the three off by more than 1% records one
                ' entry.
                valXYZ = New XYZ( _
                    ZENLELIXMaterial.YoungsModulus(1) / 0.334554, ZENLELIXMaterial.YoungsModulus(2) / 0.334554, ZENLELIXMaterial.YoungsModulus(3) / 0.334554)
                pSa.YoungModulus = valXYZ

                valXYZ = pSa.YoungModulus
                valdbl1 = If(valXYZ(0) <> 0, ZENLELIXMaterial.YoungsModulus(1) / 0.334554 / valXYZ(0) _
                             , ZENLELIXMaterial.YoungsModulus(1) / 0.334554)

                valdbl2 = If(valXYZ(1) <> 0, ZENLELIXMaterial.YoungsModulus(2) / 0.334554 / valXYZ(1) _
                             , ZENLELIXMaterial.YoungsModulus(2) / 0.334554)

                valdbl3 = If(valXYZ(2) <> 0, ZENLELIXMaterial.YoungsModulus(3) / 0.334554 / valXYZ(2) _
                             , ZENLELIXMaterial.YoungsModulus(3) / 0.334554)
                If (Abs(valdbl1 - 1) > 0.01) Or (Abs(valdbl2 - 1) > 0.01) Or (Abs(valdbl3 - 1) > 0.01) Then
                    tstring.Add("Young's Modulus")

                End If


            End If


        Catch ex2 As Exception
            AddWarning(ex2.Message, mat2.Id.IntegerValue, "Unable to set material " & mat2.Name & " Young's modulus")

        End Try

        'poisson's ratio
        Try
            valXYZ = pSa.PoissonRatio
            If ZENLELIXMaterial.Behaviour = 0 Then
                ' A zero Poisson's ratio from the input is treated as unset and leaves the asset's
                ' value untouched; the Young's modulus branch above has no such guard.
                If ZENLELIXMaterial.PoissonModulus(1) <> 0 Then
                    If Abs(valXYZ(0) - ZENLELIXMaterial.PoissonModulus(1)) > PRTolerance Then
                        pSa.SetPoissonRatio(ZENLELIXMaterial.PoissonModulus(1))
                        valXYZ = pSa.PoissonRatio

                        valdbl1 = If(valXYZ(0) <> 0, ZENLELIXMaterial.PoissonModulus(1) / valXYZ(0) _
                                    , ZENLELIXMaterial.PoissonModulus(1))

                        If Abs(valdbl1 - 1) > 0.01 Then tstring.Add("Poisson's Ratio")
                    End If
                End If
            Else
                valXYZ = New XYZ( _
                    ZENLELIXMaterial.PoissonModulus(1), ZENLELIXMaterial.PoissonModulus(2), ZENLELIXMaterial.PoissonModulus(3))

                pSa.PoissonRatio = valXYZ

                valXYZ = pSa.PoissonRatio
                valdbl1 = If(valXYZ(0) <> 0, ZENLELIXMaterial.PoissonModulus(1) / valXYZ(0) _
                             , ZENLELIXMaterial.PoissonModulus(1))

                valdbl2 = If(valXYZ(1) <> 0, ZENLELIXMaterial.PoissonModulus(2) / valXYZ(1) _
                             , ZENLELIXMaterial.PoissonModulus(2))

                valdbl3 = If(valXYZ(2) <> 0, ZENLELIXMaterial.PoissonModulus(3) / valXYZ(2) _
                             , ZENLELIXMaterial.PoissonModulus(3))
                If (Abs(valdbl1 - 1) > 0.01) Or (Abs(valdbl2 - 1) > 0.01) Or (Abs(valdbl3 - 1) > 0.01) Then
                    tstring.Add("Poisson's Ratio")

                End If


            End If

        Catch ex2 As Exception
            AddWarning(ex2.Message, mat2.Id.IntegerValue, "Unable to set material " & mat2.Name & " Poisson's ratio")

        End Try
        'shear modulus
        Try
            valXYZ = pSa.ShearModulus

            If ZENLELIXMaterial.Behaviour = 0 Then
                ' Same zero guard as Poisson's ratio: a zero shear modulus in behaviour 0 keeps
                ' the existing value.
                If ZENLELIXMaterial.ShearModulus(1) <> 0 Then
                    If Abs(valXYZ(0) - ZENLELIXMaterial.ShearModulus(1) / 0.334554) > YMTolerance Then
                        pSa.SetShearModulus(ZENLELIXMaterial.ShearModulus(1) / 0.334554)
                        valXYZ = pSa.ShearModulus
                        valdbl1 = If(valXYZ(0) <> 0, ZENLELIXMaterial.ShearModulus(1) / 0.334554 / valXYZ(0) _
                            , ZENLELIXMaterial.ShearModulus(1) / 0.334554)


                        If Abs(valdbl1 - 1) > 0.01 Then tstring.Add("Shear Modulus")
                    End If
                End If
            Else
                valXYZ = New XYZ( _
                    ZENLELIXMaterial.ShearModulus(1) / 0.334554, ZENLELIXMaterial.ShearModulus(2) / 0.334554, ZENLELIXMaterial.ShearModulus(3) / 0.334554)
                pSa.ShearModulus = valXYZ

                valXYZ = pSa.ShearModulus
                valdbl1 = If(valXYZ(0) <> 0, ZENLELIXMaterial.ShearModulus(1) / 0.334554 / valXYZ(0) _
                             , ZENLELIXMaterial.ShearModulus(1) / 0.334554)

                valdbl2 = If(valXYZ(1) <> 0, ZENLELIXMaterial.ShearModulus(2) / 0.334554 / valXYZ(1) _
                             , ZENLELIXMaterial.ShearModulus(2) / 0.334554)

                valdbl3 = If(valXYZ(2) <> 0, ZENLELIXMaterial.ShearModulus(3) / 0.334554 / valXYZ(2) _
                             , ZENLELIXMaterial.ShearModulus(3) / 0.334554)
                If (Abs(valdbl1 - 1) > 0.01) Or (Abs(valdbl2 - 1) > 0.01) Or (Abs(valdbl3 - 1) > 0.01) Then
                    tstring.Add("Shear Modulus")

                End If


            End If
        Catch ex2 As Exception
            AddWarning(ex2.Message, mat2.Id.IntegerValue, "Unable to set material " & mat2.Name & " shear modulus")

        End Try

        'thermal expansion coefficient
        Try
            ' The tolerance is 1/10000 of the scaled target (coefficient × 9/5), capped at 1.
            ' Example: coefficient 1.2e-5 gives target 2.16e-5 and tolerance 2.16e-9.
            Dim ThermalTolerance As Double = Min(ZENLELIXMaterial.ThermalExpCoeff(1) * 9 / 50000, 1)
            valXYZ = pSa.ThermalExpansionCoefficient

            If ZENLELIXMaterial.Behaviour = 0 Then

                ' Input coefficients are multiplied by 9/5 before comparing and storing, in both
                ' branches.
                If Abs(valXYZ(0) - ZENLELIXMaterial.ThermalExpCoeff(1) * 9 / 5) > ThermalTolerance Then

                    pSa.SetThermalExpansionCoefficient(ZENLELIXMaterial.ThermalExpCoeff(1) * 9 / 5)
                    valXYZ = pSa.ThermalExpansionCoefficient


                    valdbl1 = If(valXYZ(0) <> 0, ZENLELIXMaterial.ThermalExpCoeff(1) * 9 / 5 / valXYZ(0) _
                            , ZENLELIXMaterial.ThermalExpCoeff(1) * 9 / 5)


                    If Abs(valdbl1 - 1) > 0.01 Then tstring.Add("Coeff. of Thermal Expansion")
                End If
            Else
                valXYZ = New XYZ( _
                    ZENLELIXMaterial.ThermalExpCoeff(1) * 9 / 5, ZENLELIXMaterial.ThermalExpCoeff(2) * 9 / 5, ZENLELIXMaterial.ThermalExpCoeff(3) * 9 / 5)
                pSa.ThermalExpansionCoefficient = valXYZ

                valXYZ = pSa.ThermalExpansionCoefficient
                valdbl1 = If(valXYZ(0) <> 0, ZENLELIXMaterial.ThermalExpCoeff(1) * 9 / 5 / valXYZ(0) _
                             , ZENLELIXMaterial.ThermalExpCoeff(1) * 9 / 5)

                valdbl2 = If(valXYZ(1) <> 0, ZENLELIXMaterial.ThermalExpCoeff(2) * 9 / 5 / valXYZ(1) _
                             , ZENLELIXMaterial.ThermalExpCoeff(2) * 9 / 5)

                valdbl3 = If(valXYZ(2) <> 0, ZENLELIXMaterial.ThermalExpCoeff(3) * 9 / 5 / valXYZ(2) _
                             , ZENLELIXMaterial.ThermalExpCoeff(3) * 9 / 5)
                If (Abs(valdbl1 - 1) > 0.01) Or (Abs(valdbl2 - 1) > 0.01) Or (Abs(valdbl3 - 1) > 0.01) Then
                    tstring.Add("Coeff. of Thermal Expansion")

                End If

            End If
        Catch ex2 As Exception
            AddWarning(ex2.Message, mat2.Id.IntegerValue, "Unable to set material " & mat2.Name & " thermal expansion coefficient")

        End Try


        'unit weight
        Try
            ' Unit weight is divided by 0.346320936 to get the stored density, which is rewritten
            ' only when it differs by more than revDenTolerance.
            If Abs(pSa.Density - ZENLELIXMaterial.UnitWeight / 0.346320936) > revDenTolerance Then

                pSa.Density = ZENLELIXMaterial.UnitWeight / 0.346320936

                valdbl1 = pSa.Density
                valdbl4 = If(valdbl1 <> 0, ZENLELIXMaterial.UnitWeight / 0.346320936 / valdbl1 _
                             , ZENLELIXMaterial.UnitWeight / 0.346320936)


                If Abs(valdbl4 - 1) > 0.01 Then tstring.Add("Unit Weight")

            End If
        Catch ex2 As Exception
            AddWarning(ex2.Message, mat2.Id.IntegerValue, "Unable to set material " & mat2.Name & " unit weight")
        End Try

        Try
            ' Only a positive damping ratio is written; zero or negative input keeps the asset's
            ' existing value.
            If ZENLELIXMaterial.DampingRatio > 0 Then
                pSa.DampingRatio = ZENLELIXMaterial.DampingRatio
            End If
        Catch ex2 As Exception
            AddWarning(ex2.Message, mat2.Id.IntegerValue, "Unable to set material " & mat2.Name & " damping ratio")
        End Try


        ' Class-specific strengths: concrete gets compressive strength, the lightweight flag and
        ' shear strength reduction. Metal gets yield and tensile strength with tolerance checks.
        ' Generic gets both written unconditionally.
        If structClass = StructuralAssetClass.Concrete Then
            Try

                ' Compression uses the same 0.334554 scaling and YMTolerance as the moduli.
                If Abs(pSa.ConcreteCompression - ZENLELIXMaterial.ConcreteCompression / 0.334554) > YMTolerance Then
                    pSa.ConcreteCompression = ZENLELIXMaterial.ConcreteCompression / 0.334554

                    valdbl1 = pSa.ConcreteCompression
                    valdbl5 = If(valdbl1 <> 0, ZENLELIXMaterial.ConcreteCompression / 0.334554 / valdbl1 _
                                , ZENLELIXMaterial.ConcreteCompression / 0.334554)

                    If Abs(valdbl5 - 1) > 0.01 Then tstring.Add("Compressive Strength")
                End If

                'zero is normal weight concrete, otherwise lightweight
                If pSa.Lightweight <> If(ZENLELIXMaterial.ConcreteLightWeight = 0, False, True) Then
                    pSa.Lightweight = If(ZENLELIXMaterial.ConcreteLightWeight = 0, False, True)
                End If

                ' The shear strength reduction is copied unscaled and compared with the ratio
                ' tolerance.
                If Abs(pSa.ConcreteShearStrengthReduction - ZENLELIXMaterial.ConcreteShearStrengthReduction) > PRTolerance Then
                    pSa.ConcreteShearStrengthReduction = ZENLELIXMaterial.ConcreteShearStrengthReduction
                End If
            Catch ex2 As Exception
                ' One Try covers all three concrete values, so a failure on compressive strength
                ' also skips the lightweight flag and shear reduction, though the warning names
                ' only compressive strength.
                AddWarning(ex2.Message, mat2.Id.IntegerValue, "Unable to set material " & mat2.Name & " compressive strength")
            End Try
        ElseIf structClass = StructuralAssetClass.Metal Then
            Try

                ' Metal values use the same scaling and tolerance as the moduli; yield and tensile
                ' share one Try, so a yield failure skips the tensile update.
                If Abs(pSa.MinimumYieldStress - ZENLELIXMaterial.SteelMinimumYieldStress / 0.334554) > YMTolerance Then
                    pSa.MinimumYieldStress = ZENLELIXMaterial.SteelMinimumYieldStress / 0.334554
                    valdbl1 = pSa.MinimumYieldStress
                    valdbl6 = If(valdbl1 <> 0, ZENLELIXMaterial.SteelMinimumYieldStress / 0.334554 / valdbl1 _
                                , ZENLELIXMaterial.SteelMinimumYieldStress / 0.334554)

                    If Abs(valdbl6 - 1) > 0.01 Then tstring.Add("Yield Stress")
                End If


                If Abs(pSa.MinimumTensileStrength - ZENLELIXMaterial.SteelMinimumTensileStrength / 0.334554) > YMTolerance Then
                    pSa.MinimumTensileStrength = ZENLELIXMaterial.SteelMinimumTensileStrength / 0.334554
                    valdbl1 = pSa.MinimumTensileStrength
                    valdbl7 = If(valdbl1 <> 0, ZENLELIXMaterial.SteelMinimumTensileStrength / 0.334554 / valdbl1 _
                                , ZENLELIXMaterial.SteelMinimumTensileStrength / 0.334554)
                    If Abs(valdbl7 - 1) > 0.01 Then tstring.Add("Tensile Strength")
                End If
            Catch ex2 As Exception
                AddWarning(ex2.Message, mat2.Id.IntegerValue, "Unable to set material " & mat2.Name & " yield stress")
            End Try
        ElseIf structClass = StructuralAssetClass.Generic Then
            Try
                valdbl1 = pSa.MinimumYieldStress

                ' For generic assets the yield and tensile values are written every time without a
                ' tolerance check, each in its own Try.
                pSa.MinimumYieldStress = ZENLELIXMaterial.SteelMinimumYieldStress / 0.334554

                valdbl1 = pSa.MinimumYieldStress
                valdbl6 = If(valdbl1 <> 0, ZENLELIXMaterial.SteelMinimumYieldStress / 0.334554 / valdbl1 _
                            , ZENLELIXMaterial.SteelMinimumYieldStress / 0.334554)

                If Abs(valdbl6 - 1) > 0.01 Then tstring.Add("Yield Stress")

            Catch ex2 As Exception
                AddWarning(ex2.Message, mat2.Id.IntegerValue, "Unable to set material " & mat2.Name & " yield stress")
            End Try
            Try
                valdbl1 = pSa.MinimumTensileStrength

                pSa.MinimumTensileStrength = ZENLELIXMaterial.SteelMinimumTensileStrength / 0.334554

                valdbl1 = pSa.MinimumTensileStrength
                valdbl7 = If(valdbl1 <> 0, ZENLELIXMaterial.SteelMinimumTensileStrength / 0.334554 / valdbl1 _
                            , ZENLELIXMaterial.SteelMinimumTensileStrength / 0.334554)

                If Abs(valdbl7 - 1) > 0.01 Then tstring.Add("Tensile Strength")

            Catch ex2 As Exception
                AddWarning(ex2.Message, mat2.Id.IntegerValue, "Unable to set material " & mat2.Name & "  minimum tensile strength")
            End Try

        End If


        ' One or two mismatches are named in the warning; three or more are reported as
        ' "mechanical properties". An empty list adds nothing.
        If tstring.Count = 1 Then
            AddWarning("", mat2.Id.IntegerValue, "Unable to set material " & mat2.Name & " " & tstring.First)

        ElseIf tstring.Count = 2 Then
            AddWarning("", mat2.Id.IntegerValue, "Unable to set material " & mat2.Name & " " & tstring.First & _
             " and " & tstring(1))
        ElseIf tstring.Count >= 3 Then
            AddWarning("", mat2.Id.IntegerValue, "Unable to set material " & mat2.Name & " mechanical properties")

        End If

        ' Reached whether or not any property failed; failures surface only as warnings.
        Return True

    End Function

    ''' <summary>
    ''' Brings every selected section of each category into the project through the private
    ''' overload. All calls share one counter, so the status text counts across all categories.
    ''' </summary>
    Friend Sub ImportAddZENLELIXSections(ByVal ZENLELIXColumnSections As SortedDictionary(Of String, rvtSection), _
                                            ByVal ZENLELIXBeamSections As SortedDictionary(Of String, rvtSection),
                                            ByVal ZENLELIXBraceSections As SortedDictionary(Of String, rvtSection),
                                            ByVal ZENLELIXPrecastSlabSections As SortedDictionary(Of String, rvtSection))
        'this routine ensures what types are availble for use.
        'analytics projects must be initialized BEFORE calling this routine!!!!!!!

        XMLMainElementAdd("Add-New-FrameSection", "4", 0, Nothing, Nothing)

        Dim ctr As Integer = 0 'XML Counter
        ' The progress total leaves out precast slab sections, so the counter can pass this total
        ' while they are processed.
        Dim numSects As Integer = ZENLELIXColumnSections.Count + ZENLELIXBeamSections.Count + ZENLELIXBraceSections.Count

        ' Category codes passed on are 1 for columns, 2 for beams and 3 for braces; precast slabs
        ' reuse 2, so they are looked up as framing families.
        ImportAddZENLELIXSections(ZENLELIXColumnSections, SelectedColumnTypes, 1, ctr, numSects, defaultColumnType.Name)


        ' The column type lists are rebuilt right after columns are processed so they include any
        ' families or types loaded or created above; the framing lists are rebuilt once after all
        ' framing categories.
        ProjectColumnFamilyTypesByFamily = _
            GetProjectSectionTypes(BuiltInCategory.OST_StructuralColumns,
                                   ProjectColumnFamilyTypesByType, ProjectColumnFamilyTypeDimensions)


        ImportAddZENLELIXSections(ZENLELIXBeamSections, SelectedBeamTypes, 2, ctr, numSects, defaultFramingType.Name)

        ImportAddZENLELIXSections(ZENLELIXBraceSections, SelectedBraceTypes, 3, ctr, numSects, defaultFramingType.Name)

        ' Precast slabs are optional and Nothing skips them; the other three dictionaries are read
        ' for Count and must not be Nothing.
        If ZENLELIXPrecastSlabSections IsNot Nothing Then
            ImportAddZENLELIXSections(ZENLELIXPrecastSlabSections, SelectedPrecastSlabBeamTypes, 2, ctr, numSects, defaultFramingType.Name)
        End If

        ProjectFramingFamilyTypesByFamily =
            GetProjectSectionTypes(BuiltInCategory.OST_StructuralFraming,
                                   ProjectFramingFamilyTypesByType,
                                   ProjectFramingFamilyTypeDimensions)

    End Sub

    ''' <summary>
    ''' Works one section at a time and never stops the loop on error: each iteration's exceptions
    ''' become a warning and the next section is tried. counter is ByRef so the caller's running
    ''' count continues across categories.
    ''' </summary>
    Private Sub ImportAddZENLELIXSections(ByVal ZENLELIXSections As SortedDictionary(Of String, rvtSection), _
           ByVal SelectedTypes As SortedDictionary(Of String, PairStrings), lt As Integer,
                                            ByRef counter As Integer, ByVal numberSections As Integer, defaulttype As String)
        'Add frame section size: the types of the members must be checked here
        Dim Section As rvtSection
        For Each kvp As KeyValuePair(Of String, rvtSection) In ZENLELIXSections

            counter += 1 'increment marker
            Try
                ' The status form is refreshed on the first section and every fifth, limiting UI
                ' redraws on large imports.
                If counter = 1 Or counter Mod 5 = 0 Then
                    StatusForm.Activate()
                    StatusForm.lbl.Text = "Processing Frame Member Section...(" &
                        Trim(Str(counter)) & "/" & Trim(Str(numberSections)) & ")"
                    StatusForm.Refresh()
                End If

                Dim ZENLELIXSectionName As String = kvp.Key
                Section = kvp.Value

                ' Sections the user did not map to a Revit type are skipped without a warning.
                If Not SelectedTypes.ContainsKey(ZENLELIXSectionName) Then Continue For

                Dim rvtInfo As PairStrings = SelectedTypes(ZENLELIXSectionName)

                ' An empty family name means no Revit type was chosen; only a warning naming
                ' defaulttype is issued, and this section gets no type here.
                If String.IsNullOrEmpty(rvtInfo.fName) Then
                    AddWarning("", 0, "Replacing unavailable '" & ZENLELIXSectionName & "' with default  type '" & defaulttype & "'")
                    Continue For
                End If

                ' Lookup order: existing type in the project, then loading the family, then, for
                ' sections with parametric dimensions, duplicating a template type.
                Dim SectionSym As FamilySymbol = FindIfSectionExistsInProject(rvtInfo.fName, rvtInfo.tName, lt)

                If SectionSym Is Nothing Then 'make sure it exists in some way

                    ' If loading fails and the section has no parametric dimensions, nothing else
                    ' can supply it, hence the warning; with dimensions the parametric step below
                    ' still gets a chance.
                    If Not LoadFamilyNameForMember(lt, rvtInfo.fName, rvtInfo.tName) Then
                        'Revit family not loaded by user
                        If Section.NumberParameters = 0 Then
                            AddWarning("'" & ZENLELIXSectionName & "' unavailable in the Revit project", 0, " add Revit families for ZenleLix section names")

                        End If
                    Else
                        'was successful so now we can go get the parametric shape
                        SectionSym = FindIfSectionExistsInProject(rvtInfo.fName, rvtInfo.tName, lt)
                    End If
                End If

                'now if still nothing exists, we should try looking for parameteric dimensiion families
                If Section.NumberParameters > 0 Then
                    ' AddParametricSection's result is not used. It activates the new type itself,
                    ' so SectionSym stays Nothing and the activation below is skipped for it.
                    If SectionSym Is Nothing Then
                        AddParametricSection(Section, lt)
                    ElseIf Not CheckSectionFamilySymbolDimensions(SectionSym, Section.GetParametricDimensions) Then
                        ' An existing type whose dimensions differ beyond the check's tolerance is
                        ' rewritten in place, changing every element that uses that type.
                        ModifySectionFamilySymbolDimensions(SectionSym, Section.GetParametricDimensions)
                    End If

                End If

                ' A family symbol must be active before instances of it can be placed, so any
                ' found or loaded type is activated.
                If SectionSym IsNot Nothing AndAlso Not SectionSym.IsActive Then SectionSym.Activate()

            Catch ex As Exception
                AddWarning(ex.Message, 0, " add Revit families for ZenleLix beam section names")

            End Try

        Next


    End Sub

    ''' <summary>
    ''' Resolves a family by name within the category implied by lt, then the type by name within
    ''' it; returns Nothing when either is missing.
    ''' </summary>
    Friend Function FindIfSectionExistsInProject(ByVal familyName As String, ByVal typeName As String,
                                                  ByVal lt As Integer) As FamilySymbol
        Dim fmy As Family = FindSectionsFamily(familyName, lt)
        Return FindIfSymbolExistsInFamily(typeName, fmy)

    End Function

    Private Function FindSectionsFamily(ByVal familyName As String, ByVal lt As Integer) As Family
        ' Only lt = 1 means columns; every other value, including 3 for braces, searches
        ' structural framing.
        Dim bic = If(lt = 1, BuiltInCategory.OST_StructuralColumns,
                     BuiltInCategory.OST_StructuralFraming)
        Dim clist As List(Of Family) = GetFamiliesOfCat(bic)

        For Each c As Family In clist
            ' Family names pass through ImperialFamilyOrParameterName before a case-insensitive
            ' compare, and the first match wins.
            If c IsNot Nothing AndAlso String.Compare(ImperialFamilyOrParameterName(c.Name), familyName, True) = 0 Then
                Return c
            End If
        Next

        Return Nothing
    End Function

    Private Function FindIfSymbolExistsInFamily(ByVal InSectionName As String, ByVal cf As Family) As FamilySymbol
        'basically does it exist in PROJECT not in the working library
        Dim doc As Document = modGlobal.pApplication.ActiveUIDocument.Document
        ' Or evaluates both sides, and either one being Nothing returns Nothing.
        If cf Is Nothing Or doc Is Nothing Then Return Nothing
        'now loop through all of the members of that family to find what symbol
        Dim cfSymbols As ISet(Of ElementId) = cf.GetFamilySymbolIds()
        For Each elId As ElementId In cfSymbols
            Dim fSym As FamilySymbol = TryCast(doc.GetElement(elId), FamilySymbol)
            ' Names are trimmed and compared without case, so "W12X26 " matches "w12x26".
            If String.Compare(Trim(fSym.Name), Trim(InSectionName), True) = 0 Then
                Return fSym
            End If
        Next

        Return Nothing

    End Function
    ''' <summary>
    ''' Returns whichever type the family's id set enumerates first; it serves as the template for
    ''' new parametric types. Returns Nothing when no id resolves to a FamilySymbol.
    ''' </summary>
    Private Function GetFirstFamilySymbol(ByVal cf As Family) As FamilySymbol

        Dim doc As Document = modGlobal.pApplication.ActiveUIDocument.Document
        If cf Is Nothing Then Return Nothing
        'now loop through all of the members of that family to find what symbol
        Dim cfSymbols As ISet(Of ElementId) = cf.GetFamilySymbolIds()
        For Each elId As ElementId In cfSymbols
            Dim fSym As FamilySymbol = TryCast(doc.GetElement(elId), FamilySymbol)
            If fSym IsNot Nothing Then
                Return fSym
            End If
        Next

        Return Nothing

    End Function

    ''' <summary>
    ''' Always returns Nothing, including on success, so callers rely only on its side effects. A
    ''' missing section type, family or template type returns quietly, while exceptions such as a
    ''' duplicate name become a warning.
    ''' </summary>
    Private Function AddParametricSection(ByVal Section As rvtSection, ByVal LineType As Integer) As FamilySymbol
        'this routine adds to the project the parametric family that corresponds to the ZenleLix section name stored in Section.Name
        'the data for this ZenleLix section is contained within the ZenleLix section
        'this is only called if there are dimensions for the ZenleLix section but we dont have a Revit section
        'with that name 
        Try
            ' Without a section type there is no family to take a template from.
            If Section.Type = "" Then Return Nothing

            'the database name is independent upon the proper family type
            Dim cf As Family = FindSectionsFamily(ImperialFamilyOrParameterName(Section.Type), LineType)
            If cf Is Nothing Then Return Nothing
            'now loop through all of the members of that family to find what symbol
            Dim fSym1 As FamilySymbol = GetFirstFamilySymbol(cf)
            If fSym1 Is Nothing Then Return Nothing

            ' The new type takes the ZenleLix section name and starts with every other parameter
            ' from the template. Duplicate throws if the name is already in use, and that ends up
            ' as a warning.
            Dim fSym2 As FamilySymbol = fSym1.Duplicate(Section.Name)

            ' The new type is activated before its dimensions are set.
            If Not fSym2.IsActive Then fSym2.Activate()
            'set the parameters to the dimensions stored in the rvtSection
            ModifySectionFamilySymbolDimensions(fSym2, Section.GetParametricDimensions)

        Catch ex As Exception
            AddWarning(ex.Message, 0, "create parameteric Section")
        End Try
        Return Nothing

    End Function

    Private Function CheckSectionFamilySymbolDimensions(ByVal sym As FamilySymbol, _
                                        ByVal newDimensions As SortedDictionary(Of String, Double)) As Boolean


        ' Fixed tolerance in the units AsDouble returns. A parameter differing by more than this
        ' fails the check; for example, stored 1.0 against 1.02 differs by 0.02, so False.
        Dim Tolerance As Double = 0.010416666666666666
        For Each p1 As Parameter In sym.Parameters
            ' Names are upper-cased and mapped before lookup, so newDimensions keys must be in
            ' that mapped form for any parameter to be compared.
            Dim shortname As String = ImperialFamilyOrParameterName(UCase(p1.Definition.Name))

            If Not String.IsNullOrEmpty(shortname) AndAlso newDimensions.ContainsKey(shortname) _
                AndAlso Abs(p1.AsDouble() - newDimensions(shortname)) > Tolerance Then
                Return False
            End If
        Next

        ' Also True when no parameter name matches a key, so an unmatched symbol is left unchanged
        ' by the caller.
        Return True

    End Function

    Private Sub ModifySectionFamilySymbolDimensions(ByVal sym As FamilySymbol,
                            ByVal newDimensions As SortedDictionary(Of String, Double))
        'this actually goes in and changes alterable parameters - the other code here chooses
        'the family and symbol
        For Each p1 As Parameter In sym.Parameters


            ' Every parameter whose mapped name is a key is set, including ones already within
            ' tolerance; no tolerance applies here.
            Dim sName As String = ImperialFamilyOrParameterName(UCase(p1.Definition.Name))

            If newDimensions.ContainsKey(sName) Then
                p1.Set(newDimensions(sName))
            End If
        Next

    End Sub


End Module
