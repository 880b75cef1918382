' Pushes an imported structural model into the open Revit document. UpDateDataToRevitApplication
' first runs the update routines for each category: levels, walls, openings, floors, frames, load
' cases, combinations and loads. Their returned sets and maps feed the later AddNew routines, and
' the element ids they hand back are gathered into one list that is deleted near the end of the
' first transaction. A second transaction only regenerates the document. A third rechecks framing
' and brace releases against the regenerated geometry. StructuralMemberBecameZeroLength decides
' whether a frame moved in the first pass has collapsed. Module-level switches such as
' ImportGeometry, ImportDesigns, the per-category Import flags and DoRevitSelectedItemsOnly choose
' which steps run.
Option Strict Off
Option Explicit On
Imports Autodesk.Revit.DB.ExtensibleStorage
Imports Autodesk.Revit.DB.Structure
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.DB.Plumbing
Imports Autodesk.Revit.DB.Mechanical
Imports Autodesk.Revit.DB.Electrical
Imports Autodesk.Revit.DB.Visual
Imports Autodesk.Revit.DB.Analysis
Imports Autodesk.Revit.Exceptions
Imports System.Collections.Generic

Partial Module modImport
#Region "Update Revit Applications"
    ''' <summary>
    ''' Runs the whole import in a fixed order. Existing elements are updated before new ones are
    ''' added, because each update step returns the numbers and maps its matching add step consumes.
    ''' Frames also need the floor map from the floor update. Every failure lands in the outer
    ''' Catch, which disposes whichever transaction tUpdateProject1 holds at that moment. A
    ''' transaction committed earlier stays committed, so a failure in the third transaction keeps
    ''' the first one's changes.
    ''' </summary>
    Friend Sub UpDateDataToRevitApplication(ByVal AutodeskModel As S_AutoDeskModel)
        Dim LoadCombinations As ICollection(Of ElementId)
        Dim iC As Integer
        Dim i As Integer
        Dim tUpdateProject1 As Transaction
        Dim EltsToBeDeleted As List(Of ElementId)
        Try
            ' The call fetches every element only to report how many there are. The collection is
            ' not used after this.
            LoadCombinations = RevitDBUtils.GetAllElements(True)


            sForm.lstActivity.Items.Add(LoadCombinations _
                                            .Count.ToString + "  Revit Elements ")

            sForm.lstActivity.Items.Add(" ")
            ' Each counter line starts at 0 out of the model's total for that category. The
            ' routines called below may rewrite these list items as they progress.
            sForm.lstActivity.Items.Add("  Total Levels Updated..(0/" _
                                        & Trim(Str(AutodeskModel.NumberRevitLevels)) & ")")
            sForm.lstActivity.Items.Add("  Total Grids Updated...(0/" _
                                        & Trim(Str(AutodeskModel.NumberRevitGrids)) & ")")
            sForm.lstActivity.Items.Add("  Total Frames Updated..(0 /" _
                                        & Trim(Str(AutodeskModel.NumberRevitLines)) & ")")
            sForm.lstActivity.Items.Add("  Total Frames Moved...(0 /" _
                                       & Trim(Str(AutodeskModel.NumberRevitLines)) & ")")
            sForm.lstActivity.Items.Add("  Total Walls Updated...(0 /" _
                                         & Trim(Str(AutodeskModel.NumberRevitWalls)) & ")")
            sForm.lstActivity.Items.Add("  Total Walls Moved...(0 /" _
           & Trim(Str(AutodeskModel.NumberRevitWalls)) & ")")
            sForm.lstActivity.Items.Add("  Total Floors Updated...(0/" _
                                        & Trim(Str(AutodeskModel.NumberRevitFloors)) & ")")
            sForm.lstActivity.Items.Add("  Total Openings Updated...(0/" _
                                       & Trim(Str(NoEOpenings)) & ")")
            sForm.lstActivity.Items.Add("  Total Load Cases Updated...(0/" _
                             & Trim(Str(NoEOpenings)) & ")")
            sForm.lstActivity.Items.Add("  Total Point Loads Updated...(0/" _
                                        & Trim(Str(AutodeskModel.NumberRevitPointLoads)) & ")")
            sForm.lstActivity.Items.Add("  Total Line Loads Updated...(0/" _
                                        & Trim(Str(AutodeskModel.NumberRevitLineLoads)) & ")")
            sForm.lstActivity.Items.Add("  Total Area Loads Updated...(0/" _
                                        & Trim(Str(AutodeskModel.NumberRevitAreaLoads)) & ")")
            sForm.lstActivity.Items.Add("  Total Load Combos Updated...(0/" _
                                       & Trim(Str(AutodeskModel.NumberRevitLoadCombos)) & ")")

            sForm.lstActivity.Items.Add(" ")

            sForm.lstActivity.Items.Add(" ")

            sForm.lstActivity.Items.Add(" ")

            sForm.lstActivity.Items.Add(" ")

            sForm.lstActivity.Items.Add(" ")

            sForm.lstActivity.Items.Add(" ")

            sForm.lstActivity.Items.Add(" ")

            sForm.lstActivity.Items.Add(" ")

            ' i is handed to every AddNew routine. After ETABS meshed columns are added it is
            ' raised by one, while iC goes only to the update routines.
            i = 15
            iC = 0

            ' Every change up to the deletion and the commit below belongs to this one
            ' transaction. Each cancel checkpoint disposes it instead of committing, so a
            ' cancelled run keeps nothing from this pass.
            tUpdateProject1 = New Transaction(pApplication.ActiveUIDocument.Document,
                                         "Update Revit Project 1/2")
            tUpdateProject1.Start()


            ' Only file version 3 creates stories here. Other versions update existing levels
            ' instead, and skip that when only selected Revit items are being processed.
            If EXRFileVersionNumber = 3 Then
                AddNewStories(AutodeskModel)
            Else
                If Not DoRevitSelectedItemsOnly Then
                    UpdateLevelsToRevitApplication(AutodeskModel.NumberRevitLevels,
                    AutodeskModel.RevitLevels)
                End If

            End If
            ' Writes a log note only when exactly one of ImportGeometry or ImportDesigns is on,
            ' naming which half of the update runs. When both are off, the else branch still
            ' reports designs and magnitudes.
            If Not (ImportGeometry And ImportDesigns) Then
                WriteLogFileLine(" ")
                If ImportGeometry Then
                    WriteLogFileLine("Updating locations and releases only.")
                Else
                    WriteLogFileLine("Updating designs and magnitudes only.")
                End If
                WriteLogFileLine(" ")
            End If

            ' Collects ids from every step for a single Document.Delete call at the end. Deleting
            ' one by one would disturb elements the later steps still look up.
            EltsToBeDeleted = New List(Of ElementId)

            ' Registers the XML section names in a fixed order, codes 5 to 22. The later steps
            ' presumably write into these sections, so these calls must come before any update or
            ' add routine.
            XMLMainElementAdd("Update-Wall", "5", 0, Nothing, Nothing)
            XMLMainElementAdd("Update-Floor", "6", 0, Nothing, Nothing)
            XMLMainElementAdd("Update-Frame", "7", 0, Nothing, Nothing)
            XMLMainElementAdd("Update-Load-Case", "8", 0, Nothing, Nothing)
            XMLMainElementAdd("Update-Point-Load", "9", 0, Nothing, Nothing)
            XMLMainElementAdd("Update-Line-Load", "10", 0, Nothing, Nothing)
            XMLMainElementAdd("Update-Area-Load", "11", 0, Nothing, Nothing)
            XMLMainElementAdd("Update-Load-Combo", "12", 0, Nothing, Nothing)
            XMLMainElementAdd("Add-New-Level", "13", 0, Nothing, Nothing)
            XMLMainElementAdd("Add-New-Frame", "14", 0, Nothing, Nothing)
            XMLMainElementAdd("Add-New-Floor", "15", 0, Nothing, Nothing)
            XMLMainElementAdd("Add-New-Wall", "16", 0, Nothing, Nothing)
            XMLMainElementAdd("Add-New-LoadCase", "17", 0, Nothing, Nothing)
            XMLMainElementAdd("Add-New-PointLoad", "18", 0, Nothing, Nothing)
            XMLMainElementAdd("Add-New-LineLoad", "19", 0, Nothing, Nothing)
            XMLMainElementAdd("Add-New-AreaLoad", "20", 0, Nothing, Nothing)
            XMLMainElementAdd("Add-New-LoadCombo", "21", 0, Nothing, Nothing)
            XMLMainElementAdd("Delete-Objects", "22", 0, Nothing, Nothing)
            ' These maps are created even when walls are not imported, so the wall-move step and
            ' AddNewWalls below always receive an object, possibly empty.
            Dim NewWallIdsByOpeningNumber As _
        New SortedDictionary(Of Integer, ElementId)
            Dim NewFloorIdsByOpeningNumber As _
                    New SortedDictionary(Of Integer, ElementId)
            Dim NewWallIdsByWallNumber As _
        New SortedDictionary(Of Integer, Integer)
            Dim NewWallLocationByWallNumber As _
