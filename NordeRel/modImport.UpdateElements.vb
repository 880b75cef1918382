' Reconciles the active Revit document with an incoming structural model. It walks the document's
' walls, wall openings, floors, floor openings, family instances, load cases and load
' combinations, and hands each element to a per-element update routine. Each pass sorts the
' outcome into caller-supplied collections: ids to delete, elements to move with their
' displacements, and elements to replace. It returns the model numbers whose element already
' exists in the document. The passes share the running counter tot, the status list on sForm, a
' module-level opening counter and the XML log, and each pass returns Nothing as soon as the form
' reports cancellation.
Option Strict Off
Option Explicit On

Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Structure
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.UI.Selection
Imports System.Windows.Forms
Imports System.Math

Partial Module modImport

    ''' <summary>
    ''' Sorts each wall by the flags UpdateOneRevitWall sets. Deleted analytical walls go to IDSet,
    ''' and walls whose analytical model changed go to wallsToReplaceIds under each matching model
    ''' number. The rest go into the returned map, and moved walls are also recorded in
    ''' wallsToMoveIds and wallDisplacements, keyed by Revit id. The dictionaries are reference
    ''' types, so the caller sees these additions even though they are passed ByVal. tot is ByRef so
    ''' numbering carries on across passes.
    ''' </summary>
    Private Function UpdateWallsToRevitApplication(ByVal AutodeskModel As modVer3.S_AutoDeskModel, ByRef tot As Integer,
                                                   ByVal wallsToMoveIds As SortedDictionary(Of Integer, Integer),
                                                   ByVal wallDisplacements As SortedDictionary(Of Integer, XYZ),
                                                   ByVal wallsToReplaceIds As SortedDictionary(Of Integer, ElementId),
                                                   ByVal IDSet As List(Of ElementId)) _
                                                    As SortedDictionary(Of Integer, ElementId)

        Dim i As Integer
        Dim walls As ICollection(Of ElementId)
        ' DoRevitSelectedItemsOnly decides whether only the selected walls or all walls in the
        ' document are scanned.
        walls = (RevitDBUtils.GetElementsOfClass(GetType(Wall), DoRevitSelectedItemsOnly))

        Dim bWallUpdated As Boolean
        Dim bAnalyticalWallUpdated As Boolean
        Dim bAnalyticalWallDeleted As Boolean
        Dim xDisplacement As XYZ

        i = 0 'initialize the wall update counter

        ' Keys are model wall numbers and values are the Revit wall that already stands for each
        ' number.
        Dim wallsToCreateIds As New SortedDictionary(Of Integer, ElementId)

        Dim doc As Document = pApplication.ActiveUIDocument.Document

        For Each wallID As ElementId In walls

            ' Cancellation returns Nothing rather than a partial map, so callers must check for
            ' Nothing before using the result.
            If GetFormCancelled() Then Return Nothing

            Dim wall As Wall = TryCast(doc.GetElement(wallID), Wall)
            ' Ids whose element is not a Wall are skipped without counting toward tot.
            If wall Is Nothing Then Continue For

            Try

                tot += 1

                ' The status line is refreshed on the first element and on every fifth one after
                ' it, e.g. tot = 1, 5, 10, 15, to limit redraws.
                If tot = 1 Or tot Mod 5 = 0 Then
                    sForm.lstActivity.Items(1) = "Processing " & wall.Name & "..." & Trim(Str(tot))
                    sForm.lstActivity.Refresh()
                End If
                ' Every 25th element pumps pending window messages so the form stays responsive
                ' during long passes.
                If tot Mod 25 = 0 Then
                    System.Windows.Forms.Application.DoEvents()
                End If

                modXMLWriter.XMLMainElementAdd("Update-Wall", "5", 0, Nothing, Nothing)

                bWallUpdated = False
                bAnalyticalWallUpdated = False
                bAnalyticalWallDeleted = False
                ' Flags and displacement are reset for each wall because UpdateOneRevitWall takes
                ' them ByRef, and the previous wall's values would otherwise carry into this one.
                xDisplacement = New XYZ(0, 0, 0)

                'pass wall and get ZenleLixWallNo
                Dim ZenleLixWallNo As List(Of Integer) = UpdateOneRevitWall(AutodeskModel, wall, bWallUpdated, bAnalyticalWallUpdated, bAnalyticalWallDeleted, xDisplacement)

                ' Deletion takes priority: a wall flagged deleted is recorded only in IDSet,
                ' whatever list was returned.
                If bAnalyticalWallDeleted Then
                    IDSet.Add(wall.Id)
                ElseIf ZenleLixWallNo IsNot Nothing Then

                    ' Replacement is keyed on the model number, so if two Revit walls map to the
                    ' same number, the later one in the scan wins.
                    If bAnalyticalWallUpdated Then
                        For Each wallNo In ZenleLixWallNo
                            wallsToReplaceIds(wallNo) = wall.Id
                        Next

                    Else
                        ' Only the first model number is kept for a move, paired with the
                        ' displacement UpdateOneRevitWall wrote into xDisplacement.
                        If bWallUpdated Then
                            wallsToMoveIds(wall.Id.IntegerValue) = ZenleLixWallNo.First
                            wallDisplacements(wall.Id.IntegerValue) = xDisplacement
                        End If

                        ' This runs for moved and unchanged walls alike, so a moved wall also
                        ' counts as already present for each of its model numbers.
                        For Each wallNo In ZenleLixWallNo
                            wallsToCreateIds(wallNo) = wall.Id
                        Next
                    End If
                End If

                i = i + 1

                If Not sForm Is Nothing Then
                    ' Inside this branch i never exceeds NumberRevitWalls, so the Max always
                    ' yields the model's wall count. Once i passes that count the text stops
                    ' changing.
                    If i <= AutodeskModel.NumberRevitWalls Then
                        sForm.lstActivity.Items(6) = "  Total Walls Updated...(" & Trim(Str(i)) & "/" & Trim(Str(Max(i, AutodeskModel.NumberRevitWalls))) & ")"
                    End If
                    sForm.lstActivity.Refresh()
                End If


            Catch ex As Exception
                ' The warning carries the Revit id so the failing wall can be found, and the loop
                ' then moves on to the next wall.
                AddWarning(ex.Message, wall.Id.IntegerValue, "update wall")
            End Try
        Next wallID

        Return wallsToCreateIds

    End Function


    ''' <summary>
    ''' Scans Opening elements but keeps only those in the rectangular structural wall opening
    ''' category. A set bRevitUpdated sends the opening to IDSet. Otherwise a positive number from
    ''' UpdateOneRevitWallOpening maps that number to the opening, and zero or a negative number
    ''' records nothing.
    ''' </summary>
    Private Function UpdateWallOpeningsToRevitApplication(ByVal AutodeskModel As modVer3.S_AutoDeskModel, ByRef tot As Integer,
                                       ByRef IDSet As List(Of ElementId)) _
                                        As SortedDictionary(Of Integer, ElementId)

        'This code describes Revit openings as Revit wall openings

        Dim ZenleLixWallOpening As Integer

        Dim Openings As ICollection(Of ElementId)
        Openings = (RevitDBUtils.GetElementsOfClass(GetType(Opening), DoRevitSelectedItemsOnly))

        Dim bRevitUpdated As Boolean

        Dim openingsToCreateIds As New SortedDictionary(Of Integer, ElementId)

        Dim doc As Document = modGlobal.pApplication.ActiveUIDocument.Document

        For Each openingID As ElementId In Openings

            If GetFormCancelled() Then Return Nothing

            Dim Opening As Opening = TryCast(doc.GetElement(openingID), Opening)
            If Opening Is Nothing Then Continue For

            ' A missing category is treated as not a wall opening, so such openings are skipped
            ' before tot is incremented.
            If Opening.Category Is Nothing OrElse Opening.Category.Id.IntegerValue <> BuiltInCategory.OST_SWallRectOpening Then Continue For

            Try

                tot += 1

                If tot = 1 Or tot Mod 5 = 0 Then
                    sForm.lstActivity.Items(1) = "Processing " & Opening.Name & "..." & Trim(Str(tot))
                    sForm.lstActivity.Refresh()
                End If
                If tot Mod 25 = 0 Then
                    System.Windows.Forms.Application.DoEvents()
                End If

                ' Wall openings log under the same "Update-Wall" tag as walls, one entry per
                ' opening.
                modXMLWriter.XMLMainElementAdd("Update-Wall", "5", 0, Nothing, Nothing)

                bRevitUpdated = False

                'pass WallOpening and get ZenleLixWallOpeningNo
                ZenleLixWallOpening = UpdateOneRevitWallOpening(AutodeskModel, Opening, bRevitUpdated)

                If bRevitUpdated Then
                    IDSet.Add(Opening.Id)
                ElseIf ZenleLixWallOpening > 0 Then
                    openingsToCreateIds(ZenleLixWallOpening) = Opening.Id 'stores the associated Revit wall openings for each ZenleLix wall
                End If

                tmpNumberRevitOpenings = tmpNumberRevitOpenings + 1

                If Not sForm Is Nothing Then
                    If tmpNumberRevitOpenings <= NoEOpenings Then
                        sForm.lstActivity.Items(9) = "  Total Openings Updated...(" & Trim(Str(tmpNumberRevitOpenings)) & "/" & Trim(Str(NoEOpenings)) & ")"
                    End If
                    sForm.lstActivity.Refresh()
                End If


            Catch ex As Exception
                AddWarning(ex.Message, Opening.Id.IntegerValue, "update wall opening")

            End Try
        Next
        Return openingsToCreateIds

    End Function

    ''' <summary>
    ''' Floors with an enabled analytical model are passed to UpdateOneRevitFloor. A deleted one
    ''' goes to IDSet, an updated one goes to floorsToReplaceIds under each of its model numbers,
    ''' and an unchanged one goes into the returned map. Unlike walls, floors have no move path
    ''' here.
    ''' </summary>
    Private Function UpdateFloorsToRevitApplication(ByVal AutodeskModel As modVer3.S_AutoDeskModel,
                                                    ByRef tot As Integer,
                                                    ByRef floorsToReplaceIds As SortedDictionary(Of Integer, ElementId),
                                                    ByRef IDSet As List(Of ElementId)
                                                   ) As SortedDictionary(Of Integer, ElementId)

        Dim i As Integer
        Dim floors As ICollection(Of ElementId)
        floors = (RevitDBUtils.GetElementsOfClass(GetType(Floor), DoRevitSelectedItemsOnly))

        Dim bFloorUpdated As Boolean
        Dim bAnalyticalFloorDeleted As Boolean

        Dim doc As Document = modGlobal.pApplication.ActiveUIDocument.Document

        i = 0 'initialize the floor update counter

        Dim floorsToCreateIds As New SortedDictionary(Of Integer, ElementId)

        For Each floorID As ElementId In floors

            If GetFormCancelled() Then Return Nothing


            Dim floor As Floor = TryCast(doc.GetElement(floorID), Floor)
            If floor Is Nothing Then Continue For

            Try

                tot += 1

                If tot = 1 Or tot Mod 5 = 0 Then
                    sForm.lstActivity.Items(1) = "Processing " & floor.Name & "..." & Trim(Str(tot))
                    sForm.lstActivity.Refresh()
                End If
                If tot Mod 25 = 0 Then
                    System.Windows.Forms.Application.DoEvents()
                End If

                ' Floors without an enabled analytical model are skipped after tot is counted but
                ' before the XML entry and before i, so they never count as updated.
                Dim m_AnaFloor As AnalyticalModel = floor.GetAnalyticalModel()
                If m_AnaFloor Is Nothing OrElse Not m_AnaFloor.IsEnabled() Then Continue For

                modXMLWriter.XMLMainElementAdd("Update-Floor", "6", 0, Nothing, Nothing)

                bFloorUpdated = False
                bAnalyticalFloorDeleted = False

                Dim ZenleLixFloorNo As List(Of Integer) = UpdateOneRevitFloor(AutodeskModel, floor, bFloorUpdated, bAnalyticalFloorDeleted)

                If bAnalyticalFloorDeleted Then
                    IDSet.Add(floor.Id)
                ElseIf ZenleLixFloorNo IsNot Nothing Then
                    If bFloorUpdated Then

                        For Each floorNo In ZenleLixFloorNo
                            floorsToReplaceIds(floorNo) = floor.Id
                        Next

                    Else
                        For Each floorNo In ZenleLixFloorNo
                            floorsToCreateIds(floorNo) = floor.Id
                        Next
                    End If
                End If

                i = i + 1

                ' The count check guards the write to item 8 in case the status list holds fewer
                ' entries.
                If Not sForm Is Nothing AndAlso sForm.lstActivity.Items.Count > 8 Then
                    sForm.lstActivity.Items(8) = "  Total Floors Updated...(" & Trim(Str(i)) & "/" & Trim(Str(AutodeskModel.NumberRevitFloors)) & ")"
                    sForm.lstActivity.Refresh()
                End If

            Catch ex As Exception
                AddWarning(ex.Message, floor.Id.IntegerValue, "update floor")
            End Try
        Next
        Return floorsToCreateIds

    End Function

    ''' <summary>
    ''' Scans every Opening element, without the category filter used for wall openings, and lets
    ''' UpdateOneRevitFloorOpening decide. A set bRevitUpdated sends the opening to IDSet. Otherwise
    ''' its model numbers go to openingsToReplaceIds when bFloorOpeningUpdated is set, or into the
    ''' returned map when it is not.
    ''' </summary>
    Private Function UpdateFloorOpeningsToRevitApplication(ByVal AutodeskModel As modVer3.S_AutoDeskModel, ByRef tot As Integer,
                                                           ByRef openingsToReplaceIds As SortedDictionary(Of Integer, ElementId),
                                                           ByRef IDSet As List(Of ElementId)
                                                          ) As SortedDictionary(Of Integer, ElementId)

        Dim Openings As ICollection(Of ElementId)

        Openings = (RevitDBUtils.GetElementsOfClass(GetType(Opening), DoRevitSelectedItemsOnly))

        Dim bFloorOpeningUpdated As Boolean
        Dim bRevitUpdated As Boolean

        Dim openingsToCreateIds As New SortedDictionary(Of Integer, ElementId)

        Dim doc As Document = modGlobal.pApplication.ActiveUIDocument.Document

        For Each openingID As ElementId In Openings

            If GetFormCancelled() Then Return Nothing

            Dim Opening As Opening = TryCast(doc.GetElement(openingID), Opening)
            If Opening Is Nothing Then Continue For
            Dim oCategory As Category = Opening.Category
            Dim oCategoryId As Integer = If(oCategory Is Nothing, -1, oCategory.Id.IntegerValue)

            Try

                tot += 1

                If tot = 1 Or tot Mod 5 = 0 Then
                    sForm.lstActivity.Items(1) = "Processing " & Opening.Name & "..." & Trim(Str(tot))
                    sForm.lstActivity.Refresh()
                End If
                If tot Mod 25 = 0 Then
                    System.Windows.Forms.Application.DoEvents()
                End If

                modXMLWriter.XMLMainElementAdd("Update-Floor", "6", 0, Nothing, Nothing)

                bFloorOpeningUpdated = False
                bRevitUpdated = False

                Dim ZenleLixFloorOpeningNo As List(Of Integer) = UpdateOneRevitFloorOpening(AutodeskModel, Opening, bFloorOpeningUpdated, bRevitUpdated)

                If bRevitUpdated Then
                    IDSet.Add(Opening.Id)
                ElseIf ZenleLixFloorOpeningNo IsNot Nothing Then
                    If bFloorOpeningUpdated Then
                        For Each openingNo In ZenleLixFloorOpeningNo
                            openingsToReplaceIds(openingNo) = Opening.Id
                        Next
                    Else
                        For Each openingNo In ZenleLixFloorOpeningNo
                            openingsToCreateIds(openingNo) = Opening.Id
                        Next
                    End If
                End If

                ' Because the counter is shared with the wall-opening pass, this status line shows
                ' the combined total of both passes.
                tmpNumberRevitOpenings = tmpNumberRevitOpenings + 1

                If Not sForm Is Nothing Then
                    If tmpNumberRevitOpenings <= NoEOpenings Then
                        sForm.lstActivity.Items(9) = "  Total Openings Updated...(" & Trim(Str(tmpNumberRevitOpenings)) & "/" & Trim(Str(NoEOpenings)) & ")"
                    End If
                    sForm.lstActivity.Refresh()
                End If


            Catch ex As Exception
                AddWarning(ex.Message, Opening.Id.IntegerValue, "update floor opening")
            End Try
        Next
        Return openingsToCreateIds

    End Function

    ''' <summary>
    ''' Treats FamilyInstance elements as frames. Deleted frames go to IDSet, frames with a changed
    ''' analytical model go to framesToReplaceIds under each model number, and moved frames go to
    ''' framesToMoveIds and frameDisplacements, keyed by Revit id. Separately, frames whose
    ''' analytical model was not updated are recorded either in etabsFloorsInRevit when frameNones
    ''' is set, or in the returned set of model numbers.
    ''' </summary>
    Private Function UpdateFramesToRevitApplication(ByVal AutodeskModel As modVer3.S_AutoDeskModel, ByRef tot As Integer,
                                                    ByVal framesToMoveIds As SortedDictionary(Of Integer, Integer),
                                                    ByVal frameDisplacements As SortedDictionary(Of Integer, XYZ),
                                                    ByVal framesToReplaceIds As SortedDictionary(Of Integer, ElementId),
                                                    ByVal IDSet As List(Of ElementId),
                                                    ByVal etabsFloorsInRevit As SortedDictionary(Of Integer, ElementId)
                                                   ) As SortedSet(Of Integer)

        Dim i As Integer

        Dim bFrameUpdated As Boolean
        Dim bAnalyticalFrameUpdated As Boolean
        Dim bAnalyticalFrameDeleted As Boolean
        Dim xDisplacement As XYZ

        Dim frames As ICollection(Of ElementId)
        ' Every FamilyInstance in scope is fetched here, so UpdateOneFrameModel receives any
        ' family instance, not a pre-filtered list.
        frames = (RevitDBUtils.GetElementsOfClass(GetType(FamilyInstance), DoRevitSelectedItemsOnly))

        Dim doc As Document = modGlobal.pApplication.ActiveUIDocument.Document

        i = 0   'initialize the frame update counter

        Dim ZenleLixFramesNoInGroup As New SortedSet(Of Integer)

        ' Unlike walls and floors, frames write a single XML entry for the whole pass.
        modXMLWriter.XMLMainElementAdd("Update-Frame", "7", 0, Nothing, Nothing)

        For Each frameID As ElementId In frames

            If GetFormCancelled() Then Return Nothing

            Dim frame As FamilyInstance = TryCast(doc.GetElement(frameID), FamilyInstance)
            If frame Is Nothing Then Continue For

            Dim ZenleLixFrameNo As Integer
            ' If reading the integer id throws, the instance is skipped before it is counted.
            Try
                ZenleLixFrameNo = frame.Id.IntegerValue
            Catch ex As Exception
                Continue For 'avoid one error, but may not work for all
            End Try

            Try

                tot += 1

                If tot = 1 Or tot Mod 5 = 0 Then
                    sForm.lstActivity.Items(1) = "Processing " & frame.Name & "..." & Trim(Str(tot))
                    sForm.lstActivity.Refresh()
                End If
                If tot Mod 25 = 0 Then
                    System.Windows.Forms.Application.DoEvents()
                End If

                bFrameUpdated = False
                bAnalyticalFrameUpdated = False
                bAnalyticalFrameDeleted = False
                xDisplacement = New XYZ(0, 0, 0)


                Dim frameNones As Boolean = False
                ' frameNones is a fresh local for each frame and is set ByRef by
                ' UpdateOneFrameModel alongside the other flags.
                Dim ZenleLixFrameNo2 As List(Of Integer) = UpdateOneFrameModel(AutodeskModel, frame, bFrameUpdated, bAnalyticalFrameUpdated, bAnalyticalFrameDeleted, xDisplacement, frameNones)

                '1. saves Revit Frames to delete and
                'other Revit Frames to add
                If bAnalyticalFrameDeleted Then
                    IDSet.Add(frame.Id)
                ElseIf ZenleLixFrameNo2 IsNot Nothing And Not frameNones Then 'had to add this new variable here to eliminate dual frames (a bug)

                    'here is where we decide if we want to replace the original
                    'Revit frame or move it. We decide to replace it for a change in 
                    'properties, like the Section. W18x35 to W12x120 is a replace,
                    'but a different possibility is to just move the existing frame,
                    'but keep the same orientation and length (inside the old frame),
                    'or just keep everything the same

                    If bAnalyticalFrameUpdated Then
                        For Each frameNo In ZenleLixFrameNo2
                            framesToReplaceIds(frameNo) = frame.Id
                        Next

                    ElseIf bFrameUpdated Then
                        ' As with walls, a move keeps only the first model number, together with
                        ' its displacement.
                        framesToMoveIds(frame.Id.IntegerValue) = ZenleLixFrameNo2.First
                        frameDisplacements(frame.Id.IntegerValue) = xDisplacement

                    End If

                End If
                ' This check is separate from the branch above. It runs whenever the analytical
                ' model was not updated and the list is non-empty, including for moved and deleted
                ' frames.
                If Not bAnalyticalFrameUpdated Then
                    If ZenleLixFrameNo2 IsNot Nothing AndAlso ZenleLixFrameNo2.Count >= 1 Then
                        ' With frameNones, only the first number is mapped to the instance id.
                        ' Otherwise all numbers are merged into the returned set, where duplicates
                        ' collapse.
                        If frameNones Then
                            etabsFloorsInRevit(ZenleLixFrameNo2.First) = frame.Id
                        Else
                            ZenleLixFramesNoInGroup.UnionWith(ZenleLixFrameNo2)
                        End If
                    End If
                End If

                i = i + 1

                ' The frame status line stops changing once i passes NumberRevitLines.
                If i <= AutodeskModel.NumberRevitLines Then
                    sForm.lstActivity.Items(4) = "  Total Frames Updated...(" & Trim(Str(i)) & "/" & Trim(Str(AutodeskModel.NumberRevitLines)) & ")"
                    sForm.lstActivity.Refresh()
                End If

            Catch ex As Exception
                AddWarning(ex.Message, frame.Id.IntegerValue, "update frame")
            End Try
        Next frameID

        Return ZenleLixFramesNoInGroup

    End Function

    ''' <summary>
    ''' Matches document load cases to model load cases by name and applies each matched model entry
    ''' through UpdateOneLoadCase, returning the model indices that were applied. The update flag
    ''' only controls whether the per-item status line is written. This loop has no error trap of
    ''' its own, because UpdateOneLoadCase catches its own failures.
    ''' </summary>
    Friend Function UpdateLoadCasesToRevitApplication(ByVal AutodeskModel As modVer3.S_AutoDeskModel, ByRef tot As Integer, ByVal update As Boolean) As SortedSet(Of Integer)

        Dim updatedRevitLoadCases As New SortedSet(Of Integer)

        ' Passing False ignores the selection setting, so all load cases in the document are
        ' scanned.
        Dim LoadCases As ICollection(Of ElementId) = RevitDBUtils.GetElementsOfClass(GetType(LoadCase), False)

        Dim doc As Document = modGlobal.pApplication.ActiveUIDocument.Document

        modXMLWriter.XMLMainElementAdd("Update-Load-Case", "8", 0, Nothing, Nothing)
        Dim nUpdatedLoadCases As Integer = 0

        For Each LoadCaseID As ElementId In LoadCases

            If GetFormCancelled() Then Return Nothing

            Dim LoadCase As LoadCase = TryCast(doc.GetElement(LoadCaseID), LoadCase)
            If LoadCase Is Nothing Then Continue For

            tot += 1


            If update Then
                sForm.lstActivity.Items(1) = "Processing " & LoadCase.Name & "..." & Trim(Str(tot))
                sForm.lstActivity.Refresh()
            End If
            If tot Mod 25 = 0 Then
                System.Windows.Forms.Application.DoEvents()
            End If

            Dim outRvtIndex As Integer

            ' A document case whose name has no match is counted in tot but otherwise left alone.
            If AutodeskModel.rvtLoadCaseNamesToIndices.ContainsKey(LoadCase.Name) Then
                outRvtIndex = AutodeskModel.rvtLoadCaseNamesToIndices(LoadCase.Name)

                ' With Option Strict Off, the integer is tested as a Boolean: any nonzero index
                ' passes and an index of 0 does not.
                If outRvtIndex Then
                    'Updating load case
                    UpdateOneLoadCase(LoadCase, AutodeskModel.RevitLoadCases(outRvtIndex))
                    updatedRevitLoadCases.Add(outRvtIndex)
                    nUpdatedLoadCases += 1
                    If Not sForm Is Nothing And nUpdatedLoadCases <= AutodeskModel.NumberRevitLoadCases Then
                        sForm.lstActivity.Items(10) = "  Total Load Cases Updated...(" & Trim(Str(nUpdatedLoadCases)) & "/" & Trim(Str(AutodeskModel.NumberRevitLoadCases)) & ")"
                        sForm.lstActivity.Refresh()
                    End If
                End If
            End If
        Next

        Return updatedRevitLoadCases

    End Function
    ''' <summary>
    ''' Sets the load case's nature and subcategory from the model category code. The nature id
    ''' comes from the m_loadNatureIds map or is created. The subcategory id is built straight from
    ''' the code when IsBuiltInCategoryLoadCase accepts it, and is otherwise looked up by nature
    ''' name or created. Any failure is logged as a warning against the case's id.
    ''' </summary>
    Private Sub UpdateOneLoadCase(ByRef lc As LoadCase, ByVal ZENLELIXLoadCase As modVer3.rvtLoadCases)

        'get the load nature:
        Try
            Dim loadNature As String = ConvertCodeToLoadNatureName(ZENLELIXLoadCase.Category)

            Dim loadNatureId As ElementId = If(m_loadNatureIds.ContainsKey(loadNature), m_loadNatureIds(loadNature), RevitDBUtils.CreateLoadCaseNature(loadNature))
            Dim loadCaseCategory As LoadCaseCategory
            Dim loadCategoryId As ElementId

            If (IsBuiltInCategoryLoadCase(ZENLELIXLoadCase.Category, loadCaseCategory)) Then
                loadCategoryId = New ElementId(ZENLELIXLoadCase.Category)
            Else
                loadCategoryId = CType(If(m_LoadCaseCategoryByNames.ContainsKey(loadNature), m_LoadCaseCategoryByNames(loadNature), RevitDBUtils.CreateLoadCaseSubCategory(loadNature)), ElementId)
            End If

            ' Properties are assigned only when they differ, so unchanged cases are not written.
            If (loadCategoryId <> lc.SubcategoryId) Then
                lc.SubcategoryId = loadCategoryId
            End If
            If (loadNatureId <> lc.NatureId) Then
                lc.NatureId = loadNatureId
            End If

        Catch ex As Exception
            AddWarning(ex.Message, lc.Id.IntegerValue, "update load case")
        End Try

    End Sub

    ''' <summary>
    ''' Matches document load combinations to model combinations by name, records each matched index
    ''' and applies the model data through UpdateOneLoadCombo. Like the load-case pass, it scans the
    ''' whole document regardless of selection, and the update flag only controls the per-item
    ''' status line.
    ''' </summary>
    Friend Function UpdateLoadCombosToRevitApplication(ByVal AutodeskModel As modVer3.S_AutoDeskModel, ByRef tot As Integer, ByVal update As Boolean) As SortedSet(Of Integer)

        Dim updatedRevitLoadCombos As SortedSet(Of Integer) = New SortedSet(Of Integer)

        Dim LoadCombos As ICollection(Of ElementId) = RevitDBUtils.GetElementsOfClass(GetType(LoadCombination), False)

        Dim doc As Document = modGlobal.pApplication.ActiveUIDocument.Document

        modXMLWriter.XMLMainElementAdd("Update-Load-Combo", "12", 0, Nothing, Nothing)
        Dim nUpdatedLoadCombo As Integer = 0
        Dim rvtIndex As Integer

        For Each LoadComboID As ElementId In LoadCombos

            If GetFormCancelled() Then Return Nothing

            Dim loadCombo As LoadCombination = TryCast(doc.GetElement(LoadComboID), LoadCombination)
            If loadCombo Is Nothing Then Continue For

            Try

                tot += 1

                If update Then
                    sForm.lstActivity.Items(1) = "Processing " & loadCombo.Name & "..." & Trim(Str(tot))
                    sForm.lstActivity.Refresh()
                End If
                If tot Mod 25 = 0 Then
                    System.Windows.Forms.Application.DoEvents()
                End If

                ' rvtIndex is reset for each combination so a previous combination's index is
                ' never reused.
                rvtIndex = 0
                'we are now using hash lists to check if load combos exist
                If (AutodeskModel.rvtLoadComboNamesToIndices.ContainsKey(loadCombo.Name)) Then
                    rvtIndex = AutodeskModel.rvtLoadComboNamesToIndices(loadCombo.Name)

                    ' The index is added before UpdateOneLoadCombo runs, so it stays in the
                    ' returned set even if that call throws and a warning is logged.
                    updatedRevitLoadCombos.Add(rvtIndex)
                    UpdateOneLoadCombo(loadCombo, AutodeskModel.RevitLoadCombos(rvtIndex))

                    nUpdatedLoadCombo += 1

                    ' The status line stops changing once more combinations match than
                    ' NumberRevitLoadCombos.
                    If nUpdatedLoadCombo <= AutodeskModel.NumberRevitLoadCombos Then
                        sForm.lstActivity.Items(14) = "  Total Load Combos Updated...(" & Trim(Str(nUpdatedLoadCombo)) & "/" & Trim(Str(AutodeskModel.NumberRevitLoadCombos)) & ")"
                        sForm.lstActivity.Refresh()
                    End If
                End If
            Catch ex As Exception
                AddWarning(ex.Message, loadCombo.Id.IntegerValue, "update load combo")
            End Try

        Next

        Return updatedRevitLoadCombos

    End Function
End Module
