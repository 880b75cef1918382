' Builds the shared lookup tables that an import reads before it creates elements in the open
' Revit document: levels by elevation, materials, floor and wall types, column and framing family
' types, and load data. ImportInitialize fills them in a fixed order, because later steps read
' tables filled by earlier ones. For columns and then framing, GetAllFamilyNamesAndTypes merges
' the types already in the project with the type names listed in library catalog files. It loads
' any required parametric family whose types are missing, all inside one transaction, and then
' picks a default type. The import is refused (False) when the model has lines but no column or
' framing type can be found.
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Structure
Imports NordeRel.CydeRenGeom
Imports System.IO

Partial Friend Module modImportNew
#Region "Internal Variables"

    ''' <summary>
    ''' Family name to type names, as returned by GetAllFamilyNamesAndTypes: project types, plus
    ''' catalog types, plus types of families loaded during initialization.
    ''' </summary>
    Friend AvailableColumnFamilies As SortedDictionary(Of String, SortedSet(Of String))
    Friend AvailableFramingFamilies As SortedDictionary(Of String, SortedSet(Of String))
    Friend AvailableFloorTypes As SortedDictionary(Of String, FloorType)
    Friend DefaultSlabFloorType As FloorType
    Friend DefaultDeckFloorType As FloorType
    Friend AvailableWallTypes As SortedDictionary(Of String, WallType)
    Friend StatusForm As ETABsExportNewModelForm
    Friend ZENLELIXFloorSectionXRefrence As SortedDictionary(Of String, String)
    Friend ZENLELIXWallSectionXRefrence As SortedDictionary(Of String, String)
    Friend MappedColumns As SortedDictionary(Of Integer, modVer3.strMappingObject)
    Friend MappedBeams As SortedDictionary(Of Integer, modVer3.strMappingObject)
    Friend MappedBraces As SortedDictionary(Of Integer, modVer3.strMappingObject)
    Friend MappedFloors As SortedDictionary(Of Integer, modVer3.strMappingObject)
    Friend MappedWalls As SortedDictionary(Of Integer, modVer3.strMappingObject)
    ''' <summary>
    ''' Set ByRef by GetAllFamilyNamesAndTypes to the first project type in PairStrings order. It
    ''' stays Nothing when the category has no types even after loading.
    ''' </summary>
    Friend defaultColumnType As FamilySymbol = Nothing
    Friend defaultFramingType As FamilySymbol = Nothing

    Friend AvailabledeckProfilesMap As New SortedDictionary(Of DeckProfileParameters, FamilySymbol)(New FourDoublesCompare())


    ''' <summary>
    ''' Keys are compared ignoring case, so "Concrete" and "CONCRETE" resolve to the same entry.
    ''' </summary>
    Friend m_materialsMap As New SortedDictionary(Of String, Material)(StringComparer.OrdinalIgnoreCase)
    Friend m_structuralMaterialsMap As New SortedDictionary(Of String, Material)(StringComparer.OrdinalIgnoreCase)
    Friend m_concreteMaterialsByIdMap As New SortedDictionary(Of Integer, Material)
    Friend m_concreteMaterialsByGradeMap As New SortedDictionary(Of Double, Material)(New cMaterialGradeCompare())
    Friend m_steelMaterialsByGradeMap As New SortedDictionary(Of Double, Material)(New CydeRenGeom.cMaterialGradeCompare())
    Friend m_woodMaterialsByEMap As New SortedDictionary(Of Double, Material)(New cMaterialGradeCompare())
    Friend m_otherMaterialsByEMap As New SortedDictionary(Of Double, Material)(New cMaterialGradeCompare())

    Friend m_materialPropertySets As New SortedDictionary(Of String, PropertySetElement)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Keyed by Level.ProjectElevation, with key equality decided by cLevelElevCompare;
    ''' GetProjectLevels refills it from scratch.
    ''' </summary>
    Friend levelsDictionary As New SortedDictionary(Of Double, Level)(New cLevelElevCompare())
    Friend SAP2000levelCutoffs As New SortedDictionary(Of Double, Double)(New cLevelElevCompare())
    Friend m_loadNatureIds As New SortedDictionary(Of String, ElementId)
    Friend m_LoadCaseCategoryByNames As New SortedDictionary(Of String, ElementId)(StringComparer.OrdinalIgnoreCase)
    Private m_LoadCaseCategorByIds As New SortedDictionary(Of Integer, String)
    Friend m_LoadCaseIds As New SortedDictionary(Of String, ElementId)(StringComparer.OrdinalIgnoreCase)
    Friend m_LoadCombinations As New SortedDictionary(Of String, LoadCombination)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Family name to family file path. The catalog read for a family is the same path with its
    ''' extension changed to .txt.
    ''' </summary>
    Friend ColumnFamilyFilenames As New SortedDictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Friend FramingFamilyFilenames As New SortedDictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Used only when the project holds no type of the category: the family under this name is then
    ''' loaded whole from the library, if the library lists it.
    ''' </summary>
    Private DefaultParametricColumnFamilyName As String = "Concrete-Rectangular-Column" 'default familes if nothing else found
    Private DefaultParametricFramingFamilyName As String = "Concrete-Rectangular Beam"
    ''' <summary>
    ''' Family name to the type names the import needs from that family. GetAllFamilyNamesAndTypes
    ''' loads a family from the library when these types are not already known.
    ''' </summary>
    Private ParametricColumnFamilyNamesInUse As New SortedDictionary(Of String, SortedSet(Of String))(StringComparer.OrdinalIgnoreCase)
    Private ParametricFramingFamilyNamesInUse As New SortedDictionary(Of String, SortedSet(Of String))(StringComparer.OrdinalIgnoreCase)

    Friend SelectedColumnTypes As New SortedDictionary(Of String, PairStrings)(StringComparer.OrdinalIgnoreCase) 'maps ZenleLix sectionname to Revit familyname/typename
    Friend SelectedBeamTypes As New SortedDictionary(Of String, PairStrings)(StringComparer.OrdinalIgnoreCase)
    Friend SelectedBraceTypes As New SortedDictionary(Of String, PairStrings)(StringComparer.OrdinalIgnoreCase)
    Friend SelectedPrecastSlabBeamTypes As New SortedDictionary(Of String, PairStrings)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Keyed by family/type pair. GetAllFamilyNamesAndTypes never fills it; it fills only the
    ''' by-type and dimension maps below.
    ''' </summary>
    Friend ProjectColumnFamilyTypesByFamily As New SortedDictionary(Of PairStrings, FamilySymbol)(New PairStringsCompare())
    ''' <summary>
    ''' Keyed by type name alone, so when two families share a type name, the first family walked
    ''' wins. GetProjectSectionTypes replaces this map and the dimension map with new instances
    ''' rather than clearing them.
    ''' </summary>
    Friend ProjectColumnFamilyTypesByType As New SortedDictionary(Of String, FamilySymbol)(StringComparer.OrdinalIgnoreCase)
    Friend ProjectColumnFamilyTypeDimensions As New SortedDictionary(Of PairStrings, PairDoubles)(New PairStringsCompare())

    Friend ProjectFramingFamilyTypesByFamily As New SortedDictionary(Of PairStrings, FamilySymbol)(New PairStringsCompare())
    Friend ProjectFramingFamilyTypesByType As New SortedDictionary(Of String, FamilySymbol)(StringComparer.OrdinalIgnoreCase)
    Friend ProjectFramingFamilyTypeDimensions As New SortedDictionary(Of PairStrings, PairDoubles)(New PairStringsCompare())


    Private AllTrussesList As New List(Of Truss)

