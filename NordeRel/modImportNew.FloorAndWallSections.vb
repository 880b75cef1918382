Imports Autodesk.Revit.DB

Partial Module modImportNew

#Region "Sorted material data"
    'members to hold revit material usage info


    'NOTE: other brobably should be broken down to its subtypes: RebarMaterial, MetalMaterial, GlassMaterial, etc.
#End Region

    ''' <summary>
    ''' Returns InvalidElementId when matNo is outside 1..NumberRevitMaterials or when the name is
    ''' not in m_materialsMap. matName is still set whenever the number is in range, so the caller
    ''' can report an unknown name.
    ''' </summary>
    Friend Function GetRevitMaterialIdFromMatNo(ByVal AutoDeskModel As S_Autodeskmodel, ByVal matNo As Integer, ByRef matName As String) As ElementId
        'matName is provided if the material was not defined in the model
        'this optional parameter does not need to be filled by the calling function
        GetRevitMaterialIdFromMatNo = Autodesk.Revit.DB.ElementId.InvalidElementId
        If matNo > 0 AndAlso matNo <= AutoDeskModel.NumberRevitMaterials Then
            matName = AutoDeskModel.RevitMaterials(matNo).MaterialName
            If Not String.IsNullOrEmpty(matName) AndAlso m_materialsMap.ContainsKey(matName) Then
                GetRevitMaterialIdFromMatNo = m_materialsMap(matName).Id
            End If
        End If
    End Function

    ''' <summary>
    ''' Sets the thickest layer's width and material and, for composite types, the deck layer's
    ''' profile. Returns False only on failed validation or an exception. This changes the document,
    ''' so it must run inside an open transaction.
    ''' </summary>
    Friend Function UpdateCompoundStructureLayers(ByVal RevitFloorSymbol As HostObjAttributes,
                                                   ByVal Thickness As Double,
                                                   ByVal matName As String,
                                                   ByVal composite As Boolean,
                                                   ByVal deckParameters() As rvtParameter,
                                                   ByVal logIt As Boolean) As Boolean
        'purpose: divide the floor or wall thickness evenly to its layers
        ' if the layers are empty, a four layer decks will be created
        'inputs:
        '   RevitFloorSymbol - a floor type or wall type which can have a compound structure
        '   thickness - the total section thickness
        'Outputs - the composite object possibly changed
        Try

            Dim matId As ElementId = ElementId.InvalidElementId
            If Not String.IsNullOrEmpty(matName) AndAlso m_materialsMap.ContainsKey(matName) Then
                matId = m_materialsMap(matName).Id
            End If
            Dim RevitCompoundStructure As CompoundStructure = RevitFloorSymbol.GetCompoundStructure
            Dim layers As IList(Of CompoundStructureLayer) = RevitCompoundStructure.GetLayers()
            If layers Is Nothing Then
                Dim zenlelixSectionLayer As CompoundStructureLayer = New CompoundStructureLayer()

                zenlelixSectionLayer.Function = MaterialFunctionAssignment.Structure
                zenlelixSectionLayer.Width = Thickness
                zenlelixSectionLayer.MaterialId = matId
                layers = New List(Of CompoundStructureLayer)(1)
                layers.Add(zenlelixSectionLayer)
                RevitCompoundStructure.SetLayers(layers)
                RevitFloorSymbol.SetCompoundStructure(RevitCompoundStructure)
                Return True
            End If

            'Find the index of the thickest (probably structural) layer in composite structures, 
            ' or the index of the thickest layer in non-composite structures
            Dim structIdx As Integer = RevitDBUtils.GetIndexOfThickestLayer(layers)
            Dim thicknessChanged As Boolean = False
            'In composite structures width is leveled by the 4 decks slabs thick layer
            If composite Then
                ' Composite layers are set to slab thickness plus rib height (deckParameters(2) is
                ' the same value used as deck height at 255), e.g. 0.33 + 0.25 = 0.58. The 0.01
                ' tolerance, in document internal units, keeps rounding noise from rewriting the
                ' layer.
                If Math.Abs(layers(structIdx).Width - (Thickness + deckParameters(2).DValue)) > 0.01 Then
                    layers(structIdx).Width = Thickness + deckParameters(2).DValue
                    thicknessChanged = True
                End If
            Else
                If Math.Abs(layers(structIdx).Width - Thickness) > 0.01 Then
                    layers(structIdx).Width = Thickness
                    thicknessChanged = True
                End If
            End If

            'set material
            Dim matChanged As Boolean = False
            ' An unknown or empty material name leaves the layer's existing material in place. It
            ' is never cleared.
            If matId <> ElementId.InvalidElementId AndAlso layers(structIdx).MaterialId <> matId Then
                layers(structIdx).MaterialId = matId
                matChanged = True
            End If

            'set deck profile if required
            Dim deckIndex As Integer = If(composite, GetIndexOfDeckLayer(layers), -1)
            Dim deckChanged As Boolean = False
            If deckIndex <> -1 Then
                ' Argument order (width, spacing, height, radius) must match the construction at
                ' 257, or keys never equal those in AvailabledeckProfilesMap.
                Dim ZENLELIXDeckParameters As New CydeRenGeom.DeckProfileParameters(deckParameters(3).DValue,
                                           deckParameters(5).DValue,
                                           deckParameters(2).DValue,
                                           deckParameters(4).DValue)
                'deck section needs to change ?
                Dim targetDeck As CydeRenGeom.DeckProfileParameters
                ' A current profile without non-zero hr, wr and Sr counts as different, so it is
                ' replaced whenever a matching profile exists.
                If (Not GetDeckProfileParameters(CType(GetElementFromRevitID(layers(deckIndex).DeckProfileId), FamilySymbol), targetDeck)) OrElse
                    ZENLELIXDeckParameters <> targetDeck Then
                    ' The map only gains profiles in ImportGetZENLELIXFloorCompositeDecks, so that
                    ' must run first for new deck values to be found. Otherwise the deck layer is
                    ' left as it is.
                    If AvailabledeckProfilesMap.ContainsKey(ZENLELIXDeckParameters) Then
                        Dim RevitProfileType As FamilySymbol = AvailabledeckProfilesMap.Item(ZENLELIXDeckParameters)
                        ' If the assignment throws, deckChanged stays False, so that change alone
                        ' does not trigger SetLayers.
                        Try
                            layers(deckIndex).DeckProfileId = RevitProfileType.Id
                            deckChanged = True
                        Catch ex As Exception
                        End Try
                        RevitCompoundStructure.IsLayerValid(deckIndex, layers(deckIndex))
                    End If
                End If
            End If

            'set layers if changed
            If thicknessChanged = False And matChanged = False And deckChanged = False Then
                Return True
            End If
            ' Layers are set on the local CompoundStructure copy. The type itself only changes at
            ' 134, after IsValid passes.
            RevitCompoundStructure.SetLayers(layers)

            Dim failLayerAndError As IDictionary(Of Integer, CompoundStructureError) = Nothing
            Dim warnLayerAndError As IDictionary(Of Integer, Integer) = Nothing

            Dim gotValid As Boolean = RevitCompoundStructure.IsValid(pApplication.ActiveUIDocument.Document,
                                                        failLayerAndError, warnLayerAndError)
            ' When validation fails, only failures are reported, and only the first one. Warnings
            ' in warnLayerAndError are not looked at.
            If gotValid = True Then
                RevitFloorSymbol.SetCompoundStructure(RevitCompoundStructure)
            Else
                'get back the reason
                If failLayerAndError.Count > 0 Then
                    Dim errorReason As String = ""
                    Select Case failLayerAndError.First().Value
                        Case CompoundStructureError.CoreTooThin
                            errorReason = "because the core is too thin"
                        Case CompoundStructureError.InvalidMaterialId
                            errorReason = "due to invalid material id"
                        Case CompoundStructureError.InvalidProfileId
                            errorReason = "due to invalid deck profile id"
                        Case CompoundStructureError.MembraneTooThick
                            errorReason = "due to membrane too thick"
                        Case CompoundStructureError.NonmembraneTooThin
                            errorReason = "because a non membrane too thin"
                        Case CompoundStructureError.OuterLayerTooThin
                            errorReason = "because the outer layer is too thin"
                        Case CompoundStructureError.ZeroThicknessLayer
                            errorReason = "because layer thickness can't be zero"
                        ' Error codes not listed give an empty reason, but the warning is still
                        ' raised.
                        Case Else
                            errorReason = ""
                    End Select
                    AddWarning(errorReason, RevitFloorSymbol.Id.IntegerValue, "Unable to set compound object layers ")
                    Return False
                End If
            End If

            If logIt Then
                If matChanged Then
                    LogChange("Redefined layers material for " + RevitFloorSymbol.Name, RevitFloorSymbol.Id, "")
                End If
                If deckChanged Then
                    LogChange("Redefined layers deck profile for " + RevitFloorSymbol.Name, RevitFloorSymbol.Id, "")
                End If
                If thicknessChanged Then
                    LogChange("Redefined layers thickness for " + RevitFloorSymbol.Name, RevitFloorSymbol.Id, "")
                End If
            End If

        Catch ex As Exception
            ' Any exception is reported against the type id, and False is returned with the type
            ' unchanged.
            AddWarning(ex.Message, RevitFloorSymbol.Id.IntegerValue, "Unable to set compound object layers ")
            Return False
        End Try

        Return True

    End Function

    Private Function GetElementFromRevitID(ByVal inId As ElementId) As Element
        Return pApplication.ActiveUIDocument.Document.GetElement(inId)
    End Function

    ''' <summary>
    ''' Fills answer only from parameters named hr, rr, wr and Sr, and leaves the other fields as
    ''' they were. Radius is not required, since a three-sided deck may have r = 0. Returns True
    ''' only when height, width and spacing are all non-zero.
    ''' </summary>
    Private Function GetDeckProfileParameters(ByVal deckProfile As FamilySymbol, ByRef answer As CydeRenGeom.DeckProfileParameters) As Boolean
        Dim param As Parameter
        For Each param In deckProfile.Parameters
            Dim paramName As String = param.Definition.Name
            Try
                Select Case paramName
                    Case "hr"
                        answer.Height = param.AsDouble
                    Case "rr"
                        answer.Radius = param.AsDouble
                    Case "wr"
                        answer.Width = param.AsDouble
                    Case "Sr"
                        answer.Spacing = param.AsDouble
                    Case Else
                End Select
            Catch ex As Exception
            End Try
        Next
        Return answer.Height <> 0 AndAlso answer.Width <> 0 AndAlso answer.Spacing <> 0
    End Function

    Friend Sub ImportGetZENLELIXFloorSections(ByVal AutodeskModel As S_Autodeskmodel, ByVal logIt As Boolean)
        Dim DumpTotEtabsSectionNames As Integer
        Dim DumpEtabsSectionNames As String() = Nothing
        Dim matnames As String() = Nothing
        Dim thicknesses As Double() = Nothing
        Dim DummySection As rvtSection() = Nothing
        'Store in an array ETABS Section Names
        'Note: Two building elements can share the same section
        'Two ETABS sections can share the same profile
        FillETABSSectionNameFloor(AutodeskModel, DumpTotEtabsSectionNames, DumpEtabsSectionNames, DummySection, matnames, thicknesses)
        'In this procedure, we are not interested in multiplicity
        ZENLELIXFloorSectionXRefrence = New SortedDictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        ' The section arrays are 1-based, and index 0 is unused.
        For i As Integer = 1 To DumpTotEtabsSectionNames
            Dim ZENLELIXSectionName As String = DumpEtabsSectionNames(i)
            Try
                ' Each name maps to itself. The comparer is case-insensitive, so names differing
                ' only in case share one entry.
                ZENLELIXFloorSectionXRefrence(ZENLELIXSectionName) = ZENLELIXSectionName
                ' Sections with zero or negative thickness stay in the cross-reference but do not
                ' update a floor type.
                If thicknesses(i) > 0 And AvailableFloorTypes.ContainsKey(ZENLELIXSectionName) Then
                    UpdateOneFloorSection(AvailableFloorTypes(ZENLELIXSectionName), DummySection(i), matnames(i), thicknesses(i), logIt)
                End If
            Catch ex As Exception
                AddWarning(ex.Message, 0, "identify Revit families for ZenleLix floor section name " + ZENLELIXSectionName)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' This creates one deck profile per distinct set of deck values, named after the section plus
    ''' " DECK".
    ''' </summary>
    Friend Sub ImportGetZENLELIXFloorCompositeDecks(ByVal AutoDeskModel As S_Autodeskmodel)
        Dim RevitProfileType As FamilySymbol
        Dim Prtyp As FamilySymbol
        Dim para As Parameter
        Dim RevitDeckSection As String
        'Purpose: for each ZenleLix floor section, create a Revit profile
        'If the profile has not been created yet
        'Note: we don't group similar decks together
        If AvailabledeckProfilesMap.Count = 0 Then Exit Sub
        For i As Integer = 1 To AutoDeskModel.NumberRevitFloors
            ' Only sections with exactly six parameters carry deck data. Parameters 2 to 5 are
            ' read below.
            If (AutoDeskModel.RevitFloors(i).IsOpening = False) AndAlso (AutoDeskModel.RevitFloors(i).Section.NumberParameters = 6) Then
                Try
                    'Deck profiles first found in database A3 and up
                    Dim hasFloorObjectNumber As Boolean = (EXRFileVersionNumber > 3) Or (AutoDeskModel.FloorAreaObjectNo(i) > 0)
                    RevitDeckSection = AutoDeskModel.RevitFloors(i).Section(hasFloorObjectNumber)

                    With AutoDeskModel.RevitFloors(i).Section
                        'Notes: deck profiles are not NECESSARILY a composite deck
                        'They have also been used for Revit Wall floor Sections types
                        Dim deckWidth As Double = .Parameters(3).DValue
                        Dim deckSpacing As Double = .Parameters(5).DValue
                        Dim deckHeight As Double = .Parameters(2).DValue
                        Dim deckRadius As Double = .Parameters(4).DValue
                        Dim ZENLELIXDeckParameters As New CydeRenGeom.DeckProfileParameters(deckWidth,
                                                                        deckSpacing,
                                                                        deckHeight,
                                                                        deckRadius)

                        'This ZenleLix Deck section name is unique (Not groupnig by similar models of deck types)
                        If Not AvailabledeckProfilesMap.ContainsKey(ZENLELIXDeckParameters) Then

                            'take the first available deck profile as a template,
                            ' its deck profile parameters will be replaced by ZENLELIX values
                            Prtyp = AvailabledeckProfilesMap.Values.First
                            Dim currName As String = Prtyp.Name
                            'new deck profile named after the ZenleLix section
                            Dim newDeckName As String = RevitDeckSection + " DECK"
                            'Duplicate it
                            RevitProfileType = CType(Prtyp.Duplicate(newDeckName), FamilySymbol)
                            If RevitProfileType Is Nothing Then Continue For
                            'Set r, w and s (rib spacing) & sr equal to typical model table values.
                            'NOTE: We have the assumption that a 3-Sided deck (ETABS profile 8) has r=0
                            For Each para In RevitProfileType.Parameters
                                Dim paramName As String = para.Definition.Name
                                Try
                                    Select Case paramName
                                        Case "hr"
                                            para.Set(deckHeight)
                                        Case "rr"
                                            para.Set(deckRadius)
                                        Case "wr"
                                            para.Set(deckWidth)
                                        Case "Sr"
                                            para.Set(deckSpacing)
                                        Case Else
                                    End Select
                                Catch ex As Exception
                                End Try
                            Next
                            ' Registering the profile lets later floors with equal deck values
                            ' reuse it instead of duplicating again.
                            AvailabledeckProfilesMap(ZENLELIXDeckParameters) = RevitProfileType
                        End If
                    End With
                Catch ex As Exception
                    AddWarning(ex.Message, 0, "create Revit deck profiles for ZenleLix decks sections")
                End Try
            End If
        Next

        ' Regenerate updates the new types' parameter values in the document before later steps
        ' read or reference them.
        pApplication.ActiveUIDocument.Document.Regenerate()
    End Sub

    Private Sub FillETABSSectionNameWalls(ByVal AutoDeskModel As S_Autodeskmodel,
                                          ByRef TotEtabsSectionNames As Integer,
                                          ByRef EtabsSectionNames As String(),
                                          ByRef ETABSSections As rvtSection(),
                                          ByRef MatNames As String(),
                                          ByRef Thicknesses As Double())
        'Purpose: Populate EtabsSectionNames within NumeTab names
        'and store Elen arrays
        'Return:
        '           TotEtabsSectionNames - the number of different ZenleLix section names found
        '           EtabsSectionNames    - their names (there are TotEtabsSectionNames names)
        '           ETABSSections() - the ZenleLix sections, simillar to EtabsSectionNames, but the name, and possibly
        '                             deck profile has been worked out
        '           thikness() - the thickness

        TotEtabsSectionNames = 0
        ' Arrays start with 101 slots, with index 0 unused. AddInList grows them when needed.
        ReDim EtabsSectionNames(100)
        ReDim ETABSSections(100)
        ReDim MatNames(100)
        ReDim Thicknesses(100)

        For jj As Integer = 1 To AutoDeskModel.NumberRevitWalls
            If Not AutoDeskModel.RevitWalls(jj).isOpeningProp Then
                'search if it isnt already in the list

                'for an wall, try to find the name in the Comment-ETABS-mark, or elsewhere if applicable
                Dim ZENLELIXSectionNamePara As String = ""
                If AutoDeskModel.RevitWalls(jj).Section.NumberParameters >= 1 Then
                    ZENLELIXSectionNamePara = AutoDeskModel.RevitWalls(jj).Section.Parameters(1).SValue
                End If

                Dim ZENLELIXSectionNameSym As String = AutoDeskModel.RevitWalls(jj).Section.Name
                'Set the ETABS section name as the family symbol name if the comment information is not present
                Dim ZENLELIXSectionName As String
                ' VB treats Nothing as equal to "", so a missing parameter string also falls back
                ' to the section name.
                If ZENLELIXSectionNamePara = "" Then
                    ZENLELIXSectionName = ZENLELIXSectionNameSym
                Else
                    ZENLELIXSectionName = ZENLELIXSectionNamePara
                End If
                If ZENLELIXSectionName Is Nothing Then
                    'Not available in this file version perhaps
                    ZENLELIXSectionName = "Unnamed"
                End If
                'set the material - assumimg same for each section
                Dim matNo As Integer = Math.Max(AutoDeskModel.RevitWalls(jj).MatNo, AutoDeskModel.RevitWalls(jj).Section.MatNo)
                Dim matName As String = ""
                ' Out-of-range numbers leave matName empty.
                If matNo > 0 AndAlso matNo <= AutoDeskModel.NumberRevitMaterials Then
                    matName = AutoDeskModel.RevitMaterials(matNo).MaterialName
                End If

                ' For duplicate names, only the first wall's section, material and thickness are
                ' kept.
                AddInList(ZENLELIXSectionName, AutoDeskModel.RevitWalls(jj).Section, matName, AutoDeskModel.RevitWalls(jj).Thickness, TotEtabsSectionNames, EtabsSectionNames, ETABSSections, MatNames, Thicknesses)
            End If
        Next
    End Sub

    Private Sub FillETABSSectionNameFloor(ByVal AutodeskModel As S_Autodeskmodel,
                                          ByRef TotEtabsSectionNames As Integer,
                                          ByRef EtabsSectionNames As String(),
                                          ByRef ETABSSections As rvtSection(),
                                          ByRef matNames As String(),
                                          ByRef Thicknesses As Double())
        'Purpose: Populate EtabsSectionNames within NumeTab names
        'and store Elen arrays
        'Return:
        '           TotEtabsSectionNames - the number of different ZenleLix section names found
        '           EtabsSectionNames    - their names (there are TotEtabsSectionNames names)
        '           ETABSSections() - the ZenleLix parsed sections, similar to EtabsSectionNames,
        '                             but, the name and the deck profile have been worked out

        TotEtabsSectionNames = 0
        ReDim EtabsSectionNames(100)
        ReDim ETABSSections(100)
        ReDim matNames(100)
        ReDim Thicknesses(100)
        For jj As Integer = 1 To AutodeskModel.NumberRevitFloors
            'aggregate the sections found in ZenleLix floor outlines
            'PRECAST-OUTLINES/SMALL OPENINGS-OUTLINES (Not in ETABS)
            'BEANSLAB-OUTLINES (Not in ETABS, but beam perimeters are modeled within as closed polygons)
            If (Not AutodeskModel.RevitFloors(jj).IsOpening) AndAlso
                Not IsReimportedRevitPrecastBeamSlab(AutodeskModel, AutodeskModel.RevitFloors(jj).GUIDS.RevitGUID) Then
                'search if it isnt already in the list

                'for an floor, try to find the name in the Comment-ETABS-mark, or elsewhere if applicable
                With AutodeskModel.RevitFloors(jj)
                    'set the floor material - assumimg same for each section
                    Dim matNo As Integer = Math.Max(.MatNo, .Section.MatNo)
                    Dim matName As String = ""
                    If matNo > 0 AndAlso matNo <= AutodeskModel.NumberRevitMaterials Then
                        matName = AutodeskModel.RevitMaterials(matNo).MaterialName
                    End If

                    Dim hasFloorObjectNumber As Boolean = (EXRFileVersionNumber > 3) Or (AutodeskModel.FloorAreaObjectNo(jj) > 0)
                    AddInList(.Section(hasFloorObjectNumber), .Section, matName, .Thickness, TotEtabsSectionNames, EtabsSectionNames, ETABSSections, matNames, Thicknesses)
                End With
            End If
        Next
    End Sub

    Private Sub AddInList(ByVal InName As String,
                          ByVal InSection As rvtSection,
                          ByVal matName As String,
                          ByVal InThickness As Double,
                          ByRef Tot As Integer,
                          ByRef List As String(),
                          ByRef Sections As rvtSection(),
                          ByRef matNames As String(),
                          ByRef Thicknesses As Double())

        'purpose - add the string to the list if not already present
        'input   - inname - the name to add if unique
        '        - inSection - section associated
        '        - inThickness - section thickness
        '        - range of list, input and output
        'output  - Tot - if the name is added, Tot is incremented
        '          List - the array that lists all names
        '          Sections - the sections themselves
        '          Thicknesses - the thicknesses

        For ik As Integer = 1 To Tot
            ' The first occurrence of a name wins. Later elements with the same name add nothing.
            If InName = List(ik) Then Exit Sub
        Next ik
        Tot += 1
        ' All four arrays grow together so their indexes stay aligned, e.g. Tot 101 with UBound
        ' 100 grows them to 201.
        If UBound(List) < Tot Then
            ReDim Preserve List(Tot + 100)
            ReDim Preserve Sections(Tot + 100)
            ReDim Preserve matNames(Tot + 100)
            ReDim Preserve Thicknesses(Tot + 100)
        End If
        List(Tot) = InName
        Sections(Tot) = InSection
        matNames(Tot) = matName
        Thicknesses(Tot) = InThickness

    End Sub
    Friend Sub ImportGetZENLELIXWallSections(ByVal AutoDeskModel As S_Autodeskmodel, ByVal logIt As Boolean)
        Dim DumpTotEtabsSectionNames As Integer
        Try
            Dim DumpEtabsSectionNames As String() = Nothing
            Dim DummySection As rvtSection() = Nothing
            Dim matNames As String() = Nothing
            Dim Thicknesses As Double() = Nothing
            'Store in an array ETABS Section Names
            'Note: Two building elements can share the same section
            'Two ETABS sections can share the same profile

            FillETABSSectionNameWalls(AutoDeskModel, DumpTotEtabsSectionNames, DumpEtabsSectionNames, DummySection, matNames, Thicknesses)
            'In this procedure, we are not interested in multiplicity
            ZENLELIXWallSectionXRefrence = New SortedDictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For n As Integer = 1 To DumpTotEtabsSectionNames
                Dim ZENLELIXSectionName As String = DumpEtabsSectionNames(n)
                ZENLELIXWallSectionXRefrence(ZENLELIXSectionName) = DumpEtabsSectionNames(n)
                Dim matName As String = matNames(n)
                ' Unlike floors, walls also need a material name before their type is updated.
                If Thicknesses(n) > 0 And Not String.IsNullOrEmpty(matName) And AvailableWallTypes.ContainsKey(ZENLELIXSectionName) Then
                    UpdateCompoundStructureLayers(AvailableWallTypes(ZENLELIXSectionName), Thicknesses(n), matName, False, Nothing, logIt)
                End If
            Next
        Catch ex As Exception
            AddWarning(ex.Message, 0, "identify Revit wall types for ZenleLix wall section names")
        End Try
    End Sub
    ''' <summary>
    ''' This must run before material lookups by name, since GetRevitMaterialIdFromMatNo and
    ''' UpdateCompoundStructureLayers read m_materialsMap.
    ''' </summary>
    Private Function ImportGetRevitMaterials() As Boolean
        'looking for material properties defined based on a Revit secondary material,
        'then copied to a ZenleLix object and modified  
        m_materialsMap.Clear()
        m_structuralMaterialsMap.Clear()
        m_concreteMaterialsByIdMap.Clear()
        m_concreteMaterialsByGradeMap.Clear()
        m_steelMaterialsByGradeMap.Clear()
        m_woodMaterialsByEMap.Clear()
        m_otherMaterialsByEMap.Clear()
        m_materialPropertySets.Clear()

        'store property sets first
        Dim propIds As ICollection(Of ElementId) = RevitDBUtils.GetElementsOfClass(GetType(PropertySetElement), False)
        Dim doc As Document = pApplication.ActiveUIDocument.Document

        For Each propId As ElementId In propIds
            Dim propElem As PropertySetElement = TryCast(doc.GetElement(propId), PropertySetElement)
            If propElem IsNot Nothing Then
                ' Property sets with the same name overwrite each other, and the last one read is
                ' kept.
                m_materialPropertySets(propElem.Name) = propElem
            End If
        Next

        'then map materials
        Dim matIds As ICollection(Of ElementId) = RevitDBUtils.GetElementsOfClass(GetType(Material), False)
        For Each matId As ElementId In matIds
            Dim material As Material = TryCast(doc.GetElement(matId), Material)
            If material IsNot Nothing Then
                Try
                    ' Every material is mapped by name, including non-structural ones.
                    m_materialsMap(material.Name) = material

                    Dim propElem As PropertySetElement = RetrieveMaterialPropertySetElement(material)
                    ' Materials without a property set or structural asset stay only in
                    ' m_materialsMap.
                    If propElem Is Nothing Then Continue For
                    Dim assetProp As StructuralAsset = propElem.GetStructuralAsset
                    If assetProp Is Nothing Then Continue For
                    Dim assetClass As StructuralAssetClass = assetProp.StructuralAssetClass
                    'a material in m_materialsMap has a structural type or not (like water)
                    m_structuralMaterialsMap(material.Name) = material
                    m_materialPropertySets(propElem.Name) = propElem
                    'Check if we already added this material to the model 
                    'info: material handle corresponds to material subcategory in Revit
                    Select Case assetClass
                        Case StructuralAssetClass.Concrete
                            Dim fc As Double = assetProp.ConcreteCompression
                            ' Zero-strength concrete is left out of both concrete maps. Equal
                            ' strengths share one grade key, and the last one read wins.
                            If fc = 0 Then Continue For
                            m_concreteMaterialsByIdMap(matId.IntegerValue) = material
                            m_concreteMaterialsByGradeMap(fc) = material
                        Case StructuralAssetClass.Metal
                            Dim fy As Double = assetProp.MinimumYieldStress
                            ' Equal yield stresses share one key, and the last metal read wins.
                            If fy = 0 Then Continue For
                            m_steelMaterialsByGradeMap(fy) = material
                        Case StructuralAssetClass.Wood
                            Dim young As Double = assetProp.YoungModulus.X
                            ' Wood and other materials are keyed by Young's modulus X. A value of
                            ' zero excludes the material.
                            If young = 0 Then Continue For
                            m_woodMaterialsByEMap(young) = material
                        Case Else
                            Dim young As Double = assetProp.YoungModulus.X
                            If young = 0 Then Continue For
                            m_otherMaterialsByEMap(young) = material
                    End Select
                Catch ex As Exception
                    AddWarning(ex.Message, material.Id.IntegerValue, "sort Revit materials")
                End Try

            End If
        Next
        ' This always returns True. Failures for single materials only add warnings.
        Return True
    End Function
    Friend Function GetMaterialType(ByVal material As Material) As StructuralAssetClass
        If material Is Nothing Then Return StructuralAssetClass.Undefined
        'notice that for non structural materialsMap type wuld be Undefined()
        If material.StructuralAssetId = ElementId.InvalidElementId Then
            Return StructuralAssetClass.Undefined
        End If
        Return GetMaterialType(TryCast(pApplication.ActiveUIDocument.Document.GetElement(material.StructuralAssetId), PropertySetElement))
    End Function

    Friend Function GetMaterialType(ByVal propElem As PropertySetElement) As StructuralAssetClass
        If propElem Is Nothing Then Return StructuralAssetClass.Undefined
        Dim addParam As Parameter = propElem.Parameter(BuiltInParameter.PHY_MATERIAL_PARAM_CLASS) 'structural asset class parameter
        If addParam Is Nothing Then Return StructuralAssetClass.Undefined
        Return CType(addParam.AsInteger, StructuralAssetClass)
    End Function

End Module