New SortedDictionary(Of Integer, XYZ)
            Dim NewWallIdsByWallNumberForRevit As _
                   New SortedDictionary(Of Integer, ElementId)
            Dim deletedWallElementIds As _
                   New List(Of ElementId)

            tmpNumberRevitOpenings = 0

            ' Updates matching walls and fills the passed-in maps with wall numbers, locations and
            ' Revit ids. The returned map by opening number is what AddNewWalls and
            ' AddNewWallOpenings later consume.
            If ImportWalls = True Then
                NewWallIdsByOpeningNumber = _
                    UpdateWallsToRevitApplication(AutodeskModel,
                                                  iC,
                                                  NewWallIdsByWallNumber,
                                                  NewWallLocationByWallNumber,
                                                  NewWallIdsByWallNumberForRevit,
                                                  deletedWallElementIds)

                ' Walls the update reports as deleted are queued for removal and logged under the
                ' "Walls" label.
                EltsToBeDeleted.AddRange(deletedWallElementIds)

                LogDeletedElements("Walls", deletedWallElementIds)

                ' Every id in the per-wall-number Revit map is queued as well. Ids written into
                ' that map later, by the wall-move loop, are queued there separately.
                EltsToBeDeleted.AddRange(
                    MakeListOfElementIds(NewWallIdsByWallNumberForRevit.Values, True))
            End If


            ' Wall openings are updated only when geometry and openings are both imported. The
            ' returned floor-by-opening map goes to AddNewWallOpenings.
            If ImportGeometry = True And ImportOpenings = True Then
                Dim revitOpeningsToBeDeleted As New List(Of ElementId)
                NewFloorIdsByOpeningNumber = UpdateWallOpeningsToRevitApplication(AutodeskModel, iC,
                                          revitOpeningsToBeDeleted)
                EltsToBeDeleted.AddRange(revitOpeningsToBeDeleted)
                LogDeletedElements("Wall Opening", revitOpeningsToBeDeleted)
            End If

            ' First cancel checkpoint. No DoEvents precedes it, so it sees only a cancel already
            ' registered by the form.
            If GetFormCancelled() = True Then
                tUpdateProject1.Dispose()
                Exit Sub
            End If

            Dim NewFloorIdsByFloorNumber As _
             SortedDictionary(Of Integer, ElementId)
            Dim NewFloorIdsByFloorNumberForRevit As _
    SortedDictionary(Of Integer, ElementId)
            Dim NewWallIdsByWallOpeningNumber As _