#End Region

#Region "Initialization"

    ''' <summary>
    ''' The order matters: the parametric-name and library-scan steps run before each merge because
    ''' the merge reads ParametricColumnFamilyNamesInUse and ColumnFamilyFilenames (and their
    ''' framing counterparts).
    ''' </summary>
    Friend Function ImportInitialize(AutodeskModel As S_AutoDeskModel) As Boolean
        RevitDBUtils.ImportSetLibraryPath(pApplication.Application)
        GetProjectLevels()

        ImportGetRevitMaterials()


        RevitDBUtils.GetProjectFloorTypes()
        RevitDBUtils.GetProjectWallTypes()

        SetRequiredParametricFamilyNames(AutodeskModel)

        RevitDBUtils.GetColumnFamilyNamesInLibrary()
        AvailableColumnFamilies = GetAllFamilyNamesAndTypes(BuiltInCategory.OST_StructuralColumns, _
           ProjectColumnFamilyTypesByType, ProjectColumnFamilyTypeDimensions, ParametricColumnFamilyNamesInUse, _
           defaultColumnType)
        ' An empty model (NumberRevitLines = 0) continues even without a default column type.
        ' "And" evaluates both operands.
        If defaultColumnType Is Nothing And AutodeskModel.NumberRevitLines > 0 Then
            MsgBox("Unable to import because there are no column types in the project.")
            Return False
        End If
        ' Revit requires an open transaction to activate a family symbol, and a symbol must be
        ' active before instances of it are placed. The transaction takes the type's name.
        If (defaultColumnType IsNot Nothing) AndAlso (Not defaultColumnType.IsActive) Then
            Dim tx As New Transaction(pApplication.ActiveUIDocument.Document, defaultColumnType.Name)
            tx.Start()
            defaultColumnType.Activate()
            tx.Commit()
        End If


        RevitDBUtils.GetFramingFamilyNamesInLibrary()
        AvailableFramingFamilies = GetAllFamilyNamesAndTypes(BuiltInCategory.OST_StructuralFraming, ProjectFramingFamilyTypesByType, _
        ProjectFramingFamilyTypeDimensions, ParametricFramingFamilyNamesInUse, defaultFramingType)
        If defaultFramingType Is Nothing And AutodeskModel.NumberRevitLines > 0 Then
            MsgBox("Unable to import because there are no framing types in the project or the libraries.")
            Return False
        End If
        If (defaultFramingType IsNot Nothing) AndAlso (Not defaultFramingType.IsActive) Then
            Dim tx As New Transaction(pApplication.ActiveUIDocument.Document, defaultFramingType.Name)
            tx.Start()
            defaultFramingType.Activate()
            tx.Commit()
        End If

        ' The deck profile, load and truss gathering runs only after both family checks have
        ' passed.
        GetProjectDeckProfiles()
        GetProjectLoadCases()
        GetProjectLoadCombinations()
        GetProjectTrusses()


        Return True

    End Function

#End Region

    ''' <summary>
    ''' Two levels that the comparer treats as equal elevations share one key, and the last one
    ''' enumerated replaces the earlier one.
    ''' </summary>
    Private Sub GetProjectLevels()
        'start with the elements
        levelsDictionary.Clear()
        Dim projectLevels As ICollection(Of ElementId) = RevitDBUtils.GetElementsOfClass(GetType(Level), False)
        Dim doc = pApplication.ActiveUIDocument.Document
        For Each id As ElementId In projectLevels
            Dim Plevel As Level = TryCast(doc.GetElement(id), Level)
            If Plevel IsNot Nothing Then
                Dim key As Double = Plevel.ProjectElevation
                levelsDictionary(key) = Plevel
            End If
        Next
    End Sub

#Region "Family Name Collecting"
    ''' <summary>
    ''' Merges three sources into one family-to-types map: project types grouped by family, catalog
    ''' type names, and types of parametric families loaded here. It also rebuilds the ByRef by-type
    ''' and dimension maps and picks defaultType. Example: a required family absent from the project
    ''' whose catalog lists {"300x300","400x400"} is skipped if the import needs only "300x300". If
    ''' it needs "500x500", only the symbol "300x300" (first in sorted order) is loaded from the
    ''' file.
    ''' </summary>
    Private Function GetAllFamilyNamesAndTypes(which As BuiltInCategory, _
        ByRef projectFamilyTypesByType As SortedDictionary(Of String, FamilySymbol), _
        ByRef familyTypeDimensions As SortedDictionary(Of PairStrings, PairDoubles), _
        parametricfamilyNamesInUse As SortedDictionary(Of String, SortedSet(Of String)), _
        ByRef defaultType As FamilySymbol) As SortedDictionary(Of String, SortedSet(Of String))

        Dim RevitFamilyNamesInUse As New SortedDictionary(Of String, SortedSet(Of String))(StringComparer.OrdinalIgnoreCase)
        ' This call also replaces projectFamilyTypesByType and familyTypeDimensions with freshly
        ' built maps.
        Dim ProjectSectionTypes As SortedDictionary(Of PairStrings, FamilySymbol) = GetProjectSectionTypes(which,
          projectFamilyTypesByType, familyTypeDimensions)
        Dim AllParametricNames As New SortedDictionary(Of String, SortedSet(Of String))(StringComparer.OrdinalIgnoreCase)

        For Each ps As PairStrings In ProjectSectionTypes.Keys
            Dim fName As String = ps.fName
            If AllParametricNames.ContainsKey(fName) Then
                AllParametricNames.Item(fName).Add(ps.tName)
            Else
                AllParametricNames.Item(fName) = New SortedSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
              ps.tName
          }
            End If
        Next
        ' The same SortedSet instances are stored here, so later Add calls through
        ' RevitFamilyNamesInUse also grow the sets in AllParametricNames. AllParametricNames is
        ' afterwards queried only by key.
        For Each kvp As KeyValuePair(Of String, SortedSet(Of String)) In AllParametricNames
            Dim fName As String = kvp.Key
            RevitFamilyNamesInUse.Item(fName) = kvp.Value
        Next
        Dim FamilyFilenames As SortedDictionary(Of String, String)
        If which = BuiltInCategory.OST_StructuralColumns Then
            FamilyFilenames = ColumnFamilyFilenames
        Else
            FamilyFilenames = FramingFamilyFilenames
        End If
        For Each kvp As KeyValuePair(Of String, String) In FamilyFilenames
            Dim fName As String = kvp.Key
            ' A catalog that is missing or cannot be opened yields Nothing, and one with only a
            ' header row yields an empty set; both are skipped below.
            Dim types As SortedSet(Of String) = ParseCatalog(Path.ChangeExtension(kvp.Value, ".txt"))

            If types IsNot Nothing AndAlso types.Count > 0 Then
                If Not RevitFamilyNamesInUse.ContainsKey(fName) Then
                    RevitFamilyNamesInUse.Item(fName) = types
                Else
                    For Each tn As String In types
                        RevitFamilyNamesInUse.Item(fName).Add(tn)
                    Next
                End If
            End If
        Next
        Dim Tname As String
        If which = BuiltInCategory.OST_StructuralColumns Then
            Tname = "Load All Column Family Names And Types"
        Else
            Tname = "Load All Framing Family Names And Types"
        End If

        ' One transaction covers every family load in the loop and the default-family fallback,
        ' and is committed after both.
        Dim tx As New Transaction(pApplication.ActiveUIDocument.Document, Tname)
        tx.Start()

        For Each kvp As KeyValuePair(Of String, SortedSet(Of String)) In parametricfamilyNamesInUse
            Dim fName As String = kvp.Key
            Dim doneEnough As Boolean = False
            ' Only families known from a catalog but absent from the project reach the subset
            ' check. Families already in the project, or not known at all, go straight to loading
            ' if the library has a file for them.
            If RevitFamilyNamesInUse.ContainsKey(fName) And Not AllParametricNames.ContainsKey(fName) Then
                doneEnough = True
                Dim SofarTypes As SortedSet(Of String) = RevitFamilyNamesInUse(fName)
                Dim equalSet As Boolean = True
                ' equalSet stays True when every required type name is already among the known
                ' names, even if the catalog lists more.
                For Each tname2 As String In kvp.Value
                    If Not SofarTypes.Contains(tname2) Then
                        equalSet = False
                    End If
                Next
                If equalSet Then
                    Continue For
                End If
            End If
            If FamilyFilenames.ContainsKey(fName) Then
                Dim fpath As String = FamilyFilenames(fName)
                If doneEnough Then
                    'LoadFamilySymbol requires a symbolname, in our case a TypeName
                    'So go for it with the first typename in the SortedSet
                    Dim famsymbol As FamilySymbol = Nothing
                    ' The callback object is passed to LoadFamilySymbol; the symbol it loads comes
                    ' back through famsymbol, and neither it nor the return value is used here.
                    Dim woogh As modImport.continueloadingfamilyclass = New modImport.continueloadingfamilyclass
                    ' First of a case-insensitive sorted set, i.e. the alphabetically smallest
                    ' catalog type name.
                    Dim FirstSymbolName As String = RevitFamilyNamesInUse(fName).First

                    pApplication.ActiveUIDocument.Document.LoadFamilySymbol(fpath, FirstSymbolName, woogh, famsymbol)
                Else
                    Dim SomeTypeNames As SortedSet(Of String) = LoadEntireFamilyAndGetTypes(fpath)
                    ' A Nothing result leaves the merged map unchanged for this family.
                    If SomeTypeNames IsNot Nothing Then
                        If RevitFamilyNamesInUse.ContainsKey(fName) Then
                            For Each tname2 As String In SomeTypeNames
                                RevitFamilyNamesInUse(fName).Add(tname2)
                            Next
                        Else
                            RevitFamilyNamesInUse(fName) = SomeTypeNames
                        End If
                    End If
                End If
            End If
        Next

        Dim DefaultParametricFamilyName As String
        If which = BuiltInCategory.OST_StructuralColumns Then
            DefaultParametricFamilyName = DefaultParametricColumnFamilyName
        Else
            DefaultParametricFamilyName = DefaultParametricFramingFamilyName
        End If
        ' This fallback runs only when the project has no type of the category, and the library
        ' holds the default parametric family. It loads inside the transaction above.
        If ProjectSectionTypes.Count = 0 And FamilyFilenames.ContainsKey(DefaultParametricFamilyName) Then
            Dim SomeTypeNames As SortedSet(Of String) = LoadEntireFamilyAndGetTypes(FamilyFilenames(DefaultParametricFamilyName))
            If SomeTypeNames IsNot Nothing Then
                ' Replaces, rather than merges with, any catalog-derived set already stored under
                ' the default family name.
                RevitFamilyNamesInUse(DefaultParametricFamilyName) = SomeTypeNames
            End If
        End If
        tx.Commit()
        ' When the project had no types at the start, the query is repeated after the commit so
        ' that freshly loaded types count. If it still finds none, defaultType keeps the value it
        ' had on entry.
        If ProjectSectionTypes.Count > 0 Then
            defaultType = ProjectSectionTypes.First.Value
        Else
            Dim moreProjectSectionTypes As SortedDictionary(Of PairStrings, FamilySymbol) = GetProjectSectionTypes(which,
              projectFamilyTypesByType, familyTypeDimensions)
            If moreProjectSectionTypes.Count > 0 Then
                defaultType = moreProjectSectionTypes.First.Value
            End If
        End If

        Return RevitFamilyNamesInUse
    End Function

    ''' <summary>
    ''' Returns the type names from a catalog file: the first line is skipped as a header, and each
    ''' later non-empty line contributes the text before its first comma. For example,
    ''' "300x300,12,12" gives "300x300". Lines with no comma, or with a comma in the first position,
    ''' are ignored.
    ''' </summary>
    Private Function ParseCatalog(catalogFilename As String) As SortedSet(Of String)
        If Not File.Exists(catalogFilename) Then
            Return Nothing
        End If

        Dim tf As StreamReader
        Try
            tf = My.Computer.FileSystem.OpenTextFileReader(catalogFilename)
        Catch ex As Exception
            Return Nothing
        End Try
        Dim answers As New SortedSet(Of String)(StringComparer.OrdinalIgnoreCase)

        Dim tempStr As String = ""
        Dim Row As Integer = 1
        ' Peek returns -1 at end of file, which ends the loop.
        While tf.Peek > 0
            tempStr = tf.ReadLine()
            If Row > 1 AndAlso (Not String.IsNullOrEmpty(tempStr)) Then
                Dim trimmedSt As String = tempStr
                Dim where As Integer = trimmedSt.IndexOf(","c)
                If where >= 1 Then
                    Dim tname As String = trimmedSt.Substring(0, where)
                    answers.Add(tname)
                End If
            End If
            Row += 1
        End While
        tf.Close()

        Return answers
    End Function

    ''' <summary>
    ''' Collects the type names of the pairs whose family name equals shortFilename, ignoring case.
    ''' It returns Nothing rather than an empty array when there is no match.
    ''' </summary>
    Private Function GatherInitialTypes(shortFilename As String, initialTypes As SortedDictionary(Of PairStrings, FamilySymbol)) As String()
        Dim answersList As New List(Of String)

        For Each ps As PairStrings In initialTypes.Keys
            If String.Compare(ps.fName, shortFilename, True) = 0 Then
                answersList.Add(ps.tName)
            End If
        Next

        If answersList.Count = 0 Then
            Return Nothing
        Else
            Return answersList.ToArray
        End If

    End Function

    ''' <summary>
    ''' Walks the same families and types as GetProjectSectionTypes, but returns element ids and
    ''' builds no side maps. It returns Nothing when there is no active document or no family list.
    ''' </summary>
    Private Function GetProjectSectionTypeIds(cat As BuiltInCategory) As SortedDictionary(Of PairStrings, ElementId)
        Dim doc As Document = pApplication.ActiveUIDocument.Document
        If doc Is Nothing Then
            Return Nothing
        End If

        Dim answers As New SortedDictionary(Of PairStrings, ElementId)(New PairStringsCompare())

        Dim fam As Family
        Dim famName As String
        Dim famIds As ISet(Of ElementId)
        Dim type As FamilySymbol
        Dim psTypeName As String
        Dim pair As PairStrings
        Dim famSymbols = RevitDBUtils.GetFamiliesOfCat(cat)
        If famSymbols Is Nothing Then
            Return Nothing
        End If
        For Each fam In famSymbols
            If fam Is Nothing Then
                Continue For
            End If
            ' Keys use the name as returned by ImperialFamilyOrParameterName, not the raw
            ' Family.Name.
            famName = RevitDBUtils.ImperialFamilyOrParameterName(fam.Name)
            famIds = fam.GetFamilySymbolIds
            For Each famTypeId As ElementId In famIds
                type = TryCast(doc.GetElement(famTypeId), FamilySymbol)
                If type Is Nothing Then
                    Continue For
                End If
                ' Type names are trimmed, so names that differ only by surrounding spaces collapse
                ' to one pair; the first id seen is kept.
                psTypeName = Trim(type.Name)
                pair = New PairStrings(famName, psTypeName)
                If Not answers.ContainsKey(pair) Then
                    answers(pair) = famTypeId
                End If
            Next
        Next


        Return answers
    End Function

    ''' <summary>
    ''' The ByRef maps are replaced only after the document check. A missing document leaves them
    ''' untouched, while a Nothing family list leaves them new and empty; both cases return Nothing.
    ''' </summary>
    Private Function GetProjectSectionTypes(cat As BuiltInCategory, _
       ByRef answerByType As SortedDictionary(Of String, FamilySymbol), _
       ByRef familyTypeDimensions As SortedDictionary(Of PairStrings, PairDoubles)) As SortedDictionary(Of PairStrings, FamilySymbol)

        Dim doc As Document = pApplication.ActiveUIDocument.Document
        If doc Is Nothing Then
            Return Nothing
        End If

        Dim answers As New SortedDictionary(Of PairStrings, FamilySymbol)(New PairStringsCompare())
        answerByType = New SortedDictionary(Of String, FamilySymbol)(StringComparer.OrdinalIgnoreCase)
        familyTypeDimensions = New SortedDictionary(Of PairStrings, PairDoubles)(New PairStringsCompare())

        Dim fam As Family
        Dim famName As String
        Dim famIds As ISet(Of ElementId)
        Dim type As FamilySymbol
        Dim psTypeName As String
        Dim pair As PairStrings
        Dim famSymbols = RevitDBUtils.GetFamiliesOfCat(cat)
        If famSymbols Is Nothing Then
            Return Nothing
        End If
        For Each fam In famSymbols
            If fam Is Nothing Then
                Continue For
            End If
            famName = RevitDBUtils.ImperialFamilyOrParameterName(fam.Name)
            famIds = fam.GetFamilySymbolIds
            For Each famTypeId As ElementId In famIds
                type = TryCast(doc.GetElement(famTypeId), FamilySymbol)
                If type Is Nothing Then
                    Continue For
                End If
                psTypeName = Trim(type.Name)
                pair = New PairStrings(famName, psTypeName)
                If Not answers.ContainsKey(pair) Then
                    answers(pair) = type
                End If
                If Not familyTypeDimensions.ContainsKey(pair) Then
                    ' Dimensions are computed once per family/type pair, so a duplicate pair keeps
                    ' the dimensions of its first symbol.
                    familyTypeDimensions(pair) = GetSectionFamilySymbolDimensions(type)
                End If
                ' A type name shared by several families maps to the symbol of the first family
                ' walked.
                If Not answerByType.ContainsKey(Trim(type.Name)) Then
                    answerByType(Trim(type.Name)) = type
                End If
            Next
        Next

        Return answers
    End Function



#End Region

End Module
