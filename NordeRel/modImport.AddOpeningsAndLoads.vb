' Adds to the active Revit document the floor openings, load cases, load combinations, point loads
' and line loads from the imported model that are not yet there. Each Add routine first counts the
' items to create and then loops again to create them one at a time. While it does, it writes a
' "(done/total)" progress line into the activity list at the row given by currentListIndex, and
' advances that row only when something was added. For openings and loads, files before version 5
' mark a new item by its own ID, while from version 5 the caller's collection of indexes already
' in Revit decides. Combos and loads find their load case by name, so load cases must be created
' first or that link is left out; one item's failure becomes a warning, and a cancelled form stops
' the loop before the next item.
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Structure
Imports Autodesk.Revit.UI.Selection
Imports Autodesk.Revit.Attributes
Imports System.Math
Imports System.IO
Imports NordeRel.modVer3

Partial Module modImport

    ''' <summary>
    ''' Works in two passes over RevitFloors, which are 1-based: the first counts the new openings
    ''' so the progress text can show a total, and the second builds them. An entry qualifies only
    ''' when IsOpening is set and it has more than two points. openingsToReplaceIds is only read for
    ''' the log text; nothing here removes the element it names.
    ''' </summary>
    Private Sub AddNewFloorOpenings(ByVal AutoDeskModel As S_AutoDeskModel, ByRef currentListIndex As Integer,
                                    ByVal etabsFloorsInRevit As SortedDictionary(Of Integer, ElementId),
                                    ByVal etabsFloorOpeningsInRevit As SortedDictionary(Of Integer, ElementId),
                                    ByVal openingsToReplaceIds As SortedDictionary(Of Integer, ElementId))

        Dim newOpeningCount As Integer = 0
        Dim iopening As Integer

        ' Sized to NumberRevitFloors so indexes 1 to N line up with RevitFloors, leaving slot 0
        ' unfilled. It is filled only inside the branch below, so it stays empty when nothing is
        ' new.
        Dim rvtLimit(AutoDeskModel.NumberRevitFloors) As udtObjectLimit

        For iopening = 1 To AutoDeskModel.NumberRevitFloors
            If AutoDeskModel.RevitFloors(iopening).IsOpening Then
                If AutoDeskModel.RevitFloors(iopening).NumberPoints > 2 Then
                    ' Files before version 5 mark a new opening with a negative ID; later files
                    ' rely on the caller's dictionary of openings already in Revit, keyed by the
                    ' same index. This test must match the one in the add loop, or the shown total
                    ' will not match what is attempted.
                    If EXRFileVersionNumber < 5 Then
                        If AutoDeskModel.RevitFloors(iopening).ID < 0 Then
                            newOpeningCount = newOpeningCount + 1
                        End If
                    Else
                        If etabsFloorOpeningsInRevit.ContainsKey(iopening) = False Then
                            newOpeningCount = newOpeningCount + 1
                        End If
                    End If
                End If 'Look for number points greater than two (sanity check)
            End If 'Get a floor opening
        Next iopening

        ' Counts only openings whose creation returned a valid id, so it can end below
        ' newOpeningCount when some fail.
        Dim openingCount As Integer = 0


        '
        'Start addition of new floor openings
        '
        If newOpeningCount <> 0 Then

            'fill the limit array to ram performance
            For iopening = 1 To AutoDeskModel.NumberRevitFloors
                ' Limits are computed for every floor, not only openings, because the whole array
                ' goes to AddOneZENLELIXFloorOpening. This runs only when there is something to
                ' add.
                rvtLimit(iopening) = FillLimit(AutoDeskModel.RevitFloors(iopening).NumberPoints, AutoDeskModel.RevitFloors(iopening).X, AutoDeskModel.RevitFloors(iopening).y, AutoDeskModel.RevitFloors(iopening).z)
            Next iopening

            XMLMainElementAdd("Add-New-Floor", "14", 0)
            For iopening = 1 To AutoDeskModel.NumberRevitFloors
                ' Checked before each floor, so cancelling leaves the openings already made in
                ' place and returns without moving currentListIndex on.
                If (GetFormCancelled()) Then
                    Exit Sub
                End If
                If AutoDeskModel.RevitFloors(iopening).IsOpening Then
                    If AutoDeskModel.RevitFloors(iopening).NumberPoints > 2 Then
                        ' The Try wraps a single opening, so an exception from it becomes a
                        ' warning and the loop carries on with the next floor.
                        Try
                            If EXRFileVersionNumber < 5 Then
                                If AutoDeskModel.RevitFloors(iopening).ID < 0 Then
                                    ' An InvalidElementId result means nothing was created, and
                                    ' the opening is neither counted nor logged.
                                    Dim elementId As ElementId = AddOneZENLELIXFloorOpening(AutoDeskModel.RevitFloors(iopening), iopening,
                                                                             AutoDeskModel.NumberRevitFloors, etabsFloorsInRevit, rvtLimit)

                                    If elementId <> ElementId.InvalidElementId Then
                                        openingCount = openingCount + 1
                                        Dim replacementInfo As String = ""
                                        ' When the caller has queued an existing opening for
                                        ' replacement at this index, its id is added to the log
                                        ' entry; for example, element id 12345 gives "to replace
                                        ' 12345".
                                        If openingsToReplaceIds.ContainsKey(iopening) Then
                                            replacementInfo = "to replace " + openingsToReplaceIds(iopening).ToString()
                                        End If
                                        LogChange("Added Floor Opening", elementId, replacementInfo)

                                        ' Overwrites the same list row each time; for example, the
                                        ' third success out of ten counted shows "  Total Floor
                                        ' Openings Added...(3/10)".
                                        sForm.lstActivity.Items.Item(currentListIndex) = "  Total Floor Openings Added...(" & Trim(Str(openingCount)) & "/" & _
                                                         Trim(Str(newOpeningCount)) & ")"

                                        sForm.lstActivity.Refresh()
                                    End If

                                    ' Yields to the message loop at 25, 50 and so on, so the form
                                    ' repaints and a cancel can be seen. The check runs after
                                    ' every attempt, so it yields again each time while the count
                                    ' sits on a multiple of 25, including 0.
                                    If openingCount Mod 25 = 0 Then
                                        Application.DoEvents()
                                    End If
                                End If
                            Else
                                ' From version 5 on, the work is the same as above, but an opening
                                ' is chosen when its index is absent from
                                ' etabsFloorOpeningsInRevit instead of by a negative ID.
                                If etabsFloorOpeningsInRevit.ContainsKey(iopening) = False Then
                                    Dim elementId As ElementId = AddOneZENLELIXFloorOpening(AutoDeskModel.RevitFloors(iopening), iopening,
                                                                             AutoDeskModel.NumberRevitFloors, etabsFloorsInRevit, rvtLimit)

                                    If elementId <> ElementId.InvalidElementId Then
                                        openingCount = openingCount + 1
                                        Dim replacementInfo As String = ""
                                        If openingsToReplaceIds.ContainsKey(iopening) Then
                                            replacementInfo = "to replace " + openingsToReplaceIds(iopening).ToString()
                                        End If
                                        LogChange("Added Floor Opening", elementId, replacementInfo)

                                        sForm.lstActivity.Items.Item(currentListIndex) = "  Total Floor Openings Added...(" & Trim(Str(openingCount)) & "/" & _
                                                         Trim(Str(newOpeningCount)) & ")"

                                        sForm.lstActivity.Refresh()
                                    End If

                                    If openingCount Mod 25 = 0 Then
                                        Application.DoEvents()
                                    End If
                                End If

                            End If

                        Catch ex As Exception
                            ' The warning is tagged with this step's name, and openingCount is not
                            ' advanced for the failed opening.
                            AddWarning(ex.Message, , "add new floor openings")
                        End Try
                    End If  'Sanity number point >2
                End If 'opening
            Next iopening

            ' Moves to a fresh list row only when a progress line was written, so the next step
            ' does not overwrite it.
            If openingCount > 0 Then
                currentListIndex = currentListIndex + 1
            End If

        End If

    End Sub

    ''' <summary>
    ''' Adds every load case whose 1-based index is not in etabsLoadCasesInRevit, with no
    ''' file-version branch. A negative currentListIndex lets a caller run it without progress text;
    ''' the index is still advanced by one afterwards when cases were attempted.
    ''' </summary>
    Friend Sub AddNewLoadCases(ByVal AutodeskModel As S_AutoDeskModel, ByRef currentListIndex As Integer, ByVal etabsLoadCasesInRevit As SortedSet(Of Integer))

        Dim newLoadCaseCount As Integer = 0
        Dim loadCaseCount As Integer
        Dim ilc As Integer

        ' Pre-count for the progress total; the add loop uses the same Contains test, so the two
        ' agree.
        For ilc = 1 To AutodeskModel.NumberRevitLoadCases
            If etabsLoadCasesInRevit.Contains(ilc) = False Then
                newLoadCaseCount = newLoadCaseCount + 1
            End If
        Next ilc

        '
        ' Only add loads if any load case items are missing
        '
        If newLoadCaseCount <> 0 Then
            loadCaseCount = 0

            For ilc = 1 To AutodeskModel.NumberRevitLoadCases
                If (GetFormCancelled()) Then
                    Exit Sub
                End If

                If etabsLoadCasesInRevit.Contains(ilc) = False Then
                    ' Combos and loads look up their case by name when they are created, so this
                    ' step has to run before them for those links to form.
                    AddOneZENLELIXLoadCase(AutodeskModel.RevitLoadCases(ilc))

                    ' Counts attempts. AddOneZENLELIXLoadCase reports its own failures as warnings
                    ' and returns nothing, so the total includes cases that failed.
                    loadCaseCount = loadCaseCount + 1

                    ' Progress is written only when the caller passes a row of 0 or more.
                    If currentListIndex > -1 Then
                        sForm.lstActivity.Items.Item(currentListIndex) = "  Total Load Cases Added...(" & Trim(Str(loadCaseCount)) & "/" & _
                                         Trim(Str(newLoadCaseCount)) & ")"

                        sForm.lstActivity.Refresh()
                    End If

                    ' Yields every 25 attempts so the form can repaint and the cancel check above
                    ' can see a click.
                    If loadCaseCount Mod 25 = 0 Then
                        Application.DoEvents()
                    End If
                End If
            Next ilc

            If loadCaseCount > 0 Then
                currentListIndex = currentListIndex + 1
            End If

        End If

    End Sub

    ''' <summary>
    ''' Has the same two-pass shape as AddNewLoadCases: it counts combos whose index is not in
    ''' etabsLoadCombosInRevit, then creates each one, passing its index along. Case names inside a
    ''' combo are matched against load cases already in the document, so this should follow
    ''' AddNewLoadCases.
    ''' </summary>
    Friend Sub AddNewLoadCombos(ByVal AutodeskModel As S_AutoDeskModel, ByRef currentListIndex As Integer, ByVal etabsLoadCombosInRevit As SortedSet(Of Integer))

        Dim newLoadComboCount As Integer = 0
        Dim loadComboCount As Integer
        Dim ilc As Integer

        For ilc = 1 To AutodeskModel.NumberRevitLoadCombos
            If etabsLoadCombosInRevit.Contains(ilc) = False Then
                newLoadComboCount = newLoadComboCount + 1
            End If
        Next ilc
        '
        ' Only add load combos if any one of the items are missing
        '
        If newLoadComboCount <> 0 Then

            XMLMainElementAdd("Add-New-LoadCombo", "21", 0)

            loadComboCount = 0

            For ilc = 1 To AutodeskModel.NumberRevitLoadCombos
                If (GetFormCancelled()) Then
                    Exit Sub
                End If

                If etabsLoadCombosInRevit.Contains(ilc) = False Then
                    AddOneZENLELIXLoadCombo(AutodeskModel.RevitLoadCombos(ilc), ilc)

                    ' Counts attempts, since AddOneZENLELIXLoadCombo returns True even after a
                    ' failure.
                    loadComboCount = loadComboCount + 1

                    ' As for load cases, a negative row turns off the progress text.
                    If currentListIndex > -1 Then
                        sForm.lstActivity.Items.Item(currentListIndex) = "  Total Load Combos Added...(" & Trim(Str(loadComboCount)) & "/" & _
                                         Trim(Str(newLoadComboCount)) & ")"

                        sForm.lstActivity.Refresh()
                    End If

                    If loadComboCount Mod 25 = 0 Then
                        Application.DoEvents()
                    End If
                End If
            Next ilc

            If loadComboCount > 0 Then
                currentListIndex = currentListIndex + 1
            End If

        End If

    End Sub

    ''' <summary>
    ''' Point loads with zero magnitude are skipped in both passes, so they never count toward the
    ''' total. Before version 5 a load is new only when its ID is exactly -1; from version 5 it is
    ''' new when its index is not in etabsPointLoadsInRevit. Only loads that come back with a valid
    ''' id are counted, logged and shown.
    ''' </summary>
    Friend Sub AddNewPointLoads(ByVal AutodeskModel As S_AutoDeskModel, ByRef currentListIndex As Integer, ByVal etabsPointLoadsInRevit As SortedSet(Of Integer))

        Dim newPointLoadCount As Integer = 0
        Dim pointLoadCount As Integer
        Dim iZENLELIXLoad As Integer

        For iZENLELIXLoad = 1 To AutodeskModel.NumberRevitPointLoads
            If PointLoadIsZeroMagnitude(AutodeskModel.RevitPointLoads(iZENLELIXLoad)) = False Then
                ' Uses the same test as the add loop. Example: a version 5 file with four non-zero
                ' loads and indexes {1, 3} in the set counts loads 2 and 4, giving a total of 2.
                If (EXRFileVersionNumber < 5 AndAlso AutodeskModel.RevitPointLoads(iZENLELIXLoad).ID = -1) OrElse (EXRFileVersionNumber >= 5 AndAlso etabsPointLoadsInRevit.Contains(iZENLELIXLoad) = False) Then
                    newPointLoadCount = newPointLoadCount + 1
                End If
            End If
        Next iZENLELIXLoad

        '
        ' Only add point load if any point load items are missing
        '
        If newPointLoadCount <> 0 Then

            XMLMainElementAdd("Add-New-PointLoad", "17", 0)

            pointLoadCount = 0
            For iZENLELIXLoad = 1 To AutodeskModel.NumberRevitPointLoads
                If (GetFormCancelled()) Then
                    Exit Sub
                End If

                If PointLoadIsZeroMagnitude(AutodeskModel.RevitPointLoads(iZENLELIXLoad)) = False Then
                    If (EXRFileVersionNumber < 5 AndAlso AutodeskModel.RevitPointLoads(iZENLELIXLoad).ID = -1) OrElse (EXRFileVersionNumber >= 5 AndAlso etabsPointLoadsInRevit.Contains(iZENLELIXLoad) = False) Then
                        Dim elementId As ElementId = AddOneZENLELIXPointLoad(AutodeskModel.RevitPointLoads(iZENLELIXLoad))
                        ' An InvalidElementId means AddOneZENLELIXPointLoad has already raised a
                        ' warning, so the load is simply not counted.
                        If elementId <> ElementId.InvalidElementId Then

                            pointLoadCount = pointLoadCount + 1
                            LogChange("Added Point Load", elementId)

                            sForm.lstActivity.Items.Item(currentListIndex) = "  Total Point Loads Added...(" & Trim(Str(pointLoadCount)) & "/" & _
                                             Trim(Str(newPointLoadCount)) & ")"

                            sForm.lstActivity.Refresh()

                            ' Sits inside the success branch, so yields happen once per 25 loads
                            ' actually created.
                            If pointLoadCount Mod 25 = 0 Then
                                Application.DoEvents()
                            End If
                        End If

                    End If
                End If
            Next iZENLELIXLoad

            ' Advances only when a line was written, as in the floor opening step.
            If pointLoadCount > 0 Then
                currentListIndex = currentListIndex + 1
            End If

        End If

    End Sub

    ''' <summary>
    ''' Creates one PointLoad at (X, Y, Z) with the given force and moment vectors, sets its load
    ''' case when the name resolves, and writes GUIDS.ETABSGUID into its comments parameter. Returns
    ''' the new element's id, or InvalidElementId after reporting a warning if any step throws.
    ''' </summary>
    Private Function AddOneZENLELIXPointLoad(ByVal ZENLELIXPointLoad As modVer3.rvtPointLoads) As ElementId
        Try
            ' Resolved before creation. If the name is not found, the load is still made and keeps
            ' the load case it was created with.
            Dim loadCaseElementId As ElementId = FindLoadCaseIdFromName(ZENLELIXPointLoad.LoadCaseName)

            Dim localPointLoad As PointLoad
            Dim loadLocation As New XYZ(ZENLELIXPointLoad.X, ZENLELIXPointLoad.Y, ZENLELIXPointLoad.Z)

            Dim forceVector As New XYZ(ZENLELIXPointLoad.Fx, ZENLELIXPointLoad.Fy, ZENLELIXPointLoad.Fz)
            Dim momentVector As New XYZ(ZENLELIXPointLoad.MomentX, ZENLELIXPointLoad.MomentY, ZENLELIXPointLoad.MomentZ)
            ' The two Nothing arguments pass no explicit load type or work plane.
            localPointLoad = PointLoad.Create(pApplication.ActiveUIDocument.Document, loadLocation, forceVector, momentVector,
                                           Nothing, Nothing)


            ' The case is set only when the name resolved, because InvalidElementId is not a
            ' usable case.
            If loadCaseElementId <> ElementId.InvalidElementId Then
                localPointLoad.LoadCaseId = loadCaseElementId
            End If

            ' The parameter is fetched by its built-in id. If the new load has
            ' no such parameter, or the import carries no ETABSGUID, the load is kept without it
            ' and no warning is raised.
            Dim etabsGUIDParameter As Parameter = localPointLoad.Parameter(BuiltInParameter.LOAD_COMMENTS)
            If etabsGUIDParameter IsNot Nothing Then
                If Not String.IsNullOrEmpty(ZENLELIXPointLoad.GUIDS.ETABSGUID) Then
                    etabsGUIDParameter.Set(ZENLELIXPointLoad.GUIDS.ETABSGUID)
                End If
            End If
            Return localPointLoad.Id

        Catch ex As Exception
            AddWarning(ex.Message, , "add point load")
            Return ElementId.InvalidElementId
        End Try
    End Function

    ''' <summary>
    ''' Creates one load case. Its category code gives a nature name, which is reused from
    ''' m_loadNatureIds or created. Codes in the built-in range then pick a LoadCaseCategory, and
    ''' other codes are filed under a subcategory named after the nature. The new id is stored in
    ''' m_LoadCaseIds under the case name, and any exception becomes a warning naming the case.
    ''' </summary>
    Friend Sub AddOneZENLELIXLoadCase(ByVal ZENLELIXLoadCase As modVer3.rvtLoadCases)
        Try
            Dim loadNature As String = ConvertCodeToLoadNatureName(ZENLELIXLoadCase.Category)

            ' Reuses a nature already known under this name; otherwise RevitDBUtils creates one.
            ' For example, code 26 gives "Temp Grad", which is looked up or created under that
            ' name.
            Dim loadNatureId As ElementId = If(m_loadNatureIds.ContainsKey(loadNature), m_loadNatureIds(loadNature), RevitDBUtils.CreateLoadCaseNature(loadNature))

            Dim builtinCategory As LoadCaseCategory = Nothing
            ' For codes -2005218 to -2005211, builtinCategory is set and the case is created with
            ' that category; for example, -2005213 gives LoadCaseCategory.Wind.
            If IsBuiltInCategoryLoadCase(ZENLELIXLoadCase.Category, builtinCategory) Then
                Dim loadCasePtr As LoadCase = LoadCase.Create(pApplication.ActiveUIDocument.Document, ZENLELIXLoadCase.Name, loadNatureId, builtinCategory)
                m_LoadCaseIds.Item(ZENLELIXLoadCase.Name) = loadCasePtr.Id
            Else
                ' Other codes get a subcategory keyed by the same nature name, reused when
                ' m_LoadCaseCategoryByNames already holds it.
                Dim loadCase_SubCategoryId As ElementId = If(m_LoadCaseCategoryByNames.ContainsKey(loadNature), m_LoadCaseCategoryByNames(loadNature), RevitDBUtils.CreateLoadCaseSubCategory(loadNature))
                Dim loadCasePtr As LoadCase = LoadCase.Create(pApplication.ActiveUIDocument.Document, ZENLELIXLoadCase.Name, loadNatureId, loadCase_SubCategoryId)
                m_LoadCaseIds.Item(ZENLELIXLoadCase.Name) = loadCasePtr.Id
            End If
        Catch ex As Exception
            ' No id is stored for a failed case, so later combos and loads that name it will not
            ' find it through this step.
            AddWarning(ex.Message, , "add load case '" & ZENLELIXLoadCase.Name & "'.")
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only for codes -2005218 to -2005211 and then sets lcc; each of those eight
    ''' codes has its own case. Outside the range it returns False at once and leaves lcc as the
    ''' caller passed it.
    ''' </summary>
    Public Function IsBuiltInCategoryLoadCase(ByVal code As Integer, ByRef lcc As LoadCaseCategory) As Boolean
        If code < -2005218 OrElse code > -2005211 Then Return False
        Select Case code
            Case -2005216
                lcc = LoadCaseCategory.Accidental
            Case -2005211
                lcc = LoadCaseCategory.Dead
            Case -2005212
                lcc = LoadCaseCategory.Live
            Case -2005213
                lcc = LoadCaseCategory.Wind
            Case -2005214
                lcc = LoadCaseCategory.Snow
            Case -2005215
                lcc = LoadCaseCategory.RoofLive
            Case -2005218
                lcc = LoadCaseCategory.Seismic
            Case -2005217
                lcc = LoadCaseCategory.Temperature
            Case Else
                lcc = LoadCaseCategory.Accidental
        End Select
        Return True
    End Function
    ''' <summary>
    ''' Maps a nature code to one of the codes in the built-in range. For example, 19 gives
    ''' -2005213, which IsBuiltInCategoryLoadCase turns into Wind. Unlisted codes, including the
    ''' built-in ones themselves, give -2005216, which IsBuiltInCategoryLoadCase reads as
    ''' Accidental.
    ''' </summary>
    Public Function GetParentCategoryNumber(ByVal code As Integer) As Integer
        Select Case code
            Case 2
                Return -2005211 'dead
            Case 4
                Return -2005212 'live
            Case 9
                Return -2005212 'live
            Case 12
                Return -2005218 'quake
            Case 13
                Return -2005212 'live
            Case 14
                Return -2005212 'live
            Case 15
                Return -2005212 'live
            Case 16
                Return -2005212 'live
            Case 17
                Return -2005212 'live
            Case 18
                Return -2005214 'snow
            Case 19
                Return -2005213 'wind
            Case 20
                Return -2005211 'dead
            Case 21
                Return -2005211 'dead
            Case 22
                Return -2005211 'dead
            Case 23
                Return -2005212 'live
            Case 24
                Return -2005212 'live
            Case 25
                Return -2005212 'live
            Case 26
                Return -2005217 'temperature
            Case 27
                Return -2005211 'dead
            Case 28
                Return -2005211 'dead
            Case 29
                Return -2005211 'dead
            Case 30
                Return -2005212 'live
            Case 31
                Return -2005212 'live
            Case 32
                Return -2005211 'dead
            Case 33
                Return -2005212 'live
            Case 34
                Return -2005211 'dead
            Case 35
                Return -2005212 'live
            Case 36
                Return -2005212 'live
            Case 37
                Return -2005212 'live
            Case 38
                Return -2005212 'live
            Case 39
                Return -2005212 'live
            Case 40
                Return -2005212 'live
            Case 41
                Return -2005211 'dead
            Case 42
                Return -2005211 'dead
            Case 43
                Return -2005212 'live
            Case 44
                Return -2005211 'dead
            Case 45
                Return -2005211 'dead
            Case 46
                Return -2005212 'live
            Case 47
                Return -2005214 'snow
            Case 48
                Return -2005212 'live
            Case 49
                Return -2005212 'live
            Case 50
                Return -2005212 'live
            Case 51
                Return -2005212 'live
            Case 52
                Return -2005212 'live
            Case 53
                Return -2005212 'live
            Case 54
                Return -2005212 'live
            Case 55
                Return -2005212 'live
            Case 56
                Return -2005212 'live
            Case 57
                Return -2005212 'live
            Case -34
                Return -2005212 'live
            Case -35
                Return -2005211 'dead
            Case -36
                Return -2005212 'live
            Case -37
                Return -2005218 'quake
            Case -50
                Return -2005218 'quake
            Case Else
                Return -2005216 'unknown
        End Select
    End Function
    ''' <summary>
    ''' Codes in the built-in range take the category name from the active document, so the text
    ''' follows Revit's own naming rather than the strings below. The returned name is the key
    ''' AddOneZENLELIXLoadCase uses to reuse natures and subcategories, so changing a string here
    ''' changes which existing item is matched. Unlisted codes, and -51, give "Other".
    ''' </summary>
    Public Function ConvertCodeToLoadNatureName(ByVal code As Integer) As String
        ' lcc is only there to satisfy IsBuiltInCategoryLoadCase; its value is not read here.
        Dim lcc As LoadCaseCategory
        If IsBuiltInCategoryLoadCase(code, lcc) Then
            ' The code is cast straight to BuiltInCategory and looked up in the active document's
            ' category settings.
            Return pApplication.ActiveUIDocument.Document.Settings.Categories.Item(CType(code, BuiltInCategory)).Name
        End If
        ' Only codes outside the built-in range reach this table. For example, 4 gives "Reducible
        ' Live" and 99 gives "Other".
        Select Case code
            Case -2005211
                Return "Dead"
            Case -2005212
                Return "Live"
            Case -2005218
                Return "Quake"
            Case -2005213
                Return "Wind"
            Case -2005214
                Return "Snow"
            Case -2005216
                Return "Other"
            Case -2005217
                Return "Temperature"
            Case -2005215
                Return "Roof Live"
            Case 2
                Return "Super Dead"
            Case 4
                Return "Reducible Live"
            Case 9
                Return "Vehicle Live"
            Case 12
                Return "Notional"
            Case 13
                Return "Pattern Live"
            Case 14
                Return "Wave"
            Case 15
                Return "Braking"
            Case 16
                Return "Centrifugal"
            Case 17
                Return "Friction"
            Case 18
                Return "Ice"
            Case 19
                Return "Wind - Live Load"
            Case 20
                Return "Hor Earth Pr"
            Case 21
                Return "Ver Earth Pr"
            Case 22
                Return "Earth Surch"
            Case 23
                Return "Downdrag"
            Case 24
                Return "Vehicle Collision"
            Case 25
                Return "Vessel Collision"
            Case 26
                Return "Temp Grad"
            Case 27
                Return "Settlement"
            Case 28
                Return "Shrinkage"
            Case 29
                Return "Creep"
            Case 30
                Return "Water Pr"
            Case 31
                Return "Ll Surchr"
            Case 32
                Return "Locked In"
            Case 33
                Return "Pedestrian Ll"
            Case 34
                Return "Prestress"
            Case 35
                Return "Hyperstatic"
            Case 36
                Return "Bouyancy"
            Case 37
                Return "Stream flow"
            Case 38
                Return "Impact"
            Case 39
                Return "Construction"
            Case 40
                Return "Wearing Surface"
            Case 41
                Return "Water Dl"
            Case 42
                Return "Dead Manufacture"
            Case 43
                Return "Hydrostatic"
            Case 44
                Return "Passive Earth Pr"
            Case 45
                Return "Active Earth Pr"
            Case 46
                Return "Pedestrian Ll Reduced"
            Case 47
                Return "Snow HighAltitude"
            Case 48
                Return "Euro Loadmodel1 Character"
            Case 49
                Return "Euro Loadmodel1 Frequent"
            Case 50
                Return "Euro Loadmodel2"
            Case 51
                Return "Euro Loadmodel3"
            Case 52
                Return "Euro Loadmodel4"
            Case 53
                Return "SeaState"
            Case 54
                Return "Permit Veh Live"
            Case 55
                Return "Vehicle Fatigue"
            Case 56
                Return "Permit Veh Fatigue"
            Case 57
                Return "Vehicle Deflection"
            Case -34
                Return "Hyperstatic Load"
            Case -35
                Return "Prestress-Transfer"
            Case -36
                Return "Pattern Live - Auto"
            Case -37
                Return "Seismic (Drift)"
            Case -50
                Return "Seismic Vertical"
            Case -51
                Return "Other"
            Case Else
                Return "Other"
        End Select
    End Function
    ''' <summary>
    ''' Builds the combination from the parallel LoadCases and Factors arrays, 1-based up to
    ''' NumberLoadCases. Each case name is resolved to an id, and names that do not resolve are
    ''' dropped, so the combo can end with fewer components than listed.
    ''' </summary>
    Private Function AddOneZENLELIXLoadCombo(ByVal ZENLELIXLoadCombo As modVer3.rvtLoadCombos, ByVal ComboNumber As Integer) As Boolean
        Try
            Dim loadcomponents As New List(Of LoadComponent)
            For iLoadCase As Integer = 1 To ZENLELIXLoadCombo.NumberLoadCases
                Dim loadCaseId As ElementId = FindLoadCaseIdFromName(ZENLELIXLoadCombo.LoadCases(iLoadCase))

                ' Example: with cases {"DL", "LL"} and factors {1.2, 1.6}, if only DL exists in
                ' the document, the combo gets one component, DL times 1.2.
                If loadCaseId <> ElementId.InvalidElementId Then
                    Dim component = New LoadComponent(loadCaseId, ZENLELIXLoadCombo.Factors(iLoadCase))
                    loadcomponents.Add(component)
                End If
            Next

            ' The combination is created only after all components are gathered. An exception from
            ' Create or SetComponents is reported as a warning naming the combo.
            Dim loadComboPtr As LoadCombination = LoadCombination.Create(pApplication.ActiveUIDocument.Document, ZENLELIXLoadCombo.Name)
            loadComboPtr.SetComponents(loadcomponents)

        Catch ex As Exception
            AddWarning(ex.Message, , " add load combo '" & ZENLELIXLoadCombo.Name & "'.")
        End Try

        Return True

    End Function
    ''' <summary>
    ''' Follows the same flow as AddNewPointLoads, applied to line loads. Zero-magnitude loads are
    ''' skipped, and new loads are chosen by ID = -1 before version 5 or by absence from
    ''' etabsLineLoadsInRevit from version 5. Only loads created with a valid id are counted and
    ''' logged.
    ''' </summary>
    Private Sub AddNewLineLoads(ByVal AutodeskModel As S_AutoDeskModel, ByRef currentListIndex As Integer, ByVal etabsLineLoadsInRevit As SortedSet(Of Integer))

        Dim newLineLoadCount As Integer = 0
        Dim lineLoadCount As Integer
        Dim iZENLELIXLoad As Integer

        For iZENLELIXLoad = 1 To AutodeskModel.NumberRevitLineLoads
            If LineLoadIsZeroMagnitude(AutodeskModel.RevitLineLoads(iZENLELIXLoad)) = False Then
                If (EXRFileVersionNumber < 5 AndAlso AutodeskModel.RevitLineLoads(iZENLELIXLoad).ID = -1) OrElse (EXRFileVersionNumber >= 5 AndAlso etabsLineLoadsInRevit.Contains(iZENLELIXLoad) = False) Then
                    newLineLoadCount = newLineLoadCount + 1
                End If
            End If
        Next iZENLELIXLoad

        '
        'Start addition of new line loads
        '
        If newLineLoadCount <> 0 Then
            XMLMainElementAdd("Add-New-LineLoad", "18", 0)
            lineLoadCount = 0

            ' Cancel is checked before each load; loads already created stay in the document.
            For iZENLELIXLoad = 1 To AutodeskModel.NumberRevitLineLoads
                If (GetFormCancelled()) Then
                    Exit Sub
                End If

                If LineLoadIsZeroMagnitude(AutodeskModel.RevitLineLoads(iZENLELIXLoad)) = False Then
                    If (EXRFileVersionNumber < 5 AndAlso AutodeskModel.RevitLineLoads(iZENLELIXLoad).ID = -1) OrElse (EXRFileVersionNumber >= 5 AndAlso etabsLineLoadsInRevit.Contains(iZENLELIXLoad) = False) Then
                        Dim elementId As ElementId = AddOneZENLELIXLineLoad(AutodeskModel.RevitLineLoads(iZENLELIXLoad))
                        If elementId <> ElementId.InvalidElementId Then
                            lineLoadCount = lineLoadCount + 1
                            LogChange("Added Line Load", elementId)

                            sForm.lstActivity.Items.Item(currentListIndex) = "  Total Line Loads Added...(" & Trim(Str(lineLoadCount)) & "/" & _
                                            Trim(Str(newLineLoadCount)) & ")"

                            sForm.lstActivity.Refresh()

                            If lineLoadCount Mod 25 = 0 Then
                                Application.DoEvents()
                            End If
                        End If
                    End If
                End If
            Next iZENLELIXLoad

            If lineLoadCount > 0 Then
                currentListIndex = currentListIndex + 1
            End If

        End If

    End Sub

    ''' <summary>
    ''' Creates one LineLoad between the start and end points using the start force and moment. It
    ''' then sets end vectors only where they differ, and sets the load case and the GUID comment as
    ''' for point loads. Returns InvalidElementId after a warning if any step throws.
    ''' </summary>
    Private Function AddOneZENLELIXLineLoad(ByVal ZENLELIXLineLoad As modVer3.rvtLineLoads) As ElementId
        Try
            Dim loadCaseElementId As ElementId = FindLoadCaseIdFromName(ZENLELIXLineLoad.LoadCaseName)

            Dim localLineLoad As LineLoad
            Dim loadLocationStart As New XYZ(ZENLELIXLineLoad.StartX, ZENLELIXLineLoad.StartY, ZENLELIXLineLoad.StartZ)
            Dim forceVectorStart As New XYZ(ZENLELIXLineLoad.StartForceX, ZENLELIXLineLoad.StartForceY, ZENLELIXLineLoad.StartForceZ)
            Dim momentVectorStart As New XYZ(ZENLELIXLineLoad.StartMomentX, ZENLELIXLineLoad.StartMomentY, ZENLELIXLineLoad.StartMomentZ)
            Dim loadLocationEnd As New XYZ(ZENLELIXLineLoad.EndX, ZENLELIXLineLoad.EndY, ZENLELIXLineLoad.EndZ)
            Dim forceVectorEnd As New XYZ(ZENLELIXLineLoad.EndForceX, ZENLELIXLineLoad.EndForceY, ZENLELIXLineLoad.EndForceZ)
            Dim momentVectorEnd As New XYZ(ZENLELIXLineLoad.EndMomentX, ZENLELIXLineLoad.EndMomentY, ZENLELIXLineLoad.EndMomentZ)
            ' Creation takes one force and one moment only; end-point values are applied
            ' afterwards, where they differ from the start.
            localLineLoad = LineLoad.Create(pApplication.ActiveUIDocument.Document, loadLocationStart, loadLocationEnd,
                                    forceVectorStart, momentVectorStart, Nothing, Nothing)
            ' Vectors within tol of each other count as equal, so very small differences in the
            ' file do not produce separate end values.
            Dim tol As Double = 6.852177964766101E-07
            ' ForceVector2 is set when either the force or the moment differs between the ends.
            ' For example, a start force (0,0,-1) with end force (0,0,-2) sets it to (0,0,-2).
            If Not forceVectorEnd.IsAlmostEqualTo(forceVectorStart, tol) _
                Or Not momentVectorEnd.IsAlmostEqualTo(momentVectorStart, tol) Then
                localLineLoad.ForceVector2 = forceVectorEnd
            End If

            ' MomentVector2 is set only when the end moment differs from the start moment.
            If Not momentVectorEnd.IsAlmostEqualTo(momentVectorStart, tol) Then
                localLineLoad.MomentVector2 = momentVectorEnd
            End If

            ' As for point loads, an unresolved case name leaves the load on the case it was
            ' created with.
            If loadCaseElementId <> ElementId.InvalidElementId Then
                localLineLoad.LoadCaseId = loadCaseElementId
            End If

            ' An empty GUID, or a load without this parameter, leaves the comments untouched and
            ' raises no warning.
            Dim etabsGUIDParameter As Parameter = localLineLoad.Parameter(BuiltInParameter.LOAD_COMMENTS)
            If etabsGUIDParameter IsNot Nothing Then
                If Not String.IsNullOrEmpty(ZENLELIXLineLoad.GUIDS.ETABSGUID) Then
                    etabsGUIDParameter.Set(ZENLELIXLineLoad.GUIDS.ETABSGUID)
                End If
            End If
            Return localLineLoad.Id

        Catch ex As Exception
            AddWarning(ex.Message, , "add new line load")
            Return ElementId.InvalidElementId
        End Try
    End Function


End Module