SortedDictionary(Of Integer, ElementId)

            Dim revitFloorOpeningIds As _
            SortedDictionary(Of Integer, ElementId)

            Dim deletedFloorElementIds As List(Of ElementId)

            NewFloorIdsByFloorNumber = New _
            SortedDictionary(Of Integer, ElementId)

            NewWallIdsByWallOpeningNumber = New _
                SortedDictionary(Of Integer, ElementId)

            deletedFloorElementIds = New List(Of ElementId)

            NewFloorIdsByFloorNumberForRevit = New _
                SortedDictionary(Of Integer, ElementId)

            revitFloorOpeningIds = New _
                 SortedDictionary(Of Integer, ElementId)

            ' Floors are updated before frames because UpdateFramesToRevitApplication receives
            ' NewFloorIdsByFloorNumber. If floors are not imported, that map stays empty.
            If ImportFloors = True Then
                NewFloorIdsByFloorNumber = UpdateFloorsToRevitApplication(
                    AutodeskModel,
                    iC,
                    NewFloorIdsByFloorNumberForRevit,
                    deletedFloorElementIds)

                EltsToBeDeleted.AddRange(deletedFloorElementIds)
                LogDeletedElements("Floor", deletedFloorElementIds)

                ' Ids left in the per-floor-number Revit map are queued for deletion, as with
                ' walls.
                EltsToBeDeleted.AddRange(
                   MakeListOfElementIds(NewFloorIdsByFloorNumberForRevit.Values, True))
            End If

            ' Updates floor openings and fills revitFloorOpeningIds. Every id in that map is
            ' queued for deletion, and the same map is later handed to AddNewFloorOpenings.
            If ImportGeometry = True And ImportOpenings = True Then
                Dim revitOpeningsToBeDeleted As New List(Of ElementId)
                NewWallIdsByWallOpeningNumber = UpdateFloorOpeningsToRevitApplication(AutodeskModel,
                                    iC,
                                   revitFloorOpeningIds,
                                   revitOpeningsToBeDeleted)

                EltsToBeDeleted.AddRange(revitOpeningsToBeDeleted)
                LogDeletedElements("Floor Opening", revitOpeningsToBeDeleted)

                EltsToBeDeleted.AddRange(MakeListOfElementIds(revitFloorOpeningIds.Values, True))
            End If
            If GetFormCancelled() = True Then
                tUpdateProject1.Dispose()
                Exit Sub
            End If

            Dim deletedElementIds As List(Of ElementId)

            ' NewFrameIdsByFrameNumber holds frame numbers, not element ids. newFrameIdsByWrongDim
            ' maps a Revit element id integer to a model frame number, and both the move step and
            ' the zero-length check rely on that key/value order.
            Dim NewFrameIdsByFrameNumber As _
          SortedSet(Of Integer)
            Dim StructuralFramingIds As List(Of ElementId)
            Dim newFrameLocationByFrameNumerForRevit As _
                SortedDictionary(Of Integer, XYZ)
            Dim newFrameIdsByWrongDim As _
                 SortedDictionary(Of Integer, Integer)
            Dim NewFrameIdsByFrameNumberForRevit As _
                 SortedDictionary(Of Integer, ElementId)

            deletedElementIds = New List(Of ElementId)

            NewFrameIdsByFrameNumber =
                New SortedSet(Of Integer)

            StructuralFramingIds = New List(Of ElementId)
            newFrameLocationByFrameNumerForRevit = New SortedDictionary(Of Integer, XYZ)
            newFrameIdsByWrongDim = New SortedDictionary(Of Integer, Integer)
            NewFrameIdsByFrameNumberForRevit =
                New SortedDictionary(Of Integer, ElementId)
            ' Updates existing frames and returns the set of frame numbers later passed to
            ' AddNewLines. It also fills the wrong-dimension map, the location map and the
            ' per-number Revit id map used right after.
            If ImportFrames = True Then
                NewFrameIdsByFrameNumber =
                    UpdateFramesToRevitApplication(AutodeskModel,
                                                   iC,
                                                   newFrameIdsByWrongDim,
                                                   newFrameLocationByFrameNumerForRevit,
                                                   NewFrameIdsByFrameNumberForRevit,
                                                   deletedElementIds,
                                                   NewFloorIdsByFloorNumber)

                EltsToBeDeleted.AddRange(deletedElementIds)
                LogDeletedElements("Structural Member", deletedElementIds)
                ' Frames whose dimensions no longer match are moved only when geometry is
                ' imported. MoveRevitFrames fills revitId_idNo, keyed by Revit id integer with the
                ' model frame number as the value, and may add ids to StructuralFramingIds for the
                ' third transaction.
                If ImportGeometry = True And newFrameIdsByWrongDim.Count > 0 Then
                    Dim revitId_idNo As SortedDictionary(Of Integer, Integer)
                    revitId_idNo = New SortedDictionary(Of Integer, Integer)
                    MoveRevitFrames(AutodeskModel,
                                        newFrameIdsByWrongDim,
                                        newFrameLocationByFrameNumerForRevit,
                                        StructuralFramingIds,
                                        revitId_idNo)

                    For Each kvp As KeyValuePair(Of Integer, Integer) In revitId_idNo

                        Dim revit_id As Integer = kvp.Value
                        NewFrameIdsByFrameNumber.Remove(revit_id)

                        Dim idNo As Integer = kvp.Key
                        Dim movedElementId As ElementId = New ElementId(idNo)
                        NewFrameIdsByFrameNumberForRevit(revit_id) = movedElementId
                        EltsToBeDeleted.Add(movedElementId)
                    Next
                End If
                EltsToBeDeleted.AddRange(
                    MakeListOfElementIds(NewFrameIdsByFrameNumberForRevit.Values, True))
            End If

            ' Walls are moved after frames and only when the wall update reported wall numbers.
            ' The loop mirrors the frame loop, but it removes the wall number from
            ' NewWallIdsByOpeningNumber, the map later given to AddNewWalls.
            If ImportWalls = True And NewWallIdsByWallNumber.Count > 0 Then
                Dim revitWallId_idNo As New SortedDictionary(Of Integer, Integer)
                MoveRevitWalls(AutodeskModel, NewWallIdsByWallNumber,
                                   NewWallLocationByWallNumber,
                                   revitWallId_idNo)

                For Each kvp As KeyValuePair(Of Integer, Integer) In revitWallId_idNo

                    Dim revit_id As Integer = kvp.Value
                    NewWallIdsByOpeningNumber.Remove(revit_id)

                    Dim idNo As Integer = kvp.Key
                    Dim movedElementId As ElementId = New ElementId(idNo)
                    NewWallIdsByWallNumberForRevit(revit_id) = movedElementId
                    EltsToBeDeleted.Add(movedElementId)
                Next
            End If

            ' DoEvents pumps pending window messages, so a Cancel click on the form can register
            ' before GetFormCancelled is read.
            Application.DoEvents()
            If GetFormCancelled() = True Then
                tUpdateProject1.Dispose()
                Exit Sub
            End If

            Dim NewPointLoadNumbers As SortedSet(Of Integer)
            Dim NewLineLoadNumbers As SortedSet(Of Integer)
            Dim NewAreaLoadNumbers As SortedSet(Of Integer)
            Dim loadCaseNames As SortedSet(Of Integer)
            ' Load data is adjusted when any load kind or load combinations are imported, even
            ' combinations alone. Load cases are updated and added only when designs are imported,
            ' so load cases exist before the combination and load steps that follow.
            If ImportPointLoads = True Or
                ImportLineLoads = True Or
                ImportAreaLoads = True Or
                ImportLoadCombos = True Then

                AdjustLoadsBeforeCreationInRevit(AutodeskModel.NumberRevitPointLoads, AutodeskModel.RevitPointLoads,
                                             AutodeskModel.NumberRevitLineLoads, AutodeskModel.RevitLineLoads,
                                             AutodeskModel.NumberRevitAreaLoads, AutodeskModel.RevitAreaLoads)
                ' The returned case set is passed to AddNewLoadCases. In selected-items-only mode
                ' no new cases are created.
                If ImportDesigns = True Then
                    'Update Existing Load Cases in Revit
                    loadCaseNames = UpdateLoadCasesToRevitApplication(AutodeskModel, iC, True)
                    If Not DoRevitSelectedItemsOnly Then
                        AddNewLoadCases(AutodeskModel, i, loadCaseNames)
                    End If
                End If

                Application.DoEvents()
                If GetFormCancelled() = True Then
                    tUpdateProject1.Dispose()
                    Exit Sub
                End If
            End If
            Dim NewLoadComboNumbers As SortedSet(Of Integer)
            NewLoadComboNumbers = New SortedSet(Of Integer)
            ' Combinations are updated only with designs on and outside selected-items-only mode.
            ' Otherwise the empty set stays and AddNewLoadCombos is skipped by the same condition
            ' later.
            If ImportDesigns = True And ImportLoadCombos = True And Not DoRevitSelectedItemsOnly Then
                NewLoadComboNumbers =
                    UpdateLoadCombosToRevitApplication(AutodeskModel, iC, True)

            End If
            Application.DoEvents()
            If GetFormCancelled() = True Then
                tUpdateProject1.Dispose()
                Exit Sub
            End If
            NewPointLoadNumbers = New SortedSet(Of Integer)
            ' Existing point loads returned in the not-modified list are queued for deletion and
            ' logged. The returned numbers go to AddNewPointLoads.
            If ImportPointLoads = True Then
                Dim revitPointLoadsNotModified As New List(Of ElementId)
                NewPointLoadNumbers =
                    UpdatePointLoadsToRevitApplication(AutodeskModel, iC, revitPointLoadsNotModified)
                EltsToBeDeleted.AddRange(revitPointLoadsNotModified)
                LogDeletedElements("Point Load", revitPointLoadsNotModified)
            End If
            Application.DoEvents()
            If GetFormCancelled() = True Then
                tUpdateProject1.Dispose()
                Exit Sub
            End If
            NewLineLoadNumbers = New SortedSet(Of Integer)
            ' Line loads follow the same pattern as point loads: leftovers are deleted and the
            ' returned numbers feed AddNewLineLoads.
            If ImportLineLoads = True Then
                Dim revitLineLoadsNotModified As New List(Of ElementId)
                NewLineLoadNumbers =
                    UpdateLineLoadsToRevitApplication(AutodeskModel, iC, revitLineLoadsNotModified)
                EltsToBeDeleted.AddRange(revitLineLoadsNotModified)
                LogDeletedElements("Line Load", revitLineLoadsNotModified)
            End If
            Application.DoEvents()
            If GetFormCancelled() = True Then
                tUpdateProject1.Dispose()
                Exit Sub
            End If
            NewAreaLoadNumbers = New SortedSet(Of Integer)
            Dim revitAreaLoadIds_idNos As SortedDictionary(Of Integer, ElementId)
            revitAreaLoadIds_idNos = New SortedDictionary(Of Integer, ElementId)
            ' Area loads return two things: leftovers to delete and a map of Revit ids. That map's
            ' values are also queued for deletion, and the same map is passed to AddNewAreaLoads.
            If ImportAreaLoads = True Then
                Dim revitAreaLoadsNotModified As New List(Of ElementId)
                NewAreaLoadNumbers = UpdateAreaLoadsToRevitApplication(AutodeskModel, iC,
                                                                           revitAreaLoadIds_idNos,
                                                                           revitAreaLoadsNotModified)
                EltsToBeDeleted.AddRange(revitAreaLoadsNotModified)
                LogDeletedElements("Area Load", revitAreaLoadsNotModified)

                EltsToBeDeleted.AddRange(
                    MakeListOfElementIds(revitAreaLoadIds_idNos.Values, True))
            End If

            Application.DoEvents()
            If GetFormCancelled() = True Then
                tUpdateProject1.Dispose()
                Exit Sub
            End If

            Dim newFrameLinesById As New SortedDictionary(Of Integer, ElementId)
            ' New frame lines are added only for a full geometry import of frames. The
            ' wrong-dimension pass below runs first so collapsed members are replaced rather than
            ' kept.
            If ImportGeometry = True And ImportFrames = True And Not DoRevitSelectedItemsOnly Then

                ' Regenerate so the analytical curves of frames moved by MoveRevitFrames reflect
                ' their new ends before their lengths are tested. When no frame was flagged the
                ' loop is empty and regeneration is skipped.
                If newFrameIdsByWrongDim.Count > 0 Then
                    pApplication.ActiveUIDocument.Document.Regenerate()
                End If

                For Each kvp As KeyValuePair(Of Integer, Integer) In newFrameIdsByWrongDim
                    Dim idNo As Integer = kvp.Key
                    Dim frameElementId As New ElementId(idNo)
                    Dim revit_id As Integer = kvp.Value

                    ' A moved member judged zero length is handled like a moved frame. Its number
                    ' is removed from the set, its id is queued for deletion and recorded under
                    ' its frame number before AddNewLines runs.
                    If StructuralMemberBecameZeroLength(idNo) Then
                        NewFrameIdsByFrameNumber.Remove(revit_id)
                        EltsToBeDeleted.Add(frameElementId)
                        NewFrameIdsByFrameNumberForRevit(revit_id) = frameElementId
                    End If
                Next


                ' Returns the new frame lines keyed by id. The third transaction passes them to
                ' AdjustNewBraceReleases.
                newFrameLinesById =
                    AddNewLines(AutodeskModel, i,
                                    NewFrameIdsByFrameNumber,
                                    NewFrameIdsByFrameNumberForRevit)

                ' Meshed members are added only for file versions 3 and 4. ColAddedEtabsMesh
                ' starts as the number of new frame lines and is shared by the column and the
                ' beam/brace routines.
                If EXRFileVersionNumber = 3 Or
                    EXRFileVersionNumber = 4 Then
                    ' create columns from ETABS Meshed Columns
                    Dim ColAddedEtabsMesh As Integer
                    ColAddedEtabsMesh = newFrameLinesById.Count
                    AddNewColumnsForETABSMeshedColumns(AutodeskModel,
                                                           i,
                                                           ColAddedEtabsMesh)

                    'create new beam and braces for ETABS meshed Beams and Braces
                    AddNewBeamsBracesForETABSMeshedBeamsBraces(AutodeskModel, i, ColAddedEtabsMesh)


                    ' The shared index i is raised by one only when ColAddedEtabsMesh is still
                    ' above zero after the meshed calls.
                    If ColAddedEtabsMesh > 0 Then
                        i = i + 1
                    End If
                End If

            End If

            Application.DoEvents()
            If GetFormCancelled() = True Then
                tUpdateProject1.Dispose()
                Exit Sub
            End If
            Dim numberOfFloorsAdded As Integer

            ' New floors come before floor openings. numberOfFloorsAdded starts at 0 so the check
            ' below reflects only this call.
            If ImportGeometry = True And ImportFloors = True And Not DoRevitSelectedItemsOnly Then
                numberOfFloorsAdded = 0
                AddNewFloors(AutodeskModel, i,
                                 NewFloorIdsByFloorNumber,
                                 NewFloorIdsByFloorNumberForRevit,
                                 numberOfFloorsAdded)
                ' Regenerate only when floors were actually added, so openings are cut into floors
                ' that exist in the regenerated model.
                If ImportOpenings = True Then
                    If numberOfFloorsAdded > 0 Then
                        pApplication.ActiveUIDocument.Document.Regenerate()
                    End If
                    AddNewFloorOpenings(AutodeskModel, i,
                                            NewFloorIdsByFloorNumber,
                                            NewWallIdsByWallOpeningNumber,
                                            revitFloorOpeningIds)
                End If


                If EXRFileVersionNumber = 3 Or
                    EXRFileVersionNumber = 4 Then
                    ' create floors from ETABS Meshed floors
                    AddNewFloorsForETABSMeshedFloors(AutodeskModel,
                                                           i,
                                                           numberOfFloorsAdded)

                End If

            End If
            Application.DoEvents()
            If GetFormCancelled() = True Then
                tUpdateProject1.Dispose()
                Exit Sub
            End If
            Dim NewWallNo As Integer
            ' New walls come after floors, and wall openings come after walls. AddNewWallOpenings
            ' uses the wall map filled by the update and move steps and the floor map from the
            ' wall-opening update.
            If ImportGeometry = True And ImportWalls = True And Not DoRevitSelectedItemsOnly Then
                NewWallNo = 0

                AddNewWalls(AutodeskModel, i, NewWallIdsByOpeningNumber,
                                NewWallIdsByWallNumberForRevit,
                                NewWallNo)
                If ImportOpenings = True Then
                    'Create New Openings in Revit Walls
                    AddNewWallOpenings(AutodeskModel, i,
                                           NewWallIdsByOpeningNumber,
                                           NewFloorIdsByOpeningNumber)
                End If


                If EXRFileVersionNumber = 3 Or
                    EXRFileVersionNumber = 4 Then
                    ' create walls for ETABS Meshed walls
                    AddNewWallsForETABSMeshedWalls(AutodeskModel,
                                                           i,
                                                           NewWallNo)

                End If


            End If
            Application.DoEvents()
            If GetFormCancelled() = True Then
                tUpdateProject1.Dispose()
                Exit Sub
            End If
            ' New combinations are created after cases and before the loads, using the numbers
            ' UpdateLoadCombosToRevitApplication returned.
            If ImportDesigns = True And ImportLoadCombos = True And Not DoRevitSelectedItemsOnly Then
                'Create New load combos in Revit
                AddNewLoadCombos(AutodeskModel, i, NewLoadComboNumbers)
            End If
            Application.DoEvents()
            If GetFormCancelled() = True Then
                tUpdateProject1.Dispose()
                Exit Sub
            End If
            If ImportPointLoads = True And Not DoRevitSelectedItemsOnly Then
                AddNewPointLoads(AutodeskModel, i, NewPointLoadNumbers)
            End If
            Application.DoEvents()
            If GetFormCancelled() = True Then
                tUpdateProject1.Dispose()
                Exit Sub
            End If
            If ImportLineLoads = True And Not DoRevitSelectedItemsOnly Then
                AddNewLineLoads(AutodeskModel, i, NewLineLoadNumbers)
            End If
            Application.DoEvents()
            If GetFormCancelled() = True Then
                tUpdateProject1.Dispose()
                Exit Sub
            End If
            ' Area loads receive the same Revit id map whose values were queued for deletion
            ' earlier.
            If ImportAreaLoads = True And Not DoRevitSelectedItemsOnly Then
                AddNewAreaLoads(AutodeskModel, i, NewAreaLoadNumbers, revitAreaLoadIds_idNos)
            End If
            Application.DoEvents()
            If GetFormCancelled() = True Then
                tUpdateProject1.Dispose()
                Exit Sub
            End If



            ' Deletion runs only for a geometry import outside selected-items-only mode. A failure
            ' here becomes a warning, and the rest of the transaction is still committed.
            If ImportGeometry = True And DoRevitSelectedItemsOnly = False And EltsToBeDeleted IsNot Nothing Then
                Try
                    Dim revitElementIdsToBeDeleted As List(Of ElementId)
                    ' The gathered list is passed through MakeListOfElementIds once more before
                    ' the single Delete call. The "Delete-Objects" section is also registered
                    ' again just before it.
                    revitElementIdsToBeDeleted =
                            MakeListOfElementIds(EltsToBeDeleted, True)
                    XMLMainElementAdd("Delete-Objects", "22", 0, Nothing, Nothing)
                    pApplication.ActiveUIDocument.Document.Delete(revitElementIdsToBeDeleted)
                Catch ex As Exception
                    AddWarning(ex.Message, 0, "delete Revit element(s) not in ETABS")
                End Try
            End If

            sForm.lstActivity.Items.Add("Revit is regenerating the project.")
            ' Committing here keeps all updates, additions and deletions even if a later stage
            ' fails.
            tUpdateProject1.Commit()

            ' A separate transaction exists only to regenerate, so the third stage reads geometry
            ' that reflects the committed changes.
            tUpdateProject1 = New Transaction(pApplication.ActiveUIDocument.Document,
                                         "Regenerate 2/2")
            tUpdateProject1.Start()

            pApplication.ActiveUIDocument.Document.Regenerate()

            tUpdateProject1.Commit()
            tUpdateProject1 = New Transaction(pApplication.ActiveUIDocument.Document,
                                       "Update Revit Project 2/2")
            tUpdateProject1.Start()


            ' Brace releases and frame models are rechecked only after regeneration, and only when
            ' frames were imported. StructuralFramingIds holds only ids added by MoveRevitFrames,
            ' so the loop does nothing when no frame was moved.
            If ImportFrames = True Then
                deletedElementIds.Clear()

                AdjustNewBraceReleases(AutodeskModel, newFrameLinesById)

                For Each framingElementId As ElementId In StructuralFramingIds
                    ' Ids whose elements were deleted or are not family instances give Nothing and
                    ' are skipped.
                    Dim fi As FamilyInstance =
              TryCast(pApplication.ActiveUIDocument.Document.GetElement(framingElementId),
                      FamilyInstance)

                    If Not fi Is Nothing Then

                        Dim needsToBeMovedToRevitStartPoint,
                                        needsToBeMovedToRevitEndPoint,
                                        frameModelChanged As Boolean
                        Dim modelstartMove As XYZ
                        Dim frameWasMoved As Boolean
                        modelstartMove = New XYZ(0, 0, 0)

                        ' The flags and the move vector are fresh per member. Their values after
                        ' the call are not read here, so only the call's effect on the element
                        ' matters.
                        UpdateOneFrameModel(AutodeskModel,
                                                fi,
                                                needsToBeMovedToRevitStartPoint,
                                                needsToBeMovedToRevitEndPoint,
                                                frameModelChanged,
                                                modelstartMove,
                                                frameWasMoved)

                    End If


                Next

            End If

            tUpdateProject1.Commit()

            sForm.lstActivity.Items.Add("Done...Press 'OK' to continue.")
        Catch ex As Exception
            ' A failure after the second transaction started leaves the first transaction's work
            ' in place.
            AddWarning(ex.Message, 0, "update data to Revit")
            ' Disposing a started transaction rolls it back.
            If tUpdateProject1 IsNot Nothing Then
                tUpdateProject1.Dispose()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Returns True when the member should be treated as collapsed. That covers a missing element,
    ''' a non-family-instance, no or a disabled analytical model, no active curves, and any
    ''' exception. It returns False as soon as one active curve is longer than 0.01 internal length
    ''' units. Example: curves of lengths 0.005 and 0.02 return False, while a single curve of 0.008
    ''' returns True.
    ''' </summary>
    Private Function StructuralMemberBecameZeroLength(ByVal idNo As Integer) As Boolean
        Dim memberElementId As ElementId = New ElementId(idNo)
        Dim memberElement As Element =
            pApplication.ActiveUIDocument.Document.GetElement(memberElementId)
        If memberElement Is Nothing Then Return True

        Dim fi As FamilyInstance = TryCast(memberElement, FamilyInstance)
        If fi Is Nothing Then Return True

        Try
            Dim memberAnalyticalModel As AnalyticalModel =
                fi.GetAnalyticalModel()

            If memberAnalyticalModel Is Nothing Then
                Return True
            End If

            ' A member whose analytical model is switched off counts as zero length, so the caller
            ' replaces it.
            If memberAnalyticalModel.IsEnabled() = False Then
                Return True
            End If

            Dim curves As IList(Of Curve) =
                memberAnalyticalModel.GetCurves(AnalyticalCurveType.ActiveCurves)

            If curves Is Nothing OrElse curves.Count = 0 Then
                Return True
            End If

            ' One curve above the tolerance is enough to keep the member, because the lengths are
            ' not summed.
            For Each analyticalCurve As Curve In curves
                If analyticalCurve.Length > 0.01 Then Return False
            Next

            Return True

        Catch ex As Exception
            ' Any API failure during the checks counts as collapsed, so an unreadable member is
            ' deleted and re-added rather than left as is.
            Return True
        End Try

    End Function


#End Region

End Module
