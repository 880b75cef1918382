' Loads one binary .EXR model file, already open on a Visual Basic file number, into an
' S_AutoDeskModel structure and builds lookup indexes over the records it reads. The version
' number comes first and decides everything else: versions 1, 2 and anything above 6 are refused,
' 3 to 6 get the main record block, and only 5 and 6 get the trailing GUID data. Every FileGet
' reads at the current file position, so each read must consume exactly what the writer stored, in
' the same order, or all later records come out shifted. The module-level EXRFileVersionNumber is
' set from the file and is what the GUID parsing checks. After all reads, the deleted and meshed
' GUID sets are converted into Revit unique ids and ids through the maps read just before them.
Option Explicit On

Imports System.Runtime.InteropServices
Imports Autodesk
Imports Autodesk.Revit
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI

Imports Autodesk.Revit.Exceptions
Imports [const] = Autodesk.Revit.DB.BuiltInCategory
Imports param = Autodesk.Revit.DB.BuiltInParameter

Imports RevitColor = Autodesk.Revit.DB.Color
Imports DrawingColor = System.Drawing.Color

Imports REX.ContentGenerator

Partial Module modVer3

#Region "Import revitdata.exr"

    ''' <summary>
    ''' Fills AutoDeskModel from file number fn and returns False only when the version is negative
    ''' or unsupported. The caller owns fn, which must be open for FileGet at the start of the
    ''' record data. A version of 0 passes every check but matches neither block, so the function
    ''' returns True having read only the version number.
    ''' </summary>
    Public Function OpenAutoDeskModel(ByRef AutoDeskModel As S_AutoDeskModel, ByVal fn As Integer) As Boolean

        ' ns temporarily holds each record's integer ID while deciding whether the record goes
        ' into an ID index.
        Dim ns As Integer
        Dim i As Integer

        ' Initialize runs before any field is read, so whatever it prepares is in place first.
        ' columnStacks is filled further on but never created in this function, so it has to exist
        ' after this call.
        Call AutoDeskModel.Initialize()

        ' The version number is the first field of the file and must be read before anything else;
        ' its value selects which of the blocks below are read at all.
        FileGet(fn, AutoDeskModel.VersionNo)
        ' A negative version ends the load silently with False, without the message box the other
        ' refusals show.
        If AutoDeskModel.VersionNo < 0 Then
            OpenAutoDeskModel = False
            Exit Function
        End If

        ' Versions 1 and 2 are refused with a message before anything else is read from the file.
        If (AutoDeskModel.VersionNo = 1 Or AutoDeskModel.VersionNo = 2) Then
            MsgBox("This .EXR file was created by an older version of ETABS or CydeRen, and is not compatible with the present version of these programs. Please export a new .EXR file from the current version of ETABS or CydeRen.")
            Return False
        End If

        ' Any version above 6 is refused, so the VersionNo >= 5 block further on only ever sees 5
        ' or 6.
        If (AutoDeskModel.VersionNo > 6) Then
            MsgBox("This .EXR file was created by a newer version of ETABS, SAP2000, or CydeRen, and is not compatible with the present version of this program.")
            Return False
        End If

        ' Versions 3 through 6 share the whole record layout below; versions 5 and 6 add the
        ' trailing block that follows it.
        If (AutoDeskModel.VersionNo = 3 Or AutoDeskModel.VersionNo = 4 Or AutoDeskModel.VersionNo = 5 Or AutoDeskModel.VersionNo = 6) Then
            ' This global is what the GUID checks in the loops below test, so it has to be set
            ' before any record is read.
            EXRFileVersionNumber = AutoDeskModel.VersionNo

            ' The version string is read through the strString structure and copied out, so its
            ' stored layout decides how many bytes this read consumes.
            Dim vName As strString
            vName.textValue = ""
            FileGet(fn, vName)
            AutoDeskModel.Version = vName.textValue
            FileGet(fn, AutoDeskModel.ModelAvailable)
            FileGet(fn, AutoDeskModel.IsRevitModelAvailable)
            FileGet(fn, AutoDeskModel.IsUpdatingETABSModel)
            FileGet(fn, AutoDeskModel.SelectedObjectOnly)
            ' Thirteen counts are stored in a fixed order, and the records of each kind follow in
            ' that same order. Each count sizes the arrays below and bounds its read loop.
            FileGet(fn, AutoDeskModel.NumberRevitLevels)
            FileGet(fn, AutoDeskModel.NumberRevitLines)
            FileGet(fn, AutoDeskModel.NumberRevitWalls)
            FileGet(fn, AutoDeskModel.NumberRevitGrids)
            FileGet(fn, AutoDeskModel.NumberRevitFloors)
            FileGet(fn, AutoDeskModel.NumberRevitFootings)
            FileGet(fn, AutoDeskModel.NumberRevitArcs)
            FileGet(fn, AutoDeskModel.NumberRevitMaterials)
            FileGet(fn, AutoDeskModel.NumberRevitLoadCases)
            FileGet(fn, AutoDeskModel.NumberRevitLoadCombos)
            FileGet(fn, AutoDeskModel.NumberRevitPointLoads)
            FileGet(fn, AutoDeskModel.NumberRevitLineLoads)
            FileGet(fn, AutoDeskModel.NumberRevitAreaLoads)

            ' ReDim to a count gives indices 0 through count, and the loops fill 1 through count,
            ' so slot 0 stays unused. With NumberRevitLevels = 3 the arrays have four slots and 1
            ' to 3 are read. A count of zero or less skips the ReDim, and the matching loop then
            ' runs no times, so the arrays are never indexed.
            If (AutoDeskModel.NumberRevitLevels > 0) Then
                ReDim AutoDeskModel.RevitLevels(AutoDeskModel.NumberRevitLevels)
                ReDim AutoDeskModel.StoryObjectNo(AutoDeskModel.NumberRevitLevels)
                ' RevitSpliceLevels is sized here but filled only in the version 5 and 6 block,
                ' after all other trailing data.
                ReDim AutoDeskModel.RevitSpliceLevels(AutoDeskModel.NumberRevitLevels)
            End If

            If (AutoDeskModel.NumberRevitLines > 0) Then
                ReDim AutoDeskModel.RevitLines(AutoDeskModel.NumberRevitLines)
                ReDim AutoDeskModel.LineObjectNo(AutoDeskModel.NumberRevitLines)
                ' RevitETABSColumnSplices, like the splice levels, is read only in the trailing
                ' block and only for versions 5 and 6.
                ReDim AutoDeskModel.RevitETABSColumnSplices(AutoDeskModel.NumberRevitLines)
            End If

            If (AutoDeskModel.NumberRevitWalls > 0) Then
                ReDim AutoDeskModel.RevitWalls(AutoDeskModel.NumberRevitWalls)
                ReDim AutoDeskModel.WallAreaObjectNo(AutoDeskModel.NumberRevitWalls)
            End If

            If (AutoDeskModel.NumberRevitGrids > 0) Then
                ReDim AutoDeskModel.RevitGrids(AutoDeskModel.NumberRevitGrids)
            End If

            If (AutoDeskModel.NumberRevitFloors > 0) Then
                ReDim AutoDeskModel.RevitFloors(AutoDeskModel.NumberRevitFloors)
                ReDim AutoDeskModel.FloorAreaObjectNo(AutoDeskModel.NumberRevitFloors)
            End If

            If (AutoDeskModel.NumberRevitFootings > 0) Then
                ReDim AutoDeskModel.RevitFootings(AutoDeskModel.NumberRevitFootings)
            End If

            If (AutoDeskModel.NumberRevitArcs > 0) Then
                ReDim AutoDeskModel.RevitArcs(AutoDeskModel.NumberRevitArcs)
            End If

            If (AutoDeskModel.NumberRevitMaterials > 0) Then
                ReDim AutoDeskModel.RevitMaterials(AutoDeskModel.NumberRevitMaterials)
                ReDim AutoDeskModel.MaterialObjectNo(AutoDeskModel.NumberRevitMaterials)
            End If

            If (AutoDeskModel.NumberRevitLoadCases > 0) Then
                ReDim AutoDeskModel.RevitLoadCases(AutoDeskModel.NumberRevitLoadCases)
                ReDim AutoDeskModel.LoadCaseObjectNo(AutoDeskModel.NumberRevitLoadCases)
            End If

            If (AutoDeskModel.NumberRevitLoadCombos > 0) Then
                ReDim AutoDeskModel.RevitLoadCombos(AutoDeskModel.NumberRevitLoadCombos)
                ReDim AutoDeskModel.LoadComboObjectNo(AutoDeskModel.NumberRevitLoadCombos)
            End If

            If (AutoDeskModel.NumberRevitPointLoads > 0) Then
                ReDim AutoDeskModel.RevitPointLoads(AutoDeskModel.NumberRevitPointLoads)
                ReDim AutoDeskModel.PointLoadObjectNo(AutoDeskModel.NumberRevitPointLoads)
            End If

            If (AutoDeskModel.NumberRevitLineLoads > 0) Then
                ReDim AutoDeskModel.RevitLineLoads(AutoDeskModel.NumberRevitLineLoads)
                ReDim AutoDeskModel.LineLoadObjectNo(AutoDeskModel.NumberRevitLineLoads)
            End If

            If (AutoDeskModel.NumberRevitAreaLoads > 0) Then
                ReDim AutoDeskModel.RevitAreaLoads(AutoDeskModel.NumberRevitAreaLoads)
                ReDim AutoDeskModel.AreaLoadObjectNo(AutoDeskModel.NumberRevitAreaLoads)
            End If

            ' Maps each elevation to the first level read at it; the ContainsKey test keeps later
            ' levels from replacing it. cLevelElevCompare decides which elevations count as equal.
            ' If levels 1 and 2 both sit at the same elevation, the entry keeps 1.
            AutoDeskModel.levelIndicesByElevation = New SortedDictionary(Of Double, Integer)(New CydeRenGeom.cLevelElevCompare)
            For i = 1 To AutoDeskModel.NumberRevitLevels
                FileGet(fn, AutoDeskModel.RevitLevels(i))
                If Not AutoDeskModel.levelIndicesByElevation.ContainsKey(AutoDeskModel.RevitLevels(i).Elevation) Then
                    AutoDeskModel.levelIndicesByElevation(AutoDeskModel.RevitLevels(i).Elevation) = i
                End If
                ' In the file each level record is directly followed by its object number, so the
                ' two reads must stay paired in this order.
                FileGet(fn, AutoDeskModel.StoryObjectNo(i))
            Next

            ' Lines get three indexes: by integer ID, by Revit unique id and by ETABS GUID. All
            ' three are set through the indexer, so a repeated key keeps the last line index read.
            AutoDeskModel.rvtLinesIDsToIndices = New SortedDictionary(Of Integer, Integer)
            AutoDeskModel.rvtLinesUniqueIdsToIndices = New SortedDictionary(Of String, Integer)
            AutoDeskModel.rvtLinesETABSGuidsToIndices = New SortedDictionary(Of Guid, Integer)
            For i = 1 To AutoDeskModel.NumberRevitLines
                FileGet(fn, AutoDeskModel.RevitLines(i))
                FileGet(fn, AutoDeskModel.LineObjectNo(i))

                ' Lines with an empty or missing unique id are left out of the unique id index.
                If Not String.IsNullOrEmpty(AutoDeskModel.RevitLines(i).GUIDS.RevitGUID) Then
                    AutoDeskModel.rvtLinesUniqueIdsToIndices(AutoDeskModel.RevitLines(i).GUIDS.RevitGUID) = i
                End If

                ' ETABS GUIDs are indexed only for version 5 and later files. A string that does
                ' not parse as a Guid throws; the Catch swallows it, so that line is just missing
                ' from the GUID index and loading goes on.
                If (EXRFileVersionNumber >= 5 And Not String.IsNullOrEmpty(AutoDeskModel.RevitLines(i).GUIDS.ETABSGUID)) Then
                    Try
                        Dim lineEtabsGuid = New Guid(AutoDeskModel.RevitLines(i).GUIDS.ETABSGUID)
                        AutoDeskModel.rvtLinesETABSGuidsToIndices(lineEtabsGuid) = i
                    Catch e As Exception

                    End Try
                End If

                ' LineType 1 lines are added to columnStacks, grouped by their 2D location, with
                ' each location holding an elevation-to-index map sorted by cLevelElevCompare.
                If AutoDeskModel.RevitLines(i).LineType = 1 Then
                    ' column
                    Dim columnLocation2D = AutoDeskModel.RevitLines(i).NodePoint1_2D
                    If Not AutoDeskModel.columnStacks.ContainsKey(columnLocation2D) Then
                        AutoDeskModel.columnStacks(columnLocation2D) = New SortedDictionary(Of Double, Integer)(New CydeRenGeom.cLevelElevCompare)
                    End If

                    ' The key is the lower end of the column whatever its direction: z1 = 12 and
                    ' z2 = 0 gives key 0. A second column at the same location with the same
                    ' bottom replaces the first.
                    Dim z = Math.Min(AutoDeskModel.RevitLines(i).z1, AutoDeskModel.RevitLines(i).z2)
                    AutoDeskModel.columnStacks(columnLocation2D)(z) = i
                End If

                ' Only positive IDs go into the ID index, so records with ID 0 or less can be
                ' found only by unique id or GUID.
                ns = AutoDeskModel.RevitLines(i).ID
                If ns > 0 Then
                    AutoDeskModel.rvtLinesIDsToIndices(ns) = i
                End If
            Next

            ' A wall unique id maps to a list because several wall records can carry the same
            ' Revit unique id. Opening records get their own unique id and GUID maps and are never
            ' added to the ID index.
            AutoDeskModel.rvtWallsIDsToIndices = New SortedDictionary(Of Integer, Integer)
            AutoDeskModel.rvtWallsUniqueIdsToIndices = New SortedDictionary(Of String, List(Of Integer))
            AutoDeskModel.rvtWallsETABSGuidsToIndices = New SortedDictionary(Of Guid, Integer)
            AutoDeskModel.rvtWallOpeningUniqueIdsToIndices = New SortedDictionary(Of String, Integer)
            AutoDeskModel.rvtWallOpeningETABSGuidsToIndices = New SortedDictionary(Of Guid, Integer)
            For i = 1 To AutoDeskModel.NumberRevitWalls
                FileGet(fn, AutoDeskModel.RevitWalls(i))
                FileGet(fn, AutoDeskModel.WallAreaObjectNo(i))

                ' isOpeningProp sends each record to either the opening maps or the wall maps,
                ' never to both.
                If (AutoDeskModel.RevitWalls(i).isOpeningProp) Then
                    If Not String.IsNullOrEmpty(AutoDeskModel.RevitWalls(i).GUIDS.RevitGUID) Then
                        AutoDeskModel.rvtWallOpeningUniqueIdsToIndices(AutoDeskModel.RevitWalls(i).GUIDS.RevitGUID) = i
                    End If

                    If (EXRFileVersionNumber >= 5 And Not String.IsNullOrEmpty(AutoDeskModel.RevitWalls(i).GUIDS.ETABSGUID)) Then
                        Try
                            Dim wallEtabsGuid = New Guid(AutoDeskModel.RevitWalls(i).GUIDS.ETABSGUID)
                            AutoDeskModel.rvtWallOpeningETABSGuidsToIndices(wallEtabsGuid) = i
                        Catch e As Exception

                        End Try
                    End If
                Else
                    ' Each wall record sharing a unique id is added to that id's list: records 4
                    ' and 7 with one id give a list of {4, 7}.
                    Dim wallUniqueId = AutoDeskModel.RevitWalls(i).GUIDS.RevitGUID
                    If Not String.IsNullOrEmpty(wallUniqueId) Then
                        If AutoDeskModel.rvtWallsUniqueIdsToIndices.ContainsKey(wallUniqueId) Then
                            AutoDeskModel.rvtWallsUniqueIdsToIndices(wallUniqueId).Add(i)
                        Else
                            AutoDeskModel.rvtWallsUniqueIdsToIndices(wallUniqueId) = New List(Of Integer) From {i}
                        End If
                    End If

                    If (EXRFileVersionNumber >= 5 And Not String.IsNullOrEmpty(AutoDeskModel.RevitWalls(i).GUIDS.ETABSGUID)) Then
                        Try
                            Dim wallEtabsGuid = New Guid(AutoDeskModel.RevitWalls(i).GUIDS.ETABSGUID)
                            AutoDeskModel.rvtWallsETABSGuidsToIndices(wallEtabsGuid) = i
                        Catch e As Exception

                        End Try
                    End If

                    ' Only non-opening walls with a positive ID go into the ID index.
                    ns = AutoDeskModel.RevitWalls(i).ID
                    If (ns > 0) Then
                        AutoDeskModel.rvtWallsIDsToIndices(ns) = i
                    End If
                End If
            Next

            ' Each grid record is followed by an object number, which must be read to keep the
            ' file aligned even though it is kept only in this local array.
            Dim GridObjectNo() As Integer
            ' This ReDim runs even when there are no grids, giving a one-slot array; the loop then
            ' runs no times.
            ReDim GridObjectNo(AutoDeskModel.NumberRevitGrids)
            AutoDeskModel.rvtGridsUniqueIdsToIndices = New SortedDictionary(Of String, Integer)
            AutoDeskModel.rvtGridsETABSGuidsToIndices = New SortedDictionary(Of Guid, Integer)
            For i = 1 To AutoDeskModel.NumberRevitGrids
                FileGet(fn, AutoDeskModel.RevitGrids(i))
                FileGet(fn, GridObjectNo(i))

                If Not String.IsNullOrEmpty(AutoDeskModel.RevitGrids(i).GUIDS.RevitGUID) Then
                    AutoDeskModel.rvtGridsUniqueIdsToIndices(AutoDeskModel.RevitGrids(i).GUIDS.RevitGUID) = i
                End If

                If (EXRFileVersionNumber >= 5 And Not String.IsNullOrEmpty(AutoDeskModel.RevitGrids(i).GUIDS.ETABSGUID)) Then
                    Try
                        Dim gridEtabsGuid = New Guid(AutoDeskModel.RevitGrids(i).GUIDS.ETABSGUID)
                        AutoDeskModel.rvtGridsETABSGuidsToIndices(gridEtabsGuid) = i
                    Catch e As Exception

                    End Try
                End If
            Next

            ' Floors mirror walls, except the list-valued unique id map is the one for openings
            ' here, while ordinary floors map one unique id to a single index.
            AutoDeskModel.rvtFloorsIDsToIndices = New SortedDictionary(Of Integer, Integer)
            AutoDeskModel.rvtFloorsUniqueIdsToIndices = New SortedDictionary(Of String, Integer)
            AutoDeskModel.rvtFloorsETABSGuidsToIndices = New SortedDictionary(Of Guid, Integer)
            AutoDeskModel.rvtFloorOpeningUniqueIdsToIndices = New SortedDictionary(Of String, List(Of Integer))
            AutoDeskModel.rvtFloorOpeningETABSGuidsToIndices = New SortedDictionary(Of Guid, Integer)
            For i = 1 To AutoDeskModel.NumberRevitFloors
                FileGet(fn, AutoDeskModel.RevitFloors(i))
                FileGet(fn, AutoDeskModel.FloorAreaObjectNo(i))
                ' IsOpening splits floor records between the opening maps and the floor maps;
                ' openings are never added to the ID index.
                If AutoDeskModel.RevitFloors(i).IsOpening Then
                    If Not String.IsNullOrEmpty(AutoDeskModel.RevitFloors(i).GUIDS.RevitGUID) Then
                        If AutoDeskModel.rvtFloorOpeningUniqueIdsToIndices.ContainsKey(AutoDeskModel.RevitFloors(i).GUIDS.RevitGUID) Then
                            AutoDeskModel.rvtFloorOpeningUniqueIdsToIndices(AutoDeskModel.RevitFloors(i).GUIDS.RevitGUID).Add(i)
                        Else
                            AutoDeskModel.rvtFloorOpeningUniqueIdsToIndices(AutoDeskModel.RevitFloors(i).GUIDS.RevitGUID) = New List(Of Integer) From {i}
                        End If
                    End If

                    If (EXRFileVersionNumber >= 5 And Not String.IsNullOrEmpty(AutoDeskModel.RevitFloors(i).GUIDS.ETABSGUID)) Then
                        Try
                            Dim floorEtabsGuid = New Guid(AutoDeskModel.RevitFloors(i).GUIDS.ETABSGUID)
                            AutoDeskModel.rvtFloorOpeningETABSGuidsToIndices(floorEtabsGuid) = i
                        Catch e As Exception

                        End Try
                    End If
                Else
                    ' A floor unique id that appears again is overwritten by the later record
                    ' index, unlike floor openings, which collect all of them.
                    If Not String.IsNullOrEmpty(AutoDeskModel.RevitFloors(i).GUIDS.RevitGUID) Then
                        AutoDeskModel.rvtFloorsUniqueIdsToIndices(AutoDeskModel.RevitFloors(i).GUIDS.RevitGUID) = i
                    End If

                    If (EXRFileVersionNumber >= 5 And Not String.IsNullOrEmpty(AutoDeskModel.RevitFloors(i).GUIDS.ETABSGUID)) Then
                        Try
                            Dim floorEtabsGuid = New Guid(AutoDeskModel.RevitFloors(i).GUIDS.ETABSGUID)
                            AutoDeskModel.rvtFloorsETABSGuidsToIndices(floorEtabsGuid) = i
                        Catch e As Exception

                        End Try
                    End If

                    ns = AutoDeskModel.RevitFloors(i).ID
                    ' Non-positive IDs and the three listed values are kept out of the floor ID
                    ' index. ID 1000 is skipped, while ID 1001 is indexed.
                    If ns > 0 AndAlso ns <> 9998 AndAlso ns <> 9999 AndAlso ns <> 1000 Then
                        AutoDeskModel.rvtFloorsIDsToIndices(ns) = i
                    End If
                End If
            Next

            ' Footing object numbers follow each footing record and go into a local array, read
            ' only so the next records line up.
            Dim FooterObjectNo() As Integer
            ReDim FooterObjectNo(AutoDeskModel.NumberRevitFootings)
            For i = 1 To AutoDeskModel.NumberRevitFootings
                FileGet(fn, AutoDeskModel.RevitFootings(i))
                FileGet(fn, FooterObjectNo(i))
            Next

            ' Arc records have no object number after them in the file, so only the record itself
            ' is read.
            For i = 1 To AutoDeskModel.NumberRevitArcs
                FileGet(fn, AutoDeskModel.RevitArcs(i))
            Next

            ' Material names are compared ignoring case, so Steel and STEEL share one key and the
            ' later index wins; empty names are not indexed.
            AutoDeskModel.rvtMaterialNameToIndices = New SortedDictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
            For i = 1 To AutoDeskModel.NumberRevitMaterials
                FileGet(fn, AutoDeskModel.RevitMaterials(i))
                FileGet(fn, AutoDeskModel.MaterialObjectNo(i))

                If Not String.IsNullOrEmpty(AutoDeskModel.RevitMaterials(i).MaterialName) Then
                    AutoDeskModel.rvtMaterialNameToIndices(AutoDeskModel.RevitMaterials(i).MaterialName) = i
                End If
            Next

            ' Load case names use the same case-insensitive, last-one-wins rule as material names.
            AutoDeskModel.rvtLoadCaseNamesToIndices = New SortedDictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
            For i = 1 To AutoDeskModel.NumberRevitLoadCases
                FileGet(fn, AutoDeskModel.RevitLoadCases(i))
                FileGet(fn, AutoDeskModel.LoadCaseObjectNo(i))

                If Not String.IsNullOrEmpty(AutoDeskModel.RevitLoadCases(i).Name) Then
                    AutoDeskModel.rvtLoadCaseNamesToIndices(AutoDeskModel.RevitLoadCases(i).Name) = i
                End If
            Next

            ' Load combination names follow the same case-insensitive, last-one-wins rule as load
            ' cases.
            AutoDeskModel.rvtLoadComboNamesToIndices = New SortedDictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
            For i = 1 To AutoDeskModel.NumberRevitLoadCombos
                FileGet(fn, AutoDeskModel.RevitLoadCombos(i))
                FileGet(fn, AutoDeskModel.LoadComboObjectNo(i))

                If Not String.IsNullOrEmpty(AutoDeskModel.RevitLoadCombos(i).Name) Then
                    AutoDeskModel.rvtLoadComboNamesToIndices(AutoDeskModel.RevitLoadCombos(i).Name) = i
                End If
            Next

            ' A point load unique id maps to one index, so a repeated id keeps the last record.
            ' Line and area loads keep every index in a list instead.
            AutoDeskModel.rvtPointLoadsUniqueIdsToIndices = New SortedDictionary(Of String, Integer)
            AutoDeskModel.rvtPointLoadsETABSGuidsToIndices = New SortedDictionary(Of Guid, Integer)
            AutoDeskModel.rvtPointLoadIDsToIndices = New SortedDictionary(Of Integer, Integer)
            For i = 1 To AutoDeskModel.NumberRevitPointLoads
                FileGet(fn, AutoDeskModel.RevitPointLoads(i))
                FileGet(fn, AutoDeskModel.PointLoadObjectNo(i))

                If Not String.IsNullOrEmpty(AutoDeskModel.RevitPointLoads(i).GUIDS.RevitGUID) Then
                    AutoDeskModel.rvtPointLoadsUniqueIdsToIndices(AutoDeskModel.RevitPointLoads(i).GUIDS.RevitGUID) = i
                End If

                If (EXRFileVersionNumber >= 5 And Not String.IsNullOrEmpty(AutoDeskModel.RevitPointLoads(i).GUIDS.ETABSGUID)) Then
                    Try
                        Dim pointLoadEtabsGuid = New Guid(AutoDeskModel.RevitPointLoads(i).GUIDS.ETABSGUID)
                        AutoDeskModel.rvtPointLoadsETABSGuidsToIndices(pointLoadEtabsGuid) = i
                    Catch e As Exception

                    End Try
                End If

                ns = AutoDeskModel.RevitPointLoads(i).ID
                If (ns > 0) Then
                    AutoDeskModel.rvtPointLoadIDsToIndices(ns) = i
                End If
            Next

            ' Line loads can share a Revit unique id, so each id collects a list of record indexes
            ' in the order they are read.
            AutoDeskModel.rvtLineLoadIDsToIndices = New SortedDictionary(Of Integer, Integer)
            AutoDeskModel.rvtLineLoadsUniqueIdsToIndices = New SortedDictionary(Of String, List(Of Integer))
            AutoDeskModel.rvtLineLoadsETABSGuidsToIndices = New SortedDictionary(Of Guid, Integer)
            For i = 1 To AutoDeskModel.NumberRevitLineLoads
                FileGet(fn, AutoDeskModel.RevitLineLoads(i))
                FileGet(fn, AutoDeskModel.LineLoadObjectNo(i))

                If Not String.IsNullOrEmpty(AutoDeskModel.RevitLineLoads(i).GUIDS.RevitGUID) Then
                    If AutoDeskModel.rvtLineLoadsUniqueIdsToIndices.ContainsKey(AutoDeskModel.RevitLineLoads(i).GUIDS.RevitGUID) Then
                        AutoDeskModel.rvtLineLoadsUniqueIdsToIndices(AutoDeskModel.RevitLineLoads(i).GUIDS.RevitGUID).Add(i)
                    Else
                        AutoDeskModel.rvtLineLoadsUniqueIdsToIndices(AutoDeskModel.RevitLineLoads(i).GUIDS.RevitGUID) = New List(Of Integer) From {i}
                    End If
                End If

                If (EXRFileVersionNumber >= 5 And Not String.IsNullOrEmpty(AutoDeskModel.RevitLineLoads(i).GUIDS.ETABSGUID)) Then
                    Try
                        Dim lineLoadEtabsGuid = New Guid(AutoDeskModel.RevitLineLoads(i).GUIDS.ETABSGUID)
                        AutoDeskModel.rvtLineLoadsETABSGuidsToIndices(lineLoadEtabsGuid) = i
                    Catch e As Exception

                    End Try
                End If

                ns = AutoDeskModel.RevitLineLoads(i).ID
                If (ns > 0) Then
                    AutoDeskModel.rvtLineLoadIDsToIndices(ns) = i
                End If
            Next

            ' Area loads are indexed the same way as line loads: a list per unique id, a single
            ' index per GUID and per positive ID.
            AutoDeskModel.rvtAreaLoadIDsToIndices = New SortedDictionary(Of Integer, Integer)
            AutoDeskModel.rvtAreaLoadsUniqueIdsToIndices = New SortedDictionary(Of String, List(Of Integer))
            AutoDeskModel.rvtAreaLoadsETABSGuidsToIndices = New SortedDictionary(Of Guid, Integer)
            For i = 1 To AutoDeskModel.NumberRevitAreaLoads
                FileGet(fn, AutoDeskModel.RevitAreaLoads(i))
                FileGet(fn, AutoDeskModel.AreaLoadObjectNo(i))

                If Not String.IsNullOrEmpty(AutoDeskModel.RevitAreaLoads(i).GUIDS.RevitGUID) Then
                    If AutoDeskModel.rvtAreaLoadsUniqueIdsToIndices.ContainsKey(AutoDeskModel.RevitAreaLoads(i).GUIDS.RevitGUID) Then
                        AutoDeskModel.rvtAreaLoadsUniqueIdsToIndices(AutoDeskModel.RevitAreaLoads(i).GUIDS.RevitGUID).Add(i)
                    Else
                        AutoDeskModel.rvtAreaLoadsUniqueIdsToIndices(AutoDeskModel.RevitAreaLoads(i).GUIDS.RevitGUID) = New List(Of Integer) From {i}
                    End If
                End If

                If (EXRFileVersionNumber >= 5 And Not String.IsNullOrEmpty(AutoDeskModel.RevitAreaLoads(i).GUIDS.ETABSGUID)) Then
                    Try
                        Dim areaLoadEtabsGuid = New Guid(AutoDeskModel.RevitAreaLoads(i).GUIDS.ETABSGUID)
                        AutoDeskModel.rvtAreaLoadsETABSGuidsToIndices(areaLoadEtabsGuid) = i
                    Catch e As Exception

                    End Try
                End If

                ns = AutoDeskModel.RevitAreaLoads(i).ID
                If (ns > 0) Then
                    AutoDeskModel.rvtAreaLoadIDsToIndices(ns) = i
                End If
            Next
        End If

        ' The trailing block exists only in version 5 and 6 files; version 3 and 4 files end after
        ' the area loads, and True is returned.
        If AutoDeskModel.VersionNo >= 5 Then
            AutoDeskModel.originatingProgramName = ReadAutodeskModelString(fn)
            AutoDeskModel.originatingProgramVersion = ReadAutodeskModelString(fn)

            ' The flag after the two program strings is read into a local, so the reads that
            ' follow start at the right position.
            Dim isSupportedVersion = False
            FileGet(fn, isSupportedVersion)

            ' The GUID maps are read in the exact order they were written. Each helper reads one
            ' collection from fn into the model field passed to it, and these maps feed the
            ' conversions at the end.
            ReadGuidStringDictionary(fn, AutoDeskModel.storyGuidsToRevitUniqueIds)
            ReadGuidIntDictionary(fn, AutoDeskModel.storyGuidsToRevitIds)
            ReadGuidStringDictionary(fn, AutoDeskModel.gridGuidsToRevitUniqueIds)
            ReadGuidStringDictionary(fn, AutoDeskModel.lineGuidsToRevitUniqueIds)
            ReadGuidIntDictionary(fn, AutoDeskModel.lineGuidsToRevitIds)
            ReadGuidStringDictionary(fn, AutoDeskModel.floorAreaGuidsToRevitUniqueIds)
            ReadGuidIntDictionary(fn, AutoDeskModel.floorAreaGuidsToRevitIds)
            ' Typed by inference from the literal 0, so this is an Integer and FileGet consumes an
            ' Integer-sized field. It is reused for two more such fields after the splice data.
            Dim ifmiHandrailBlockStairHealer = 0
            FileGet(fn, ifmiHandrailBlockStairHealer)

            ReadGuidStringDictionary(fn, AutoDeskModel.wallAreaGuidsToRevitUniqueIds)
            ReadGuidIntDictionary(fn, AutoDeskModel.wallAreaGuidsToRevitIds)
            ReadGuidStringDictionary(fn, AutoDeskModel.wallOpeningGuidsToRevitUniqueIds)

            ' Load case and combination maps come as unique id and integer id pairs; point, line
            ' and area loads have unique id maps only.
            ReadGuidStringDictionary(fn, AutoDeskModel.loadCaseGuidsToRevitUniqueIds)
            ReadGuidIntDictionary(fn, AutoDeskModel.loadCaseGuidsToRevitIds)
            ReadGuidStringDictionary(fn, AutoDeskModel.loadComboGuidsToRevitUniqueIds)
            ReadGuidIntDictionary(fn, AutoDeskModel.loadComboGuidsToRevitIds)
            ReadGuidStringDictionary(fn, AutoDeskModel.PointLoadGuidsToRevitUniqueIds)
            ReadGuidStringDictionary(fn, AutoDeskModel.LineLoadGuidsToRevitUniqueIds)
            ReadGuidStringDictionary(fn, AutoDeskModel.AreaLoadGuidsToRevitUniqueIds)

            ' Deleted-object GUID sets follow, one per kind. Line and area loads get one set per
            ' direction or moment component.
            ReadGuidSortedSet(fn, AutoDeskModel.deletedLevelsGuids)
            ReadGuidSortedSet(fn, AutoDeskModel.deletedGridsGuids)
            ReadGuidSortedSet(fn, AutoDeskModel.deletedLinesGuids)
            ReadGuidSortedSet(fn, AutoDeskModel.deletedFloorsGuids)
            ReadGuidSortedSet(fn, AutoDeskModel.deletedWallsGuids)
            ReadGuidSortedSet(fn, AutoDeskModel.deletedLoadCasesGuids)
            ReadGuidSortedSet(fn, AutoDeskModel.deletedLoadCombosGuids)
            ReadGuidSortedSet(fn, AutoDeskModel.deletedPointLoadsGuids)
            ReadGuidSortedSet(fn, AutoDeskModel.deletedLineLoadsXGuids)
            ReadGuidSortedSet(fn, AutoDeskModel.deletedLineLoadsYGuids)
            ReadGuidSortedSet(fn, AutoDeskModel.deletedLineLoadsZGuids)
            ReadGuidSortedSet(fn, AutoDeskModel.deletedLineLoadsMXGuids)
            ReadGuidSortedSet(fn, AutoDeskModel.deletedLineLoadsMYGuids)
            ReadGuidSortedSet(fn, AutoDeskModel.deletedLineLoadsMZGuids)
            ReadGuidSortedSet(fn, AutoDeskModel.deletedAreaLoadsXGuids)
            ReadGuidSortedSet(fn, AutoDeskModel.deletedAreaLoadsYGuids)
            ReadGuidSortedSet(fn, AutoDeskModel.deletedAreaLoadsZGuids)
            ' These two sets are read into locals and not stored on the model, but they must be
            ' read for the meshed-object maps after them to line up.
            Dim deletedOpeningCutAutoDeskGuids As New SortedSet(Of Guid)
            Dim deletedEdgeRelFromPlaneGuids As New SortedSet(Of Guid)
            ReadGuidSortedSet(fn, deletedOpeningCutAutoDeskGuids)
            ReadGuidSortedSet(fn, deletedEdgeRelFromPlaneGuids)
            ' Meshed column, beam and brace entries map a GUID to strings; meshed wall and floor
            ' entries map a GUID to GUIDs. This decides which conversion helper each one uses
            ' below.
            ReadGuidToStringsSortedDictionary(fn, AutoDeskModel.meshedColumnObjectGuids)
            ReadGuidToStringsSortedDictionary(fn, AutoDeskModel.meshedBeamObjectGuids)
            ReadGuidToStringsSortedDictionary(fn, AutoDeskModel.meshedBraceObjectGuids)
            ReadGuidToGuidsSortedDictionary(fn, AutoDeskModel.meshedWallAreaObjectGuids)
            ReadGuidToGuidsSortedDictionary(fn, AutoDeskModel.meshedFloorAreaObjectGuids)
            ReadGuidSortedSet(fn, AutoDeskModel.deletedFloorOpeningsGuids)
            ReadGuidSortedSet(fn, AutoDeskModel.deletedWallOpeningsGuids)
            ReadGuidStringDictionary(fn, AutoDeskModel.floorOpeningGuidsToRevitUniqueIds)
            ReadGuidStringDictionary(fn, AutoDeskModel.wallOpeningGuidsToRevitUniqueIds)

            ' One splice level per level and one column splice per line, sized by the header
            ' counts. With a count of zero these loops run no times.
            For i = 1 To AutoDeskModel.NumberRevitLevels
                FileGet(fn, AutoDeskModel.RevitSpliceLevels(i))
            Next

            For i = 1 To AutoDeskModel.NumberRevitLines
                FileGet(fn, AutoDeskModel.RevitETABSColumnSplices(i))
            Next

            ' Two more Integer-sized fields close the stored data; both are read into the same
            ' local.
            FileGet(fn, ifmiHandrailBlockStairHealer)
            FileGet(fn, ifmiHandrailBlockStairHealer)

            ' All conversions run only after every map has been read, since each deleted GUID set
            ' is turned into Revit unique ids or ids through the maps read above. Kinds with no id
            ' map, such as grids and openings, get unique ids only.
            AutoDeskModel.deletedLevelsUniqueIds = ConvertETABSGuidsToUniqueIds(AutoDeskModel.deletedLevelsGuids, AutoDeskModel.storyGuidsToRevitUniqueIds)
            AutoDeskModel.deletedLevelsIds = ConvertETABSGuidsToIds(AutoDeskModel.deletedLevelsGuids, AutoDeskModel.storyGuidsToRevitIds)
            AutoDeskModel.deletedGridsUniqueIds = ConvertETABSGuidsToUniqueIds(AutoDeskModel.deletedGridsGuids, AutoDeskModel.gridGuidsToRevitUniqueIds)
            AutoDeskModel.deletedLinesUniqueIds = ConvertETABSGuidsToUniqueIds(AutoDeskModel.deletedLinesGuids, AutoDeskModel.lineGuidsToRevitUniqueIds)
            AutoDeskModel.deletedLinesIds = ConvertETABSGuidsToIds(AutoDeskModel.deletedLinesGuids, AutoDeskModel.lineGuidsToRevitIds)
            AutoDeskModel.deletedFloorsUniqueIds = ConvertETABSGuidsToUniqueIds(AutoDeskModel.deletedFloorsGuids, AutoDeskModel.floorAreaGuidsToRevitUniqueIds)
            AutoDeskModel.deletedFloorsIds = ConvertETABSGuidsToIds(AutoDeskModel.deletedFloorsGuids, AutoDeskModel.floorAreaGuidsToRevitIds)
            AutoDeskModel.deletedFloorOpeningsUniqueIds = ConvertETABSGuidsToUniqueIds(AutoDeskModel.deletedFloorOpeningsGuids, AutoDeskModel.floorOpeningGuidsToRevitUniqueIds)
            AutoDeskModel.deletedWallsUniqueIds = ConvertETABSGuidsToUniqueIds(AutoDeskModel.deletedWallsGuids, AutoDeskModel.wallAreaGuidsToRevitUniqueIds)
            AutoDeskModel.deletedWallsIds = ConvertETABSGuidsToIds(AutoDeskModel.deletedWallsGuids, AutoDeskModel.wallAreaGuidsToRevitIds)
            AutoDeskModel.deletedWallOpeningsUniqueIds = ConvertETABSGuidsToUniqueIds(AutoDeskModel.deletedWallOpeningsGuids, AutoDeskModel.wallOpeningGuidsToRevitUniqueIds)
            AutoDeskModel.deletedLoadCaseUniquesIds = ConvertETABSGuidsToUniqueIds(AutoDeskModel.deletedLoadCasesGuids, AutoDeskModel.loadCaseGuidsToRevitUniqueIds)
            AutoDeskModel.deletedLoadCaseIds = ConvertETABSGuidsToIds(AutoDeskModel.deletedLoadCasesGuids, AutoDeskModel.loadCaseGuidsToRevitIds)
            AutoDeskModel.deletedLoadCombosUniqueIds = ConvertETABSGuidsToUniqueIds(AutoDeskModel.deletedLoadCombosGuids, AutoDeskModel.loadComboGuidsToRevitUniqueIds)
            AutoDeskModel.deletedLoadCombosIds = ConvertETABSGuidsToIds(AutoDeskModel.deletedLoadCombosGuids, AutoDeskModel.loadComboGuidsToRevitIds)
            AutoDeskModel.deletedPointLoadsUniqueIds = ConvertETABSGuidsToUniqueIds(AutoDeskModel.deletedPointLoadsGuids, AutoDeskModel.PointLoadGuidsToRevitUniqueIds)
            ' All six line load component sets go through the same line load map, and the three
            ' area load sets share the area load map.
            AutoDeskModel.deletedLineLoadsXUniqueIds = ConvertETABSGuidsToUniqueIds(AutoDeskModel.deletedLineLoadsXGuids, AutoDeskModel.LineLoadGuidsToRevitUniqueIds)
            AutoDeskModel.deletedLineLoadsYUniqueIds = ConvertETABSGuidsToUniqueIds(AutoDeskModel.deletedLineLoadsYGuids, AutoDeskModel.LineLoadGuidsToRevitUniqueIds)
            AutoDeskModel.deletedLineLoadsZUniqueIds = ConvertETABSGuidsToUniqueIds(AutoDeskModel.deletedLineLoadsZGuids, AutoDeskModel.LineLoadGuidsToRevitUniqueIds)
            AutoDeskModel.deletedLineLoadsMXUniqueIds = ConvertETABSGuidsToUniqueIds(AutoDeskModel.deletedLineLoadsMXGuids, AutoDeskModel.LineLoadGuidsToRevitUniqueIds)
            AutoDeskModel.deletedLineLoadsMYUniqueIds = ConvertETABSGuidsToUniqueIds(AutoDeskModel.deletedLineLoadsMYGuids, AutoDeskModel.LineLoadGuidsToRevitUniqueIds)
            AutoDeskModel.deletedLineLoadsMZUniqueIds = ConvertETABSGuidsToUniqueIds(AutoDeskModel.deletedLineLoadsMZGuids, AutoDeskModel.LineLoadGuidsToRevitUniqueIds)
            AutoDeskModel.deletedAreaLoadsXUniqueIds = ConvertETABSGuidsToUniqueIds(AutoDeskModel.deletedAreaLoadsXGuids, AutoDeskModel.AreaLoadGuidsToRevitUniqueIds)
            AutoDeskModel.deletedAreaLoadsYUniqueIds = ConvertETABSGuidsToUniqueIds(AutoDeskModel.deletedAreaLoadsYGuids, AutoDeskModel.AreaLoadGuidsToRevitUniqueIds)
            AutoDeskModel.deletedAreaLoadsZUniqueIds = ConvertETABSGuidsToUniqueIds(AutoDeskModel.deletedAreaLoadsZGuids, AutoDeskModel.AreaLoadGuidsToRevitUniqueIds)
            ' Meshed columns, beams and braces resolve through the line maps, and meshed floors
            ' through the floor area maps. No unique id or id conversion is built here for meshed
            ' walls.
            AutoDeskModel.meshedColumnObjectUniqueIds = ConvertETABSGuidStringsToListOfUniqueIdsDict(AutoDeskModel.meshedColumnObjectGuids, AutoDeskModel.lineGuidsToRevitUniqueIds)
            AutoDeskModel.meshedColumnObjectIds = ConvertETABSGuidStringsToListOfIdsDict(AutoDeskModel.meshedColumnObjectGuids, AutoDeskModel.lineGuidsToRevitIds)
            AutoDeskModel.meshedBeamObjectUniqueIds = ConvertETABSGuidStringsToListOfUniqueIdsDict(AutoDeskModel.meshedBeamObjectGuids, AutoDeskModel.lineGuidsToRevitUniqueIds)
            AutoDeskModel.meshedBeamObjectIds = ConvertETABSGuidStringsToListOfIdsDict(AutoDeskModel.meshedBeamObjectGuids, AutoDeskModel.lineGuidsToRevitIds)
            AutoDeskModel.meshedBraceObjectUniqueIds = ConvertETABSGuidStringsToListOfUniqueIdsDict(AutoDeskModel.meshedBraceObjectGuids, AutoDeskModel.lineGuidsToRevitUniqueIds)
            AutoDeskModel.meshedBraceObjectIds = ConvertETABSGuidStringsToListOfIdsDict(AutoDeskModel.meshedBraceObjectGuids, AutoDeskModel.lineGuidsToRevitIds)
            AutoDeskModel.meshedFloorAreaObjectUniqueIds = ConvertETABSGuidsToListOfUniqueIdsDict(AutoDeskModel.meshedFloorAreaObjectGuids, AutoDeskModel.floorAreaGuidsToRevitUniqueIds)
            AutoDeskModel.meshedFloorAreaObjectIds = ConvertETABSGuidsToListOfIdsDict(AutoDeskModel.meshedFloorAreaObjectGuids, AutoDeskModel.floorAreaGuidsToRevitIds)
            ' The replacement GUIDs come from the meshed maps just read: the string form for the
            ' line kinds, the Guid form for floors and walls.
            AutoDeskModel.meshedColumnReplacementGuids = SetMeshedReplacementGuidStrings(AutoDeskModel.meshedColumnObjectGuids)
            AutoDeskModel.meshedBeamReplacementGuids = SetMeshedReplacementGuidStrings(AutoDeskModel.meshedBeamObjectGuids)
            AutoDeskModel.meshedBraceReplacementGuids = SetMeshedReplacementGuidStrings(AutoDeskModel.meshedBraceObjectGuids)
            AutoDeskModel.meshedFloorReplacementGuids = SetMeshedReplacementGuids(AutoDeskModel.meshedFloorAreaObjectGuids)
            AutoDeskModel.meshedWallReplacementGuids = SetMeshedReplacementGuids(AutoDeskModel.meshedWallAreaObjectGuids)
        End If
        ' Reached by every version from 0 through 6 once the earlier checks pass; only the
        ' refusals above return False.
        Return True
    End Function

#End Region

End Module
