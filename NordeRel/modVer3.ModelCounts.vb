' Holds one imported structural model in Revit terms as 1-based arrays of levels, lines, walls,
' floors, loads and materials, each paired with a running count, plus lookup dictionaries that
' turn GUIDs, unique ids or element ids into array indices and sets that record deleted or meshed
' objects. Initialize must run first, because it zeroes the counts, sizes every array to slot 1
' and creates the dictionaries and sets that the other methods read. The query methods use this
' shared state: the level elevation map drives the story and splice lookups, the counts bound the
' tally loops, and GetRevitLineIndex picks a lookup chain from VersionNo and then redirects meshed
' objects to their replacements.
Imports System.Runtime.InteropServices
Imports Autodesk.Revit.ApplicationServices
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Structure
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.UI.Selection
Imports System.Math
Imports System.Xml
Imports System.Linq
Imports CydeRenGeom

Partial Module modVer3

    Partial Public Structure S_AutoDeskModel
        ''' <summary>
        ''' Selects the lookup strategy in GetRevitLineIndex: 3 or 4 resolves lines by element id
        ''' alone, and any other value tries unique id, floor unique id, element id and then the
        ''' etabsGuid string, in that order.
        ''' </summary>
        Dim VersionNo As Integer
        Dim Version As String
        ''' <summary>
        ''' These flags are Integers rather than Booleans, and Initialize clears all four to 0.
        ''' </summary>
        Dim ModelAvailable As Integer
        Dim IsRevitModelAvailable As Integer
        Dim IsUpdatingETABSModel As Integer
        Dim SelectedObjectOnly As Integer
        ''' <summary>
        ''' Each count is the highest filled slot of its array, because every loop here runs from 1
        ''' To the count and never reads slot 0; a count of 0 makes those loops run no times.
        ''' </summary>
        Dim NumberRevitLevels As Integer
        Dim NumberRevitLines As Integer
        Dim NumberRevitWalls As Integer
        Dim NumberRevitGrids As Integer
        Dim NumberRevitFloors As Integer
        Dim NumberRevitFootings As Integer
        Dim NumberRevitArcs As Integer
        Dim NumberRevitMaterials As Integer
        Dim NumberRevitLoadCases As Integer
        Dim NumberRevitLoadCombos As Integer
        Dim NumberRevitPointLoads As Integer
        Dim NumberRevitLineLoads As Integer
        Dim NumberRevitAreaLoads As Integer
        ''' <summary>
        ''' The element arrays are 1-based and parallel to their counts; after Initialize each has
        ''' slots 0 and 1 only, so any code that adds items must grow the array first.
        ''' </summary>
        Dim RevitLevels() As rvtLevels
        ''' <summary>
        ''' Indexed by the level number stored in levelIndicesByElevation, which is how
        ''' isLevelSpliced reads SpliceHeight and isSplice for an elevation.
        ''' </summary>
        Dim RevitSpliceLevels() As rvtLevelSpliceInfo
        Dim RevitLines() As rvtLines
        Dim RevitETABSColumnSplices() As rvtETABSColumnSlpiceInfo
        Dim RevitWalls() As rvtWalls
        Dim RevitGrids() As rvtGrids
        Dim RevitFloors() As rvtFloors
        ''' <summary>
        ''' Footings reuse the rvtFloors element type, so they carry the same fields as floors but
        ''' live in a separate array counted by NumberRevitFootings.
        ''' </summary>
        Dim RevitFootings() As rvtFloors
        Dim RevitArcs() As rvtArcs
        Dim RevitMaterials() As rvtMaterials
        Dim RevitLoadCases() As rvtLoadCases
        Dim RevitLoadCombos() As rvtLoadCombos
        Dim RevitPointLoads() As rvtPointLoads
        Dim RevitLineLoads() As rvtLineLoads
        Dim RevitAreaLoads() As rvtAreaLoads
        Dim StoryObjectNo() As Integer
        ''' <summary>
        ''' Parallel to RevitLines by index; in the version 3 and 4 branch of GetRevitLineIndex, a
        ''' value of -2 here makes the line count as not found.
        ''' </summary>
        Dim LineObjectNo() As Integer
        Dim FloorAreaObjectNo() As Integer
        Dim WallAreaObjectNo() As Integer
        Dim LoadCaseObjectNo() As Integer
        Dim LoadComboObjectNo() As Integer
        Dim PointLoadObjectNo() As Integer
        Dim LineLoadObjectNo() As Integer
        Dim AreaLoadObjectNo() As Integer
        Dim MaterialObjectNo() As Integer
        Dim originatingProgramName As String
        Dim originatingProgramVersion As String
        Dim originatingProgramVersionNo As Double
        ''' <summary>
        ''' Maps a level elevation to its index in RevitLevels and RevitSpliceLevels;
        ''' cLevelElevCompare decides both the key order and which elevations count as equal keys.
        ''' </summary>
        Dim levelIndicesByElevation As SortedDictionary(Of Double, Integer)
        Dim storyGuidsToRevitUniqueIds As SortedDictionary(Of Guid, String)
        Dim storyGuidsToRevitIds As SortedDictionary(Of Guid, Integer)
        Dim gridGuidsToRevitUniqueIds As SortedDictionary(Of Guid, String)
        Dim lineGuidsToRevitUniqueIds As SortedDictionary(Of Guid, String)
        Dim lineGuidsToRevitIds As SortedDictionary(Of Guid, Integer)
        ''' <summary>
        ''' For each plan position, an inner map from elevation to an integer; the outer keys are
        ''' compared through a DBXYZCompare built with 0.01, so positions are matched by that
        ''' comparer and not by XYZ reference.
        ''' </summary>
        Dim columnStacks As SortedDictionary(Of XYZ, SortedDictionary(Of Double, Integer))
        Dim floorAreaGuidsToRevitUniqueIds As SortedDictionary(Of Guid, String)
        Dim floorAreaGuidsToRevitIds As SortedDictionary(Of Guid, Integer)
        Dim floorOpeningGuidsToRevitUniqueIds As SortedDictionary(Of Guid, String)
        Dim wallAreaGuidsToRevitUniqueIds As SortedDictionary(Of Guid, String)
        Dim wallAreaGuidsToRevitIds As SortedDictionary(Of Guid, Integer)
        Dim wallOpeningGuidsToRevitUniqueIds As SortedDictionary(Of Guid, String)
        Dim loadCaseGuidsToRevitUniqueIds As SortedDictionary(Of Guid, String)
        Dim loadCaseGuidsToRevitIds As SortedDictionary(Of Guid, Integer)
        Dim loadComboGuidsToRevitUniqueIds As SortedDictionary(Of Guid, String)
        Dim loadComboGuidsToRevitIds As SortedDictionary(Of Guid, Integer)
        Dim PointLoadGuidsToRevitUniqueIds As SortedDictionary(Of Guid, String)
        Dim LineLoadGuidsToRevitUniqueIds As SortedDictionary(Of Guid, String)
        Dim AreaLoadGuidsToRevitUniqueIds As SortedDictionary(Of Guid, String)
        ''' <summary>
        ''' Deleted objects are tracked per category under up to three keys (GUID, unique id and,
        ''' for some categories, element id), so a deletion can be detected whichever identifier the
        ''' caller holds.
        ''' </summary>
        Dim deletedLevelsGuids As SortedSet(Of Guid)
        Dim deletedLevelsUniqueIds As SortedSet(Of String)
        Dim deletedLevelsIds As SortedSet(Of Integer)
        Dim deletedGridsGuids As SortedSet(Of Guid)
        Dim deletedGridsUniqueIds As SortedSet(Of String)
        Dim deletedLinesGuids As SortedSet(Of Guid)
        Dim deletedLinesUniqueIds As SortedSet(Of String)
        Dim deletedLinesIds As SortedSet(Of Integer)
        Dim deletedWallsGuids As SortedSet(Of Guid)
        Dim deletedWallsUniqueIds As SortedSet(Of String)
        Dim deletedWallsIds As SortedSet(Of Integer)
        Dim deletedWallOpeningsGuids As SortedSet(Of Guid)
        Dim deletedWallOpeningsUniqueIds As SortedSet(Of String)
        Dim deletedFloorsGuids As SortedSet(Of Guid)
        Dim deletedFloorsUniqueIds As SortedSet(Of String)
        Dim deletedFloorsIds As SortedSet(Of Integer)
        Dim deletedFloorOpeningsGuids As SortedSet(Of Guid)
        Dim deletedFloorOpeningsUniqueIds As SortedSet(Of String)
        Dim deletedLoadCasesGuids As SortedSet(Of Guid)
        Dim deletedLoadCaseUniquesIds As SortedSet(Of String)
        Dim deletedLoadCaseIds As SortedSet(Of Integer)
        Dim deletedLoadCombosGuids As SortedSet(Of Guid)
        Dim deletedLoadCombosUniqueIds As SortedSet(Of String)
        Dim deletedLoadCombosIds As SortedSet(Of Integer)
        Dim deletedPointLoadsGuids As SortedSet(Of Guid)
        Dim deletedPointLoadsUniqueIds As SortedSet(Of String)
        ''' <summary>
        ''' Line loads are tracked separately for X, Y, Z, MX, MY and MZ, and area loads for X, Y
        ''' and Z, so each load direction has its own pair of deleted sets.
        ''' </summary>
        Dim deletedLineLoadsXGuids As SortedSet(Of Guid)
        Dim deletedLineLoadsXUniqueIds As SortedSet(Of String)
        Dim deletedLineLoadsYGuids As SortedSet(Of Guid)
        Dim deletedLineLoadsYUniqueIds As SortedSet(Of String)
        Dim deletedLineLoadsZGuids As SortedSet(Of Guid)
        Dim deletedLineLoadsZUniqueIds As SortedSet(Of String)
        Dim deletedLineLoadsMXGuids As SortedSet(Of Guid)
        Dim deletedLineLoadsMXUniqueIds As SortedSet(Of String)
        Dim deletedLineLoadsMYGuids As SortedSet(Of Guid)
        Dim deletedLineLoadsMYUniqueIds As SortedSet(Of String)
        Dim deletedLineLoadsMZGuids As SortedSet(Of Guid)
        Dim deletedLineLoadsMZUniqueIds As SortedSet(Of String)
        Dim deletedAreaLoadsXGuids As SortedSet(Of Guid)
        Dim deletedAreaLoadsXUniqueIds As SortedSet(Of String)
        Dim deletedAreaLoadsYGuids As SortedSet(Of Guid)
        Dim deletedAreaLoadsYUniqueIds As SortedSet(Of String)
        Dim deletedAreaLoadsZGuids As SortedSet(Of Guid)
        Dim deletedAreaLoadsZUniqueIds As SortedSet(Of String)
        ''' <summary>
        ''' The meshed maps link an original object's key to the list of identifiers that replaced
        ''' it; columns, beams and braces list strings, while floors and walls list GUIDs.
        ''' </summary>
        Dim meshedColumnObjectGuids As SortedDictionary(Of Guid, List(Of String))
        Dim meshedColumnObjectUniqueIds As SortedDictionary(Of String, List(Of String))
        Dim meshedColumnObjectIds As SortedDictionary(Of Integer, List(Of String))
        ''' <summary>
        ''' The Replacement sets hold the replacement identifiers themselves, giving a direct
        ''' membership test for an object that came from meshing.
        ''' </summary>
        Dim meshedColumnReplacementGuids As SortedSet(Of String)
        Dim meshedBeamObjectGuids As SortedDictionary(Of Guid, List(Of String))
        Dim meshedBeamObjectUniqueIds As SortedDictionary(Of String, List(Of String))
        Dim meshedBeamObjectIds As SortedDictionary(Of Integer, List(Of String))
        Dim meshedBeamReplacementGuids As SortedSet(Of String)
        Dim meshedBraceObjectGuids As SortedDictionary(Of Guid, List(Of String))
        Dim meshedBraceObjectUniqueIds As SortedDictionary(Of String, List(Of String))
        Dim meshedBraceObjectIds As SortedDictionary(Of Integer, List(Of String))
        Dim meshedBraceReplacementGuids As SortedSet(Of String)
        Dim meshedFloorAreaObjectGuids As SortedDictionary(Of Guid, List(Of Guid))
        Dim meshedFloorAreaObjectUniqueIds As SortedDictionary(Of String, List(Of Guid))
        Dim meshedFloorAreaObjectIds As SortedDictionary(Of Integer, List(Of Guid))
        Dim meshedFloorReplacementGuids As SortedSet(Of Guid)
        Dim meshedWallAreaObjectGuids As SortedDictionary(Of Guid, List(Of Guid))
        Dim meshedWallReplacementGuids As SortedSet(Of Guid)
        ''' <summary>
        ''' The rvt...ToIndices maps turn an identifier into an index in the matching Revit array;
        ''' where the value is a List(Of Integer), as for walls, floor openings, line loads and area
        ''' loads, one unique id can point at several array entries.
        ''' </summary>
        Dim rvtGridsUniqueIdsToIndices As SortedDictionary(Of String, Integer)
        Dim rvtGridsETABSGuidsToIndices As SortedDictionary(Of Guid, Integer)
        Dim rvtLinesIDsToIndices As SortedDictionary(Of Integer, Integer)
        Dim rvtLinesUniqueIdsToIndices As SortedDictionary(Of String, Integer)
        Dim rvtLinesETABSGuidsToIndices As SortedDictionary(Of Guid, Integer)
        Dim rvtWallsIDsToIndices As SortedDictionary(Of Integer, Integer)
        Dim rvtWallsUniqueIdsToIndices As SortedDictionary(Of String, List(Of Integer))
        Dim rvtWallsETABSGuidsToIndices As SortedDictionary(Of Guid, Integer)
        Dim rvtWallOpeningUniqueIdsToIndices As SortedDictionary(Of String, Integer)
        Dim rvtWallOpeningETABSGuidsToIndices As SortedDictionary(Of Guid, Integer)
        Dim rvtFloorsIDsToIndices As SortedDictionary(Of Integer, Integer)
        Dim rvtFloorsUniqueIdsToIndices As SortedDictionary(Of String, Integer)
        Dim rvtFloorsETABSGuidsToIndices As SortedDictionary(Of Guid, Integer)
        Dim rvtFloorOpeningUniqueIdsToIndices As SortedDictionary(Of String, List(Of Integer))
        Dim rvtFloorOpeningETABSGuidsToIndices As SortedDictionary(Of Guid, Integer)
        Dim rvtMaterialNameToIndices As SortedDictionary(Of String, Integer)
        Dim rvtLoadCaseNamesToIndices As SortedDictionary(Of String, Integer)
        Dim rvtLoadComboNamesToIndices As SortedDictionary(Of String, Integer)
        Dim rvtPointLoadIDsToIndices As SortedDictionary(Of Integer, Integer)
        Dim rvtPointLoadsUniqueIdsToIndices As SortedDictionary(Of String, Integer)
        Dim rvtPointLoadsETABSGuidsToIndices As SortedDictionary(Of Guid, Integer)
        Dim rvtLineLoadIDsToIndices As SortedDictionary(Of Integer, Integer)
        Dim rvtLineLoadsUniqueIdsToIndices As SortedDictionary(Of String, List(Of Integer))
        Dim rvtLineLoadsETABSGuidsToIndices As SortedDictionary(Of Guid, Integer)
        Dim rvtAreaLoadIDsToIndices As SortedDictionary(Of Integer, Integer)
        Dim rvtAreaLoadsUniqueIdsToIndices As SortedDictionary(Of String, List(Of Integer))
        Dim rvtAreaLoadsETABSGuidsToIndices As SortedDictionary(Of Guid, Integer)
        ''' <summary>
        ''' Resets the model to empty: counts go to 0, arrays are reallocated and every collection
        ''' it creates starts empty, so calling it again discards all earlier data. The dictionaries
        ''' it creates stay Nothing until it runs, so calling a lookup method first fails with a
        ''' NullReferenceException.
        ''' </summary>
        Sub Initialize()
            Me.ModelAvailable = 0
            Me.IsRevitModelAvailable = 0
            Me.IsUpdatingETABSModel = 0
            Me.SelectedObjectOnly = 0
            Me.NumberRevitArcs = 0
            Me.NumberRevitLevels = 0
            Me.NumberRevitLines = 0
            Me.NumberRevitWalls = 0
            Me.NumberRevitGrids = 0
            Me.NumberRevitFloors = 0
            Me.NumberRevitFootings = 0
            Me.NumberRevitLoadCases = 0
            Me.NumberRevitLoadCombos = 0
            Me.NumberRevitPointLoads = 0
            Me.NumberRevitLineLoads = 0
            Me.NumberRevitAreaLoads = 0
            Me.NumberRevitMaterials = 0
            ' ReDim without Preserve gives arrays with upper bound 1 (slots 0 and 1) filled with
            ' default values, so slot 1 exists before any element is added.
            ReDim Me.RevitArcs(1)
            ReDim Me.RevitLevels(1)
            ReDim Me.RevitSpliceLevels(1)
            ReDim Me.RevitLines(1)
            ReDim Me.RevitETABSColumnSplices(1)
            ReDim Me.RevitWalls(1)
            ReDim Me.RevitGrids(1)
            ReDim Me.RevitFloors(1)
            ReDim Me.RevitFootings(1)
            ReDim Me.RevitLoadCases(1)
            ReDim Me.RevitLoadCombos(1)
            ReDim Me.RevitPointLoads(1)
            ReDim Me.RevitLineLoads(1)
            ReDim Me.RevitAreaLoads(1)
            ReDim Me.RevitMaterials(1)
            ' Only material slot 1 gets its own Initialize call; every other array slot keeps its
            ' default field values.
            Me.RevitMaterials(1).Initialize()
            ReDim Me.StoryObjectNo(1)
            ReDim Me.LoadCaseObjectNo(1)
            ReDim Me.LoadComboObjectNo(1)
            ReDim Me.PointLoadObjectNo(1)
            ReDim Me.LineLoadObjectNo(1)
            ReDim Me.AreaLoadObjectNo(1)
            ' Passing cLevelElevCompare means Keys.First and Keys.Last in
            ' ElevationofStoryatorAbove follow that comparer's order, and ContainsKey uses its
            ' notion of equality for elevations.
            Me.levelIndicesByElevation = New SortedDictionary(Of Double, Integer)(New cLevelElevCompare())
            Me.storyGuidsToRevitUniqueIds = New SortedDictionary(Of Guid, String)()
            Me.storyGuidsToRevitIds = New SortedDictionary(Of Guid, Integer)()
            Me.gridGuidsToRevitUniqueIds = New SortedDictionary(Of Guid, String)()
            Me.lineGuidsToRevitUniqueIds = New SortedDictionary(Of Guid, String)()
            Me.lineGuidsToRevitIds = New SortedDictionary(Of Guid, Integer)()
            ' The 0.01 passed to DBXYZCompare is the only argument this comparer gets, so changing
            ' it changes which points map to the same column stack.
            Me.columnStacks = New SortedDictionary(Of XYZ, SortedDictionary(Of Double, Integer))(New DBXYZCompare(0.01))
            Me.floorAreaGuidsToRevitUniqueIds = New SortedDictionary(Of Guid, String)()
            Me.floorAreaGuidsToRevitIds = New SortedDictionary(Of Guid, Integer)()
            Me.floorOpeningGuidsToRevitUniqueIds = New SortedDictionary(Of Guid, String)()
            Me.wallAreaGuidsToRevitUniqueIds = New SortedDictionary(Of Guid, String)()
            Me.wallAreaGuidsToRevitIds = New SortedDictionary(Of Guid, Integer)()
            Me.wallOpeningGuidsToRevitUniqueIds = New SortedDictionary(Of Guid, String)()
            Me.loadCaseGuidsToRevitUniqueIds = New SortedDictionary(Of Guid, String)()
            Me.loadCaseGuidsToRevitIds = New SortedDictionary(Of Guid, Integer)()
            Me.loadComboGuidsToRevitUniqueIds = New SortedDictionary(Of Guid, String)()
            Me.loadComboGuidsToRevitIds = New SortedDictionary(Of Guid, Integer)()
            Me.PointLoadGuidsToRevitUniqueIds = New SortedDictionary(Of Guid, String)()
            Me.LineLoadGuidsToRevitUniqueIds = New SortedDictionary(Of Guid, String)()
            Me.AreaLoadGuidsToRevitUniqueIds = New SortedDictionary(Of Guid, String)()
            Me.deletedLevelsGuids = New SortedSet(Of Guid)
            Me.deletedLevelsUniqueIds = New SortedSet(Of String)
            Me.deletedLevelsIds = New SortedSet(Of Integer)
            Me.deletedGridsGuids = New SortedSet(Of Guid)
            Me.deletedGridsUniqueIds = New SortedSet(Of String)
            Me.deletedLinesGuids = New SortedSet(Of Guid)
            Me.deletedLinesUniqueIds = New SortedSet(Of String)
            Me.deletedLinesIds = New SortedSet(Of Integer)
            Me.deletedFloorsGuids = New SortedSet(Of Guid)
            Me.deletedFloorsUniqueIds = New SortedSet(Of String)
            Me.deletedFloorsIds = New SortedSet(Of Integer)
            Me.deletedFloorOpeningsGuids = New SortedSet(Of Guid)
            Me.deletedFloorOpeningsUniqueIds = New SortedSet(Of String)
            Me.deletedWallsGuids = New SortedSet(Of Guid)
            Me.deletedWallsUniqueIds = New SortedSet(Of String)
            Me.deletedWallsIds = New SortedSet(Of Integer)
            Me.deletedWallOpeningsGuids = New SortedSet(Of Guid)
            Me.deletedWallOpeningsUniqueIds = New SortedSet(Of String)
            Me.deletedLoadCasesGuids = New SortedSet(Of Guid)
            Me.deletedLoadCaseUniquesIds = New SortedSet(Of String)
            Me.deletedLoadCaseIds = New SortedSet(Of Integer)
            Me.deletedLoadCombosGuids = New SortedSet(Of Guid)
            Me.deletedLoadCombosUniqueIds = New SortedSet(Of String)
            Me.deletedLoadCombosIds = New SortedSet(Of Integer)
            Me.deletedPointLoadsGuids = New SortedSet(Of Guid)
            Me.deletedPointLoadsUniqueIds = New SortedSet(Of String)
            Me.deletedLineLoadsXGuids = New SortedSet(Of Guid)
            Me.deletedLineLoadsXUniqueIds = New SortedSet(Of String)
            Me.deletedLineLoadsYGuids = New SortedSet(Of Guid)
            Me.deletedLineLoadsYUniqueIds = New SortedSet(Of String)
            Me.deletedLineLoadsZGuids = New SortedSet(Of Guid)
            Me.deletedLineLoadsZUniqueIds = New SortedSet(Of String)
            Me.deletedLineLoadsMXGuids = New SortedSet(Of Guid)
            Me.deletedLineLoadsMXUniqueIds = New SortedSet(Of String)
            Me.deletedLineLoadsMYGuids = New SortedSet(Of Guid)
            Me.deletedLineLoadsMYUniqueIds = New SortedSet(Of String)
            Me.deletedLineLoadsMZGuids = New SortedSet(Of Guid)
            Me.deletedLineLoadsMZUniqueIds = New SortedSet(Of String)
            Me.deletedAreaLoadsXGuids = New SortedSet(Of Guid)
            Me.deletedAreaLoadsXUniqueIds = New SortedSet(Of String)
            Me.deletedAreaLoadsYGuids = New SortedSet(Of Guid)
            Me.deletedAreaLoadsYUniqueIds = New SortedSet(Of String)
            Me.deletedAreaLoadsZGuids = New SortedSet(Of Guid)
            Me.deletedAreaLoadsZUniqueIds = New SortedSet(Of String)
            Me.meshedColumnObjectGuids = New SortedDictionary(Of Guid, List(Of String))
            Me.meshedBeamObjectGuids = New SortedDictionary(Of Guid, List(Of String))
            Me.meshedBraceObjectGuids = New SortedDictionary(Of Guid, List(Of String))
            Me.meshedFloorAreaObjectGuids = New SortedDictionary(Of Guid, List(Of Guid))
            Me.meshedWallAreaObjectGuids = New SortedDictionary(Of Guid, List(Of Guid))
            Me.rvtGridsUniqueIdsToIndices = New SortedDictionary(Of String, Integer)()
            Me.rvtGridsETABSGuidsToIndices = New SortedDictionary(Of Guid, Integer)()
            Me.rvtLinesIDsToIndices = New SortedDictionary(Of Integer, Integer)()
            Me.rvtLinesUniqueIdsToIndices = New SortedDictionary(Of String, Integer)()
            Me.rvtLinesETABSGuidsToIndices = New SortedDictionary(Of Guid, Integer)()
            Me.rvtWallsIDsToIndices = New SortedDictionary(Of Integer, Integer)()
            Me.rvtWallsUniqueIdsToIndices = New SortedDictionary(Of String, List(Of Integer))()
            Me.rvtWallsETABSGuidsToIndices = New SortedDictionary(Of Guid, Integer)()
            Me.rvtWallOpeningUniqueIdsToIndices = New SortedDictionary(Of String, Integer)()
            Me.rvtWallOpeningETABSGuidsToIndices = New SortedDictionary(Of Guid, Integer)()
            Me.rvtFloorsIDsToIndices = New SortedDictionary(Of Integer, Integer)()
            Me.rvtFloorsUniqueIdsToIndices = New SortedDictionary(Of String, Integer)()
            Me.rvtFloorsETABSGuidsToIndices = New SortedDictionary(Of Guid, Integer)()
            Me.rvtFloorOpeningUniqueIdsToIndices = New SortedDictionary(Of String, List(Of Integer))()
            Me.rvtFloorOpeningETABSGuidsToIndices = New SortedDictionary(Of Guid, Integer)()
            Me.rvtMaterialNameToIndices = New SortedDictionary(Of String, Integer)()
            Me.rvtLoadCaseNamesToIndices = New SortedDictionary(Of String, Integer)()
            Me.rvtLoadComboNamesToIndices = New SortedDictionary(Of String, Integer)()
            Me.rvtPointLoadIDsToIndices = New SortedDictionary(Of Integer, Integer)()
            Me.rvtPointLoadsUniqueIdsToIndices = New SortedDictionary(Of String, Integer)()
            Me.rvtPointLoadsETABSGuidsToIndices = New SortedDictionary(Of Guid, Integer)()
            Me.rvtLineLoadIDsToIndices = New SortedDictionary(Of Integer, Integer)()
            Me.rvtLineLoadsUniqueIdsToIndices = New SortedDictionary(Of String, List(Of Integer))()
            Me.rvtLineLoadsETABSGuidsToIndices = New SortedDictionary(Of Guid, Integer)()
            Me.rvtAreaLoadIDsToIndices = New SortedDictionary(Of Integer, Integer)()
            Me.rvtAreaLoadsUniqueIdsToIndices = New SortedDictionary(Of String, List(Of Integer))()
            Me.rvtAreaLoadsETABSGuidsToIndices = New SortedDictionary(Of Guid, Integer)()
            Me.meshedColumnReplacementGuids = New SortedSet(Of String)
            Me.meshedBeamReplacementGuids = New SortedSet(Of String)
            Me.meshedBraceReplacementGuids = New SortedSet(Of String)
            Me.meshedFloorReplacementGuids = New SortedSet(Of Guid)
            Me.meshedWallReplacementGuids = New SortedSet(Of Guid)
        End Sub

        ''' <summary>
        ''' Returns the elevation of the story at z, or the next story up. Keys are read in comparer
        ''' order. An exact key match returns z, and a z beyond the last key returns the last key.
        ''' Otherwise it returns the first key whose difference from z is more than cTol. For
        ''' example, with keys 0, 3.5 and 7 in ascending order and z = 2, the result is 3.5. An
        ''' empty map makes Last throw InvalidOperationException, and First throws the same if no
        ''' key qualifies.
        ''' </summary>
        Function ElevationofStoryatorAbove(ByVal z As Double) As Double
            ' Exact matching relies on cLevelElevCompare, so a z within that comparer's tolerance
            ' of a stored level returns z itself, not the stored key.
            If Me.levelIndicesByElevation.ContainsKey(z) Then
                ElevationofStoryatorAbove = z
            Else
                Dim levelElevations As SortedDictionary(Of Double, Integer).KeyCollection = Me.levelIndicesByElevation.Keys
                ' Catches elevations beyond the last level before the search, so that case returns
                ' the last level rather than leaving First with no qualifying key.
                If z > levelElevations.Last Then
                    ElevationofStoryatorAbove = levelElevations.Last
                Else
                    ' Taken together, the two conditions reduce to elev - z > cTol: a key that is
                    ' higher than z by no more than cTol is skipped, and so is any key below z.
                    ElevationofStoryatorAbove = levelElevations.First(New Func(Of Double, Boolean)(Function(ByVal elev As Double) elev - z > -cTol And System.Math.Abs(elev - z) > cTol))
                End If
            End If
        End Function

        ''' <summary>
        ''' Reports whether the level at elevation z is a splice level and writes its splice height
        ''' through spliceHeight. The splice data is used only for file versions 5 and later.
        ''' spliceHeight is written only when an exact level match exists, so callers must give it a
        ''' starting value.
        ''' </summary>
        Function isLevelSpliced(ByVal z As Double, ByRef spliceHeight As Double) As Boolean
            ' Older file versions carry no splice data, so every level reports True and
            ' spliceHeight is left as the caller passed it.
            If modImport.EXRFileVersionNumber < 5 Then
                'assume all levels are spliced because level splices are not used in earlier file versions
                isLevelSpliced = True
            Else
                If Me.levelIndicesByElevation.ContainsKey(z) Then
                    ' The level number found here indexes RevitSpliceLevels, so that array must
                    ' hold an entry for every index stored in levelIndicesByElevation.
                    Dim lvl As Integer = Me.levelIndicesByElevation(z)
                    spliceHeight = Me.RevitSpliceLevels(lvl).SpliceHeight
                    ' CBool turns any nonzero isSplice into True and 0 into False.
                    isLevelSpliced = CBool(Me.RevitSpliceLevels(lvl).isSplice)
                Else
                    ' An elevation that is not a stored level is never spliced; the height stays
                    ' unchanged.
                    isLevelSpliced = False
                End If
            End If
        End Function

        ''' <summary>
        ''' Splits floors and walls into solid ones and openings in one pass over each array. Both
        ''' kinds of opening are added into the single noOpenings total. For example, 3 floors with
        ''' 1 opening and 4 walls with 2 openings give noNoFloors = 2, noWalls = 2 and noOpenings =
        ''' 3.
        ''' </summary>
        Sub FindNumberFloorsWallsAndOpenings(ByRef noNoFloors As Integer, ByRef noWalls As Integer, ByRef noOpenings As Integer)

            ' The outputs are reset here, so values the caller passes in are ignored rather than
            ' added to.
            noNoFloors = 0
            noWalls = 0
            noOpenings = 0
            For i As Integer = 1 To Me.NumberRevitFloors
                ' The floor IsOpening flag is tested as a Boolean, while the wall flag below is
                ' compared to 0, so any nonzero wall value counts as an opening.
                If Me.RevitFloors(i).IsOpening Then
                    noOpenings = noOpenings + 1
                Else
                    noNoFloors = noNoFloors + 1
                End If
            Next i
            For i As Integer = 1 To Me.NumberRevitWalls
                If Me.RevitWalls(i).IsOpening <> 0 Then
                    noOpenings = noOpenings + 1
                Else
                    noWalls = noWalls + 1
                End If
            Next i
        End Sub

        ''' <summary>
        ''' Tallies lines by LineType: 1 is a column, 2 a beam and 3 a brace. Any other type is not
        ''' counted, so the three totals can add up to less than NumberRevitLines. For example,
        ''' types 1, 1, 2, 3 and 5 give 2 columns, 1 beam and 1 brace.
        ''' </summary>
        Sub FindNumberColumnsBeamsAndBraces(ByRef NoColumns As Integer, ByRef NoBeams As Integer, ByRef noBraces As Integer)

            NoColumns = 0
            NoBeams = 0
            noBraces = 0
            For i As Integer = 1 To Me.NumberRevitLines
                Select Case Me.RevitLines(i).LineType
                Case 1
                    NoColumns = NoColumns + 1
                Case 2
                    NoBeams = NoBeams + 1
                Case 3
                    noBraces = noBraces + 1
                End Select
            Next i
        End Sub

        ''' <summary>
        ''' Finds the array index for a line given its element id, unique id and etabsGuid,
        ''' returning 0 when nothing matches. The index points into RevitFloors when isPrecastSlab
        ''' comes back True, and into RevitLines otherwise. isPrecastDoubleTee is only ever set to
        ''' True here, and wasMeshed is written only on paths that find a line, so callers must
        ''' initialize both.
        ''' </summary>
        Function GetRevitLineIndex(ByVal id As Integer, ByVal uniqueId As String, ByVal etabsGuid As String, ByRef wasMeshed As Boolean, ByRef isPrecastSlab As Boolean, ByRef isPrecastDoubleTee As Boolean) As Integer
            Dim indexRvtLine As Integer = 0
            Dim lineTypeNo As Integer
            isPrecastSlab = False
            lineTypeNo = 0
            ' Versions 3 and 4 look lines up by element id alone and never redirect to a meshed
            ' replacement; they only report wasMeshed.
            If (Me.VersionNo = 3) Or (Me.VersionNo = 4) Then
                If Me.rvtLinesIDsToIndices.ContainsKey(id) Then
                    indexRvtLine = CInt(Me.rvtLinesIDsToIndices(id))
                    lineTypeNo = Me.RevitLines(indexRvtLine).LineType
                    ' -2 in LineObjectNo makes an existing line count as not found, and wasMeshed
                    ' is left untouched.
                    If Me.LineObjectNo(indexRvtLine) = -2 Then
                        GetRevitLineIndex = 0
                    Else
                        wasMeshed = wasLineMeshed(id, uniqueId, etabsGuid, lineTypeNo)
                        GetRevitLineIndex = indexRvtLine
                    End If
                Else
                    GetRevitLineIndex = 0
                End If
            Else
                ' The order of this chain matters: a unique id present in both the line and floor
                ' maps resolves to the line, and the element id and GUID are tried only when the
                ' unique id matches neither.
                If Me.rvtLinesUniqueIdsToIndices.ContainsKey(uniqueId) Then
                    indexRvtLine = Me.rvtLinesUniqueIdsToIndices(uniqueId)
                ElseIf Me.rvtFloorsUniqueIdsToIndices.ContainsKey(uniqueId) Then
                    ' A unique id found in the floor map is treated as a precast slab carried as a
                    ' line, so the index returned points into RevitFloors.
                    isPrecastSlab = True
                    indexRvtLine = Me.rvtFloorsUniqueIdsToIndices(uniqueId)
                ElseIf Me.rvtLinesIDsToIndices.ContainsKey(id) Then
                    indexRvtLine = Me.rvtLinesIDsToIndices(id)
                ElseIf String.IsNullOrEmpty(etabsGuid) = False Then
                    Try
                        ' The Guid constructor throws on a malformed string; the empty Catch
                        ' absorbs that, so a bad GUID has the same result as an unknown one.
                        Dim etabsGuidGuid As New Guid(etabsGuid)

                        If Me.rvtLinesETABSGuidsToIndices.ContainsKey(etabsGuidGuid) Then
                            indexRvtLine = Me.rvtLinesETABSGuidsToIndices(etabsGuidGuid)
                        End If
                    Catch ex As Exception
                    End Try
                End If
                ' An index of 0 means no match, so the meshing checks and type lookups below are
                ' skipped and 0 is returned.
                If indexRvtLine > 0 Then
                    If Not isPrecastSlab Then
                        ' The line type is read before the meshing check because wasLineMeshed and
                        ' FindMeshedLines both take it to choose among the column, beam and brace
                        ' records.
                        lineTypeNo = Me.RevitLines(indexRvtLine).LineType
                        wasMeshed = wasLineMeshed(id, uniqueId, etabsGuid, lineTypeNo)
                        If wasMeshed Then
                            ' For a meshed line, the index is swapped for the first entry that
                            ' FindMeshedLines returns, so the caller gets a replacement piece
                            ' rather than the original line.
                            indexRvtLine = Me.FindMeshedLines(id, uniqueId, etabsGuid, lineTypeNo).First
                            ' The index is checked again because the replacement can be 0.
                            ' Matching the section type ignores case, so any capitalisation of the
                            ' string sets isPrecastDoubleTee.
                            If (indexRvtLine > 0) AndAlso (String.Compare(Me.RevitLines(indexRvtLine).Section.Type, "PRECAST-SINGLE TEE", ignoreCase:=True) = 0) Then
                                isPrecastDoubleTee = True
                            End If
                        End If
                    Else
                        ' Precast slabs use the floor meshing records, and the replacement index
                        ' comes from FindMeshedFloors, so it also refers to RevitFloors.
                        wasMeshed = wasFloorMeshed(id, uniqueId, etabsGuid)
                        If wasMeshed Then
                            indexRvtLine = Me.FindMeshedFloors(id, uniqueId, etabsGuid).First
                        End If
                    End If
                End If

                ' The result is 0, an original index, or the first meshed replacement's index,
                ' depending on which lookup succeeded and whether the object was meshed.
                GetRevitLineIndex = indexRvtLine
            End If
        End Function

    End Structure

End Module
