' Collects Revit project content into module-level maps: deck profile types, load cases with their
' categories and natures, load combinations and trusses. It also matches imported section names to
' Revit family types for columns, beams, braces and precast slab beams. Matching tries, in order,
' an existing project type with the same name, then a family type with the same name (with a UB/UC
' prefix moved to a suffix), then loading a parametric family file and adding the section name as
' a new type, then a looser substring match. GetProjectTrusses must run before the section
' matching, because truss detection reads AllTrussesList. The floor and wall comparison functions
' decide whether an existing Revit type matches an imported one by the material and thickness of
' its thickest layer and, for decks, by the deck profile.
Option Strict Off
Option Explicit On

Imports Autodesk.Revit
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Structure
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.UI.Selection
Imports NordeRel.CydeRenGeom

Partial Module modImportNew

    ''' <summary>
    ''' Loads the family file into the active document and returns its type names, trimmed, in a
    ''' sorted set. Returns Nothing when the name is empty, the file does not exist, there is no
    ''' document, or LoadFamily returns False or gives no family. Callers treat Nothing as "family
    ''' not available".
    ''' </summary>
    Private Function LoadEntireFamilyAndGetTypes(filename As String) As SortedSet(Of String)
        If String.IsNullOrEmpty(filename) OrElse IO.File.Exists(filename) = False Then Return Nothing
        Dim revitDoc As Document = pApplication.ActiveUIDocument.Document
        If revitDoc Is Nothing Then Return Nothing
        Dim revitFamily As Family = Nothing
        If revitDoc.LoadFamily(filename, revitFamily) = False OrElse revitFamily Is Nothing Then Return Nothing
        ' The ordinal ignore-case comparer means names such as "W10X12" and "w10x12 " end up as
        ' one entry after trimming. Later Add calls on this set also ignore case.
        Dim familyTypes As New SortedSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim symbols = revitFamily.GetFamilySymbolIds
        For Each smbl In symbols
            Dim revitSymbol = TryCast(revitDoc.GetElement(smbl), FamilySymbol)
            If Not revitSymbol Is Nothing Then familyTypes.Add(Trim(revitSymbol.Name))
        Next
        Return familyTypes
    End Function

    ''' <summary>
    ''' Rebuilds AvailabledeckProfilesMap in two passes. A family named exactly "Form
    ''' Deck_Composite" (case ignored) wins outright. Otherwise, if any family name contains
    ''' "Composite" but not "Non", only such families are used. If neither holds, every deck family
    ''' is used. Example: with "Non-Composite Deck" and "Composite Deck", only "Composite Deck"
    ''' types are mapped. With only "Non-Composite Deck", its types are mapped.
    ''' </summary>
    Private Sub GetProjectDeckProfiles()
        Dim revitdoc As Document = pApplication.ActiveUIDocument.Document
        If revitdoc Is Nothing Then Return
        AvailabledeckProfilesMap.Clear()
        Dim revitFamilies = GetFamiliesOfCat(BuiltInCategory.OST_FormDeckProfiles)
        Dim compositeDeckPresent As Boolean = False
        Dim formDeckCompositePresent As Boolean = False
        ' The first pass only sets the two flags. It stops at the exact "Form Deck_Composite" name
        ' because no other family can change the outcome after that.
        For Each rFamily As Family In revitFamilies
            If Not rFamily Is Nothing Then
                Dim fName$ = rFamily.Name
                If String.Compare(fName, "Form Deck_Composite", True) = 0 Then
                    formDeckCompositePresent = True
                    compositeDeckPresent = True
                    Exit For
                ElseIf fName.IndexOf("Composite", StringComparison.CurrentCultureIgnoreCase) <> -1 Then
                    If fName.IndexOf("Non", StringComparison.CurrentCultureIgnoreCase) = -1 Then compositeDeckPresent = True
                End If
            End If
        Next
        For Each revitFamily As Family In revitFamilies
            If Not revitFamily Is Nothing Then
                Dim familyName$ = revitFamily.Name
                ' When the exact composite family exists, every other family is skipped here.
                If formDeckCompositePresent = False OrElse String.Compare(familyName, "Form Deck_Composite", True) = 0 Then
                    Dim isComposite As Boolean = (familyName.IndexOf("Composite", StringComparison.CurrentCultureIgnoreCase) <> -1 AndAlso familyName.IndexOf("Non", StringComparison.CurrentCultureIgnoreCase) = -1)
                    If compositeDeckPresent = False OrElse isComposite Then
                        Dim symbols = revitFamily.GetFamilySymbolIds
                        For Each symbol In symbols
                            Dim revitSymbol = TryCast(revitdoc.GetElement(symbol), FamilySymbol)
                            If Not revitSymbol Is Nothing Then
                                ' The map is keyed by the profile's parameter values. If two
                                ' symbols read the same values, the one met later replaces the
                                ' earlier one. Symbols whose parameters cannot be read are left
                                ' out.
                                Dim dParams = New DeckProfileParameters(0, 0, 0, 0)
                                If GetDeckProfileParameters(revitSymbol, dParams) Then AvailabledeckProfilesMap(dParams) = revitSymbol
                            End If
                        Next
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Refreshes the category maps first, because the loop below resolves subcategory ids through
    ''' m_LoadCaseCategorByIds. A later load case with a duplicate name replaces the earlier one in
    ''' m_LoadCaseIds.
    ''' </summary>
    Private Sub GetProjectLoadCases()
        GetProjectLoadCaseCategories()
        m_loadNatureIds.Clear()
        m_LoadCaseIds.Clear()
        Dim revitIds = GetElementsOfClass(GetType(LoadCase), False)
        Dim revitdoc As Document = pApplication.ActiveUIDocument.Document
        For Each revitId In revitIds
            Dim lCase = TryCast(revitdoc.GetElement(revitId), LoadCase)
            If lCase Is Nothing Or String.IsNullOrEmpty(lCase.Name) Then Continue For
            m_LoadCaseIds(lCase.Name) = revitId
            Dim natureId = lCase.NatureId
            Dim categoryId = lCase.SubcategoryId
            ' When a load case has a known subcategory, its nature is stored under the category
            ' name, and the first case in each category wins. Example: two "Dead" cases with
            ' natures A then B give "Dead"→A. When there is no known subcategory, the nature is
            ' stored under the nature element's own name instead.
            If categoryId <> ElementId.InvalidElementId AndAlso m_LoadCaseCategorByIds.ContainsKey(categoryId.IntegerValue) Then
                Dim category$ = m_LoadCaseCategorByIds(categoryId.IntegerValue)
                If m_loadNatureIds.ContainsKey(category) = False Then m_loadNatureIds(category) = natureId
            ElseIf natureId <> ElementId.InvalidElementId Then
                Dim rElem = revitdoc.GetElement(natureId)
                If Not rElem Is Nothing AndAlso Not String.IsNullOrEmpty(rElem.Name) Then m_loadNatureIds(rElem.Name) = natureId
            End If
        Next
    End Sub

    ''' <summary>
    ''' Builds two maps between load case subcategories: name to id, and integer id value to name.
    ''' An exception on one subcategory is swallowed so the remaining ones are still mapped.
    ''' </summary>
    Private Sub GetProjectLoadCaseCategories()
        m_LoadCaseCategoryByNames.Clear()
        m_LoadCaseCategorByIds.Clear()
        Dim cat As Category = pApplication.ActiveUIDocument.Document.Settings.Categories.Item(BuiltInCategory.OST_LoadCases)
        If cat Is Nothing Then Return
        Dim loadCaseSubCats As CategoryNameMap = cat.SubCategories
        If loadCaseSubCats Is Nothing Then Return
        Dim eSetIterator As CategoryNameMapIterator = loadCaseSubCats.ForwardIterator
        ' Reset puts the iterator before the first item, so the first MoveNext lands on it.
        eSetIterator.Reset()
        While eSetIterator.MoveNext()
            Try
                Dim loadCaseSubCat As Category = TryCast(eSetIterator.Current, Category)
                If Not loadCaseSubCat Is Nothing Then
                    m_LoadCaseCategoryByNames(loadCaseSubCat.Name) = loadCaseSubCat.Id
                    m_LoadCaseCategorByIds(loadCaseSubCat.Id.IntegerValue) = loadCaseSubCat.Name
                End If
            Catch ex As Exception
            End Try
        End While
    End Sub

    ''' <summary>
    ''' Maps each named LoadCombination by name. Unnamed ones are skipped, and a later duplicate
    ''' name replaces the earlier entry.
    ''' </summary>
    Private Sub GetProjectLoadCombinations()
        m_LoadCombinations.Clear()
        Dim revitIds = GetElementsOfClass(GetType(LoadCombination), False)
        Dim revitdoc As Document = pApplication.ActiveUIDocument.Document
        For Each rvtId In revitIds
            Dim lCombin = TryCast(revitdoc.GetElement(rvtId), LoadCombination)
            If Not (lCombin Is Nothing OrElse String.IsNullOrEmpty(lCombin.Name)) Then m_LoadCombinations(lCombin.Name) = lCombin
        Next
    End Sub

    ''' <summary>
    ''' Caches every Truss in the document for IsATrussMember. The list must be rebuilt after
    ''' trusses change, or membership checks use stale data.
    ''' </summary>
    Private Sub GetProjectTrusses()
        AllTrussesList.Clear()
        Dim revitIds = GetElementsOfClass(GetType(Truss), False)
        Dim revitdoc As Document = pApplication.ActiveUIDocument.Document
        For Each rvtId In revitIds
            Dim trs = TryCast(revitdoc.GetElement(rvtId), Truss)
            If Not (trs Is Nothing) Then AllTrussesList.Add(trs)
        Next
    End Sub

    ''' <summary>
    ''' Scans every cached truss and stops at the first one that reports a valid host truss id for
    ''' the element, so each call costs time in proportion to the truss count.
    ''' </summary>
    Friend Function IsATrussMember(elemId As ElementId) As Boolean
        If AllTrussesList Is Nothing Then Return False
        For Each trs In AllTrussesList
            Dim trsInfo = trs.GetTrussMemberInfo(elemId)
            If Not trsInfo Is Nothing AndAlso trsInfo.hostTrussId <> ElementId.InvalidElementId Then Return True ' return True the first time we find a truss for the input elemId argument
        Next
        Return False
    End Function

    ''' <summary>
    ''' Groups section names of parametric sections by family name. Lines of type 1 go to the column
    ''' map and every other line type goes to the framing map. Reimported precast slab beams that
    ''' have parameters and a family name also go to the framing map. Lines and floors are indexed
    ''' from 1. An error on any one item is swallowed and the loop continues.
    ''' </summary>
    Private Sub SetRequiredParametricFamilyNames(AutodeskModel As modVer3.S_AutoDeskModel)
        ParametricColumnFamilyNamesInUse.Clear() : ParametricFramingFamilyNamesInUse.Clear()
        For Ln = 1 To AutodeskModel.NumberRevitLines
            Try
                Dim fType$ = ImperialFamilyOrParameterName(AutodeskModel.RevitLines(Ln).Section.Type)
                Dim tName$ = AutodeskModel.RevitLines(Ln).Section.Name
                If Not AutodeskModel.RevitLines(Ln).Section.isParametric Then
                    Continue For
                ElseIf AutodeskModel.RevitLines(Ln).LineType = 1 Then
                    If ParametricColumnFamilyNamesInUse.ContainsKey(fType) Then
                        ParametricColumnFamilyNamesInUse(fType).Add(tName)
                    Else
                        ' These sets use the default comparer, so type names that differ only in
                        ' case stay as separate entries here.
                        ParametricColumnFamilyNamesInUse(fType) = New SortedSet(Of String)() From {tName}
                    End If
                Else
                    If ParametricFramingFamilyNamesInUse.ContainsKey(fType) Then
                        ParametricFramingFamilyNamesInUse(fType).Add(tName)
                    Else
                        ParametricFramingFamilyNamesInUse(fType) = New SortedSet(Of String)() From {tName}
                    End If
                End If
            Catch ex As Exception
            End Try
        Next Ln
        For Sl = 1 To AutodeskModel.NumberRevitFloors
            Try
                ' Only floors that are really framing elements in Revit are taken. All other
                ' floors are skipped.
                If Not IsReimportedRevitPrecastBeamSlab(AutodeskModel, AutodeskModel.RevitFloors(Sl).GUIDS.RevitGUID) Then
                    Continue For
                Else
                    Dim fType$ = ImperialFamilyOrParameterName(AutodeskModel.RevitFloors(Sl).Section.Type)
                    Dim tName$ = AutodeskModel.RevitFloors(Sl).Section.Name
                    If AutodeskModel.RevitFloors(Sl).Section.NumberParameters > 0 AndAlso Not String.IsNullOrEmpty(fType) Then
                        If ParametricFramingFamilyNamesInUse.ContainsKey(fType) Then
                            ParametricFramingFamilyNamesInUse(fType).Add(tName)
                        Else
                            ParametricFramingFamilyNamesInUse(fType) = New SortedSet(Of String)() From {tName}
                        End If
                    End If
                End If
            Catch ex As Exception
            End Try
        Next Sl
    End Sub

    ''' <summary>
    ''' Clears the four Selected*Types maps and fills them with a PairStrings of family name and
    ''' type name for each new trimmed section name. Line type 1 is treated as a column, 2 as a beam
    ''' and 3 as a brace; any other type is ignored. The section dictionaries are not cleared here.
    ''' A name already in them is skipped and gets no Selected entry. A pair of empty strings marks
    ''' a section that could not be matched.
    ''' </summary>
    Friend Sub ImportGetZENLELIXSections(AutodeskModel As modVer3.S_AutoDeskModel, ByVal ZENLELIXColumnSections As SortedDictionary(Of String, modVer3.rvtSection), ByVal ZENLELIXBeamSections As SortedDictionary(Of String, modVer3.rvtSection),
                                        ByVal ZENLELIXBraceSections As SortedDictionary(Of String, modVer3.rvtSection), ByVal ZENLELIXPrecastSlabBeamSections As SortedDictionary(Of String, modVer3.rvtSection))
        SelectedColumnTypes.Clear() : SelectedBeamTypes.Clear() : SelectedBraceTypes.Clear() : SelectedPrecastSlabBeamTypes.Clear()
        For Ln = 1 To AutodeskModel.NumberRevitLines
            Try
                Dim zenlelixSectionName$ = Trim(AutodeskModel.RevitLines(Ln).Section.Name)
                Dim revitFamilyName$ = ImperialFamilyOrParameterName(AutodeskModel.RevitLines(Ln).Section.Type)
                Dim isParamFmly As Boolean = AutodeskModel.RevitLines(Ln).Section.isParametric
                Dim ltype As Integer = AutodeskModel.RevitLines(Ln).LineType
                ' A line whose Revit element belongs to a truss is treated as a brace whatever its
                ' stored line type. This depends on GetProjectTrusses having run.
                If IsReimportedRevitTrussMember(AutodeskModel.RevitLines(Ln).GUIDS.RevitGUID) = True Then
                    ltype = 3
                End If
                Select Case ltype
                    Case 1
                        If ZENLELIXColumnSections.ContainsKey(zenlelixSectionName) = False Then
                            ZENLELIXColumnSections(zenlelixSectionName) = AutodeskModel.RevitLines(Ln).Section
                            Dim actualName$ = Nothing
                            ' The first, exact lookup checks project types by name and then loaded
                            ' family types, ignoring case. If that fails, a parametric section
                            ' causes its family to be loaded and the section name added as a type.
                            ' Any other section falls back to the loose containment match.
                            Dim column_Nm As String = GetFamilyFromSectionName(AvailableColumnFamilies, ProjectColumnFamilyTypesByType, zenlelixSectionName, True, actualName)
                            If Not column_Nm Is Nothing Then
                                SelectedColumnTypes(zenlelixSectionName) = New PairStrings(column_Nm, actualName)
                            ElseIf isParamFmly Then
                                column_Nm = GetParametricTypeCapitalization(revitFamilyName, AvailableColumnFamilies)
                                If AddParametricTypeToAvailableTypes(column_Nm, zenlelixSectionName, 1, AvailableColumnFamilies) Then
                                    SelectedColumnTypes(zenlelixSectionName) = New PairStrings(column_Nm, zenlelixSectionName)
                                Else
                                    SelectedColumnTypes(zenlelixSectionName) = New PairStrings("", "")
                                End If
                            Else
                                column_Nm = GetFamilyFromSectionName(AvailableColumnFamilies, Nothing, zenlelixSectionName, False, actualName)
                                If Not column_Nm Is Nothing Then
                                    SelectedColumnTypes(zenlelixSectionName) = New PairStrings(column_Nm, actualName)
                                Else
                                    SelectedColumnTypes(zenlelixSectionName) = New PairStrings("", "")
                                End If
                            End If
                        End If
                    Case 2
                        If ZENLELIXBeamSections.ContainsKey(zenlelixSectionName) = False Then
                            ZENLELIXBeamSections(zenlelixSectionName) = AutodeskModel.RevitLines(Ln).Section
                            Dim actualName$ = Nothing
                            ' Beams follow the same three-step order as columns, but search the
                            ' framing families and framing project types.
                            Dim beam_Nm As String = GetFamilyFromSectionName(AvailableFramingFamilies, ProjectFramingFamilyTypesByType, zenlelixSectionName, True, actualName)
                            If Not beam_Nm Is Nothing Then
                                SelectedBeamTypes(zenlelixSectionName) = New PairStrings(beam_Nm, actualName)
                            ElseIf isParamFmly Then
                                beam_Nm = GetParametricTypeCapitalization(revitFamilyName, AvailableFramingFamilies)
                                If AddParametricTypeToAvailableTypes(beam_Nm, zenlelixSectionName, 2, AvailableFramingFamilies) Then
                                    SelectedBeamTypes(zenlelixSectionName) = New PairStrings(beam_Nm, zenlelixSectionName)
                                Else
                                    SelectedBeamTypes(zenlelixSectionName) = New PairStrings("", "")
                                End If
                            Else
                                beam_Nm = GetFamilyFromSectionName(AvailableFramingFamilies, Nothing, zenlelixSectionName, False, actualName)
                                If Not beam_Nm Is Nothing Then
                                    SelectedBeamTypes(zenlelixSectionName) = New PairStrings(beam_Nm, actualName)
                                Else
                                    SelectedBeamTypes(zenlelixSectionName) = New PairStrings("", "")
                                End If
                            End If
                        End If
                    Case 3
                        If ZENLELIXBraceSections.ContainsKey(zenlelixSectionName) = False Then
                            ZENLELIXBraceSections(zenlelixSectionName) = AutodeskModel.RevitLines(Ln).Section
                            Dim actualName$ = Nothing
                            ' Braces search the same framing families as beams. Passing line type
                            ' 3 still makes AddParametricTypeToAvailableTypes look up
                            ' FramingFamilyFilenames.
                            Dim brac_Nm As String = GetFamilyFromSectionName(AvailableFramingFamilies, ProjectFramingFamilyTypesByType, zenlelixSectionName, True, actualName)
                            If Not brac_Nm Is Nothing Then
                                SelectedBraceTypes(zenlelixSectionName) = New PairStrings(brac_Nm, actualName)
                            ElseIf isParamFmly Then
                                brac_Nm = GetParametricTypeCapitalization(revitFamilyName, AvailableFramingFamilies)
                                If AddParametricTypeToAvailableTypes(brac_Nm, zenlelixSectionName, 3, AvailableFramingFamilies) Then
                                    SelectedBraceTypes(zenlelixSectionName) = New PairStrings(brac_Nm, zenlelixSectionName)
                                Else
                                    SelectedBraceTypes(zenlelixSectionName) = New PairStrings("", "")
                                End If
                            Else
                                brac_Nm = GetFamilyFromSectionName(AvailableFramingFamilies, Nothing, zenlelixSectionName, False, actualName)
                                If Not brac_Nm Is Nothing Then
                                    SelectedBraceTypes(zenlelixSectionName) = New PairStrings(brac_Nm, actualName)
                                Else
                                    SelectedBraceTypes(zenlelixSectionName) = New PairStrings("", "")
                                End If
                            End If
                        End If
                End Select
            Catch ex As Exception
                ' A failure on one line becomes a warning, and the remaining lines are still
                ' processed.
                AddWarning(ex.Message, 0, " identify Revit families for ZenleLix section names")
            End Try
        Next Ln
        If ZENLELIXPrecastSlabBeamSections Is Nothing Then Return ' no slab-beam sections to process
        For Sl = 1 To AutodeskModel.NumberRevitFloors
            Try
                ' Only floors that are reimported precast slab beams are matched. Unlike line
                ' section names, their section names are not trimmed.
                If Not IsReimportedRevitPrecastBeamSlab(AutodeskModel, AutodeskModel.RevitFloors(Sl).GUIDS.RevitGUID) Then
                    Continue For
                Else
                    Dim zenlelixFloorSectionName = AutodeskModel.RevitFloors(Sl).Section.Name
                    Dim revitFamilyName = ImperialFamilyOrParameterName(AutodeskModel.RevitFloors(Sl).Section.Type)
                    If Not ZENLELIXPrecastSlabBeamSections.ContainsKey(zenlelixFloorSectionName) Then
                        ZENLELIXPrecastSlabBeamSections(zenlelixFloorSectionName) = AutodeskModel.RevitFloors(Sl).Section
                        ' Precast slab beams skip the name search entirely. They are always
                        ' handled as parametric framing families, with type 2.
                        Dim slab_Beam_Nm = GetParametricTypeCapitalization(revitFamilyName, AvailableFramingFamilies)
                        If AddParametricTypeToAvailableTypes(slab_Beam_Nm, zenlelixFloorSectionName, 2, AvailableFramingFamilies) Then
                            SelectedPrecastSlabBeamTypes(zenlelixFloorSectionName) = New PairStrings(slab_Beam_Nm, zenlelixFloorSectionName)
                        Else
                            SelectedPrecastSlabBeamTypes(zenlelixFloorSectionName) = New PairStrings("", "")
                        End If
                    End If
                End If
            Catch ex As Exception
                AddWarning(ex.Message, 0, " identify Revit families for ZenleLix section names")
            End Try
        Next Sl
    End Sub

    ''' <summary>
    ''' Resolves the element from its unique id string and reports whether any cached truss hosts
    ''' it. An empty id or an unknown element gives False.
    ''' </summary>
    Private Function IsReimportedRevitTrussMember(revitUniqueId As String) As Boolean
        If String.IsNullOrEmpty(revitUniqueId) Then Return False
        Dim revitframeElem = pApplication.ActiveUIDocument.Document.GetElement(revitUniqueId)
        If revitframeElem Is Nothing Then Return False
        Return IsATrussMember(revitframeElem.Id)
    End Function

    ''' <summary>
    ''' True only when the id is in the model's floor unique id index and the Revit element with
    ''' that id is in the structural framing category. In other words, the imported model holds it
    ''' as a floor while Revit holds it as framing.
    ''' </summary>
    Private Function IsReimportedRevitPrecastBeamSlab(AutodeskModel As modVer3.S_AutoDeskModel, revitUniqueId As String) As Boolean
        If String.IsNullOrEmpty(revitUniqueId) Then Return False
        If AutodeskModel.rvtFloorsUniqueIdsToIndices.ContainsKey(revitUniqueId) = False Then Return False
        Dim revitSlabElement = pApplication.ActiveUIDocument.Document.GetElement(revitUniqueId)
        If revitSlabElement Is Nothing Then Return False
        Dim revitCat = revitSlabElement.Category
        If revitCat Is Nothing Then Return False
        Return (revitCat.Id.IntegerValue = CInt(BuiltInCategory.OST_StructuralFraming))
    End Function

    ''' <summary>
    ''' Makes sure familyName has an entry of type names. If the entry is missing, the family file
    ''' is chosen by line type (1 for column files, 2 or 3 for framing files) and loaded. Then the
    ''' section name is added as a type. Returns False only when no file is found or the load fails.
    ''' In that case filename stays Nothing and LoadEntireFamilyAndGetTypes returns Nothing.
    ''' </summary>
    Private Function AddParametricTypeToAvailableTypes(familyName As String, zenlelixSectionName As String, lt As Integer, availabletypes As SortedDictionary(Of String, SortedSet(Of String))) As Boolean
        If availabletypes.ContainsKey(familyName) = False Then
            Dim filename As String = Nothing
            If lt = 1 AndAlso ColumnFamilyFilenames.ContainsKey(familyName) Then
                filename = ColumnFamilyFilenames(familyName)
            ElseIf ((lt = 2) Or (lt = 3)) AndAlso FramingFamilyFilenames.ContainsKey(familyName) Then
                filename = FramingFamilyFilenames(familyName)
            End If
            Dim zenlelixTypes = LoadEntireFamilyAndGetTypes(filename)
            If zenlelixTypes Is Nothing Then Return False
            ' Sets created by LoadEntireFamilyAndGetTypes ignore case, so a section name that
            ' differs from an existing type only in case is not added again.
            availabletypes(familyName) = zenlelixTypes
        End If
        Dim familytypes = availabletypes(familyName)
        If familytypes.Contains(zenlelixSectionName) = False Then familytypes.Add(zenlelixSectionName)
        Return True
    End Function

    ''' <summary>
    ''' Returns the existing key spelled as it appears in availabletypes when it matches the input
    ''' ignoring case, for example "W-Flange" for "w-flange". This stops the same family being added
    ''' under a second capitalization. Otherwise the input is returned unchanged.
    ''' </summary>
    Private Function GetParametricTypeCapitalization(zenlelixType$, availabletypes As SortedDictionary(Of String, SortedSet(Of String))) As String
        ' See if a name match exists that differs only in the case of one or more letters out of the total word length
        For Each existingType In availabletypes.Keys
            If String.Compare(existingType, zenlelixType, True) = 0 Then
                Return existingType
            End If
        Next
        Return zenlelixType
    End Function

    ''' <summary>
    ''' Returns the family name for the first match and sets actualName to the matched type name, or
    ''' returns Nothing. projectTypes is checked first using its own key comparer. Families are then
    ''' walked in key order, and the first family with a matching type wins.
    ''' </summary>
    Private Function GetFamilyFromSectionName(availableTypes As SortedDictionary(Of String, SortedSet(Of String)), projectTypes As SortedDictionary(Of String, FamilySymbol),
                                              selectedName$, exact As Boolean, ByRef actualName$) As String
        If Not (projectTypes Is Nothing) AndAlso projectTypes.ContainsKey(selectedName) Then
            Dim fName$ = ImperialFamilyOrParameterName(projectTypes(selectedName).Family.Name)
            actualName = selectedName
            Return fName
        End If
        For Each y In availableTypes
            Dim family$ = y.Key
            Dim names As SortedSet(Of String) = y.Value ' list of all available name types for this family
            Dim nt% = names.Count - 1
            For n = 0 To nt
                If exact Then
                    ' An exact match ignores case, so "w10x12" finds the type "W10X12".
                    If String.Compare(names(n), selectedName, True) = 0 Then
                        actualName = names(n)
                        Return family
                    ElseIf selectedName.Length > 2 AndAlso selectedName.Substring(0, 2) = "UB" AndAlso names(n).Contains("UB") Then
                        Dim trimmedType$ = selectedName.Substring(2) + "UB"
                        If String.Compare(names(n), trimmedType, True) = 0 Then
                            actualName = names(n)
                            Return family
                        Else
                            Continue For
                        End If
                    ElseIf selectedName.Length > 2 AndAlso selectedName.Substring(0, 2) = "UC" AndAlso names(n).Contains("UC") Then
                        Dim trimmedType$ = selectedName.Substring(2) + "UC"
                        If String.Compare(names(n), trimmedType, True) = 0 Then
                            actualName = names(n)
                            Return family
                        Else
                            Continue For
                        End If
                    End If
                Else
                    ' The loose match is used when exact is False. The first type name that
                    ' contains the section name and has no digit straight after it is accepted.
                    If RevitSectionNameContainsETABSName(names(n), selectedName) Then
                        actualName = names(n)
                        Return family
                    End If
                End If
            Next
        Next
        Return Nothing
    End Function

    ' The etabsName string must occur in revitName and must not be followed there by a numeric character.
    Private Function RevitSectionNameContainsETABSName(revitName$, etabsName$) As Boolean
        If String.IsNullOrEmpty(revitName) Or String.IsNullOrEmpty(etabsName) Then Return False
        If Not revitName.Contains(etabsName) Then Return False
        ' Only the first occurrence is checked. Example: with revitName "W10X12" and etabsName
        ' "W10X1", the next character is "2", which is numeric, so the result is False. With
        ' "W10X12 Beam" and "W10X12", the next character is a space, so the result is True.
        Dim n As Integer = revitName.IndexOf(etabsName)
        n += etabsName.Length
        If n = revitName.Length Then Return True
        Return Not IsNumeric(revitName(n))
    End Function

    ' Change the Revit floor thickness and structural material only to a structural material
    '    that was used in the Form>Define Shallow Floors command
    ' Note that the defined shallow floors selected here have a sectional, not overall thickness
    Friend Function UpdateOneFloorSection(RevitFloorSymbol As FloorType, EtabsSection As modVer3.rvtSection,
                                           ByVal matName As String, Thickness As Double, logIt As Boolean) As Boolean
        ' Any exception is logged as a warning against the floor type's id and gives False. The
        ' composite flag and the section parameters are passed on to
        ' UpdateCompoundStructureLayers.
        Try
            Dim isComposite = (EtabsSection.NumberParameters = 6) ' Is the parameter list from "Form>Define Shallow Floors" in the ZenleLix program
            Return UpdateCompoundStructureLayers(RevitFloorSymbol, Thickness, matName, isComposite, EtabsSection.Parameters, logIt)
        Catch ex As Exception
            AddWarning(ex.Message, RevitFloorSymbol.Id.IntegerValue, "update floor type")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Checks run in this order, and the first failure returns False: the deck flags must agree,
    ''' the thickest layer's material must match, the thickness must match within tolerance, and for
    ''' decks a deck layer must exist with an equal profile.
    ''' </summary>
    Friend Function IsIdenticalFloorTypeConstruction(AutodeskModel As modVer3.S_AutoDeskModel,
                                                     ByVal revitfloortype As FloorType, ByVal ZENLELIXFloor As modVer3.rvtFloors) As Boolean
        Dim revitfloorIsDeck As Boolean = FloorTypeIsCompositeDeck(revitfloortype)
        Dim zenlelixFloorIsDeck As Boolean = ZENLELIXFloor.isDeck
        If zenlelixFloorIsDeck <> revitfloorIsDeck Then Return False
        Dim layers = revitfloortype.GetCompoundStructure().GetLayers()
        Dim thickestLayer As Integer = GetIndexOfThickestLayer(layers)
        ' The larger of the floor and section material numbers is used. For example, floor MatNo 0
        ' and section MatNo 3 give 3.
        Dim zenlelixMatNo As Integer = Math.Max(ZENLELIXFloor.MatNo, ZENLELIXFloor.Section.MatNo)
        Dim dummy$ = ""
        Dim zenlelixMatId = GetRevitMaterialIdFromMatNo(AutodeskModel, zenlelixMatNo, dummy)
        ' If the ZenleLix material cannot be mapped to a Revit material, the material check is
        ' skipped and only thickness and deck profile decide.
        If zenlelixMatId <> ElementId.InvalidElementId AndAlso layers(thickestLayer).MaterialId <> zenlelixMatId Then Return False
        ' Only the width of the thickest layer is compared with the ZenleLix total thickness.
        ' Finish layers on the Revit type do not count towards the match.
        Dim revitFloorThickness = revitfloortype.GetCompoundStructure.GetLayers()(thickestLayer).Width
        Dim zenlelixFloorThickness = ZENLELIXFloor.TotalThickness
        ' tol = 0.25/12/2 ≈ 0.0104, which is one eighth of an inch in Revit's internal feet.
        ' Example: widths 0.5 and 0.51 differ by 0.01, which is below tol, so they match.
        Dim tol As Double = 0.25 / 12 / 2
        If (Math.Abs(revitFloorThickness - zenlelixFloorThickness) >= tol) Then Return False
        If Not zenlelixFloorIsDeck Then Return True ' Both the Revit and ZenleLix floor are not a deck system
        Dim idx_deck_layer As Integer = GetIndexOfDeckLayer(layers)
        ' A ZenleLix deck floor cannot match a Revit floor type that has no deck layer.
        If idx_deck_layer = -1 Then Return False ' No deck profile is present in a Revit floor
        ' The final <> compares DeckProfileParameters values. This argument order therefore
        ' decides which section parameter is compared with which value read from the Revit
        ' profile.
        Dim zenlelixDeckProfile = New DeckProfileParameters(ZENLELIXFloor.Section.Parameters(3).DValue, ZENLELIXFloor.Section.Parameters(5).DValue,
                                                           ZENLELIXFloor.Section.Parameters(2).DValue, ZENLELIXFloor.Section.Parameters(4).DValue)
        Dim revitdeckProfile As DeckProfileParameters = Nothing
        Dim idsProfile = layers(idx_deck_layer).DeckProfileId
        ' If the profile's parameters cannot be read, the types are treated as different.
        If GetDeckProfileParameters(DirectCast(GetElementFromRevitID(idsProfile), FamilySymbol), revitdeckProfile) = False Then Return False
        If zenlelixDeckProfile <> revitdeckProfile Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Uses the same material and thickness rules as the floor check, with the same tolerance, but
    ''' has no deck step.
    ''' </summary>
    Friend Function IsIdenticalWallTypeConstruction(AutodeskModel As modVer3.S_AutoDeskModel, ByVal revitWalltype As WallType, ByVal ZENLELIXWall As modVer3.rvtWalls) As Boolean
        Dim layers = revitWalltype.GetCompoundStructure().GetLayers()
        Dim thickestLayer As Integer = GetIndexOfThickestLayer(layers)
        Dim csimatnum As Integer = Math.Max(ZENLELIXWall.MatNo, ZENLELIXWall.Section.MatNo)
        Dim dummy$ = ""
        Dim csimatid = GetRevitMaterialIdFromMatNo(AutodeskModel, csimatnum, dummy)
        If csimatid <> ElementId.InvalidElementId AndAlso layers(thickestLayer).MaterialId <> csimatid Then Return False
        Dim revitWallThickness As Double = revitWalltype.GetCompoundStructure.GetLayers()(thickestLayer).Width
        Dim zenlelixWallThickNess As Double = ZENLELIXWall.Thickness
        Dim tol As Double = 0.25 / 12 / 2
        If Math.Abs(revitWallThickness - zenlelixWallThickNess) >= tol Then Return False
        Return True
    End Function

End Module
