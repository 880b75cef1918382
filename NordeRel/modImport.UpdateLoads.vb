' Pushes load data from an imported analysis model (modVer3.S_AutoDeskModel) onto existing Revit
' load elements. Load combinations get their components rebuilt, and point, line and area loads
' are matched to model entries, then updated in magnitude, load case and position, or flagged for
' deletion. Each of the three loop functions gathers the Revit loads of one class, calls a
' per-load update routine, and sorts the outcome into element ids handed back through IDSet and a
' set of matched model indices. A shared ByRef counter tot drives the progress text and the
' periodic DoEvents, so passing the same variable to each pass in turn keeps one running count.
' What each routine does depends on the module-level flags ImportGeometry and ImportDesigns and on
' EXRFileVersionNumber.
Option Strict Off
Option Explicit On

Imports Autodesk.Revit
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.DB.Structure
Imports System.Collections.Generic
Imports Autodesk.Revit.DB.ExtensibleStorage

Partial Module modImport

    ''' <summary>
    ''' Rebuilds a combination from the model entry by pairing LoadCases(i) with Factors(i). Case
    ''' names that do not resolve to an existing load case are dropped without a warning, so a
    ''' combination whose names all fail ends up with an empty component list. Any exception is
    ''' reported as a warning against the combination id rather than thrown to the caller.
    ''' </summary>
    Private Sub UpdateOneLoadCombo(ByRef LoadCombo As LoadCombination,
                                   ByVal OneLoadCombo As modVer3.rvtLoadCombos)
        Try
            Dim CurrentLoadCaseList As List(Of LoadComponent) = New List(Of LoadComponent)
            ' The model arrays are read from index 1, so LoadCases and Factors must hold entries 1
            ' through NumberLoadCases.
            For i = 1 To OneLoadCombo.NumberLoadCases
                Dim MyCaseID As ElementId = FindLoadCaseIdFromName(OneLoadCombo.LoadCases(i))
                If MyCaseID <> ElementId.InvalidElementId Then
                    CurrentLoadCaseList.Add(New LoadComponent(MyCaseID, OneLoadCombo.Factors(i)))
                End If
            Next
            ' SetComponents replaces the whole component list in one call; components not rebuilt
            ' above are gone afterwards.
            LoadCombo.SetComponents(CurrentLoadCaseList)
        Catch ex As Exception
            AddWarning(ex.Message, LoadCombo.Id.IntegerValue, "create load combo '" & OneLoadCombo.Name & "'")
        End Try
    End Sub

#Region "UpdateLoadsRvt_Fast"

    'UPDATE THE REVIT POINT LOADS
    Private Function UpdatePointLoadsToRevitApplication(ByVal AutodeskModel As modVer3.S_AutoDeskModel, ByRef tot As Integer, ByRef IDSet As List(Of ElementId)) As SortedSet(Of Integer)
        'gather up all the loads in the RevitModel & compare to the sap model
        '  Check PointLoads
        Dim Ename As System.Type = GetType(PointLoad)
        ' The DoRevitSelectedItemsOnly flag is passed to the collector, so which point loads this
        ' pass visits depends on that setting.
        Dim EList As ICollection(Of ElementId) = RevitDBUtils.GetElementsOfClass(Ename, DoRevitSelectedItemsOnly)
        Dim doc As Document = pApplication.ActiveUIDocument.Document

        XMLMainElementAdd("Update-Point-Load", "9", 0, Nothing, Nothing)
        ' Receives the model index of each point load that was not flagged for deletion, and is
        ' the function's result. Index 0 lands here when no model match exists and ImportGeometry
        ' is off.
        Dim ErasedLoads As New SortedSet(Of Integer)
        Dim NumPointLoadsProcessed As Integer = 0
        For Each oneElementID As ElementId In EList
            ' On cancel the function returns Nothing instead of a set, so callers must test for
            ' Nothing; changes already made to earlier loads remain.
            If GetFormCancelled() Then Return Nothing
            Dim OnePointLoad As PointLoad = TryCast(doc.GetElement(oneElementID), PointLoad)
            If OnePointLoad IsNot Nothing Then
                Try
                    tot += 1
                    ' tot is shared with the other passes, so the activity line refreshes on the
                    ' first load overall and then on every fifth (5, 10, 15...). DoEvents runs on
                    ' every 25th load so the form keeps processing messages during long runs.
                    If tot = 1 Or tot Mod 5 = 0 Then
                        sForm.lstActivity.Items(1) = "Processing " & OnePointLoad.Name & "..." & Trim(Str(tot))
                        sForm.lstActivity.Refresh()
                    End If
                    If tot Mod 25 = 0 Then Application.DoEvents()
                    Dim wasErased As Boolean = False
                    Dim LoadIndex As Integer = UpdateOneRevitPointLoad(AutodeskModel, OnePointLoad, wasErased, True)
                    ' A load flagged for deletion goes back through IDSet by element id; any other
                    ' result adds its model index to the returned set.
                    If wasErased Then
                        IDSet.Add(OnePointLoad.Id)
                    Else
                        ErasedLoads.Add(LoadIndex)
                    End If
                    NumPointLoadsProcessed = NumPointLoadsProcessed + 1
                    ' Once more Revit loads have been processed than NumberRevitPointLoads
                    ' reports, the count line stops changing and keeps showing the last total, for
                    ' example 10/10.
                    If NumPointLoadsProcessed <= AutodeskModel.NumberRevitPointLoads Then
                        sForm.lstActivity.Items(11) = "  Total Point Loads Updated..." & "(" & Trim(Str(NumPointLoadsProcessed)) & "/" & Trim(Str(AutodeskModel.NumberRevitPointLoads)) & ")"
                        sForm.lstActivity.Refresh()
                    End If
                Catch ex As Exception
                    ' A failure on one load becomes a warning and the loop continues; tot has
                    ' already been incremented for it.
                    AddWarning(ex.Message, OnePointLoad.Id.IntegerValue, "update point load")
                End Try
            End If
        Next
        Return ErasedLoads
    End Function

    ''' <summary>
    ''' Works like the point-load pass, except that one Revit line load can match several model
    ''' entries, so the per-load routine returns a list of indices that is merged into the result.
    ''' </summary>
    Private Function UpdateLineLoadsToRevitApplication(ByVal AutodeskModel As modVer3.S_AutoDeskModel, ByRef tot As Integer, ByRef IDSet As List(Of ElementId)) As SortedSet(Of Integer)
        Dim Ename As System.Type = GetType(LineLoad)
        Dim EList As ICollection(Of ElementId) = RevitDBUtils.GetElementsOfClass(Ename, DoRevitSelectedItemsOnly)
        Dim doc As Document = pApplication.ActiveUIDocument.Document

        Dim ErasedLoads As New SortedSet(Of Integer)
        XMLMainElementAdd("Update-Line-Load", "10", 0, Nothing, Nothing)
        Dim NumLineLoadsProcessed As Integer = 0
        For Each oneElementID As ElementId In EList
            If GetFormCancelled() Then Return Nothing
            Dim OneLineLoad As LineLoad = TryCast(doc.GetElement(oneElementID), LineLoad)
            If OneLineLoad IsNot Nothing Then
                Try
                    tot += 1
                    If tot = 1 Or tot Mod 5 = 0 Then
                        sForm.lstActivity.Items(1) = "Processing " & OneLineLoad.Name & "..." & Trim(Str(tot))
                        sForm.lstActivity.Refresh()
                    End If
                    If tot Mod 25 = 0 Then Application.DoEvents()
                    Dim wasErased As Boolean = False
                    Dim LoadIndices As List(Of Integer) = UpdateOneRevitLineLoad(AutodeskModel, OneLineLoad, wasErased, True)
                    If wasErased Then
                        IDSet.Add(OneLineLoad.Id)
                    ElseIf LoadIndices IsNot Nothing Then
                        ErasedLoads.UnionWith(LoadIndices)
                    End If
                    NumLineLoadsProcessed = NumLineLoadsProcessed + 1
                    If NumLineLoadsProcessed <= AutodeskModel.NumberRevitLineLoads Then
                        sForm.lstActivity.Items(12) = "  Total Line Loads Updated..." & "(" & Trim(Str(NumLineLoadsProcessed)) & "/" & Trim(Str(AutodeskModel.NumberRevitLineLoads)) & ")"
                        sForm.lstActivity.Refresh()
                    End If
                Catch ex As Exception
                    AddWarning(ex.Message, OneLineLoad.Id.IntegerValue, "update line load")
                End Try
            End If
        Next
        Return ErasedLoads
    End Function

    ''' <summary>
    ''' Area loads have three outcomes. An invalid load goes into IDSet. A load reported erased but
    ''' still matched is recorded in areaLoadsToReplace under each of its model indices. Any other
    ''' matched load adds its indices to the returned set.
    ''' </summary>
    Private Function UpdateAreaLoadsToRevitApplication(ByVal AutodeskModel As modVer3.S_AutoDeskModel, ByRef tot As Integer, ByVal areaLoadsToReplace As SortedDictionary(Of Integer, ElementId), ByRef IDSet As List(Of ElementId)) As SortedSet(Of Integer)
        Dim Ename As System.Type = GetType(AreaLoad)
        Dim EList As ICollection(Of ElementId) = RevitDBUtils.GetElementsOfClass(Ename, DoRevitSelectedItemsOnly)
        Dim doc As Document = pApplication.ActiveUIDocument.Document

        Dim ErasedLoads As New SortedSet(Of Integer)
        XMLMainElementAdd("Update-Area-Load", "11", 0, Nothing, Nothing)

        Dim NumAreaLoadsProcessed As Integer = 0
        For Each oneElementID As ElementId In EList
            ' Exit Function leaves the result at its default of Nothing, the same result the other
            ' two passes give on cancel.
            If GetFormCancelled() Then Exit Function
            Dim OneAreaLoad As AreaLoad = TryCast(doc.GetElement(oneElementID), AreaLoad)
            If OneAreaLoad IsNot Nothing Then
                Try
                    tot += 1
                    If tot = 1 Or tot Mod 5 = 0 Then
                        sForm.lstActivity.Items(1) = "Processing " & OneAreaLoad.Name & "..." & Trim(Str(tot))
                        sForm.lstActivity.Refresh()
                    End If
                    If tot Mod 25 = 0 Then Application.DoEvents()
                    Dim wasErased As Boolean = False
                    Dim wasInvalid As Boolean = False
                    Dim LoadIndices As List(Of Integer) = UpdateOneRevitAreaLoad(AutodeskModel, OneAreaLoad, wasErased, wasInvalid, True)
                    If wasInvalid Then
                        IDSet.Add(OneAreaLoad.Id)
                    ElseIf LoadIndices IsNot Nothing Then
                        If wasErased Then
                            For Each ii As Integer In LoadIndices
                                ' A later area load that matches the same index overwrites the
                                ' earlier entry, so each index keeps only the last element id
                                ' assigned to it.
                                areaLoadsToReplace.Item(ii) = OneAreaLoad.Id
                            Next
                        Else
                            ErasedLoads.UnionWith(LoadIndices)
                        End If
                    End If
                    NumAreaLoadsProcessed = NumAreaLoadsProcessed + 1
                    If NumAreaLoadsProcessed <= AutodeskModel.NumberRevitAreaLoads Then
                        sForm.lstActivity.Items(13) = "  Total Area Loads Updated..." & "(" & Trim(Str(NumAreaLoadsProcessed)) & "/" & Trim(Str(AutodeskModel.NumberRevitAreaLoads)) & ")"
                        sForm.lstActivity.Refresh()
                    End If
                Catch ex As Exception
                    AddWarning(ex.Message, OneAreaLoad.Id.IntegerValue, "update area load")
                End Try
            End If
        Next
        Return ErasedLoads
    End Function

    'this function returns the index number of the loads in the autodesk model
    Private Function UpdateOneRevitPointLoad(ByVal AutodeskModel As modVer3.S_AutoDeskModel, ByVal aPointLoad As PointLoad,
                                             ByRef eraseIt As Boolean,
                                             ByVal logIt As Boolean) As Integer
        'this routine assumes we are importing geometry from Autodesk model.

        Dim comment As String = ""
        ' The load's comment text is passed with its id and UniqueId to the model lookups as an
        ' extra matching key. It stays empty when the parameter is missing.
        Dim param As Parameter = aPointLoad.Parameter(BuiltInParameter.LOAD_COMMENTS)
        If param IsNot Nothing Then comment = param.AsString

        '   get one point load from the ZenleLix model - if no ZenleLix load is found, delete the revit one.
        '   if a ZenleLix load is found, first try to modify the revit load, and if this fails
        '   just delete the revit load & make a new one in ZenleLix
        Dim PLoadIndex As Integer = AutodeskModel.GetRevitPointLoadIndex(aPointLoad.Id.IntegerValue, aPointLoad.UniqueId, comment)

        If ImportGeometry Then
            ' With ImportGeometry on, a load the model marks as erased is flagged and 0 is
            ' returned before the index is checked, so it never reaches the update code.
            If AutodeskModel.wasPointLoadErased(PLoadIndex, aPointLoad.UniqueId, comment) Then
                eraseIt = True
                Return 0
            End If
        End If

        'if no load was found, then delete it from the revit Model 
        If PLoadIndex = 0 Then
            ' Index 0 means no model entry matched. Deletion is requested only when importing
            ' geometry; otherwise the Revit load is left as it is.
            If ImportGeometry Then eraseIt = True
            Return 0
        End If
        ' delete it from the revit Model if all the forces are zero
        If PointLoadIsZeroMagnitude(AutodeskModel.RevitPointLoads(PLoadIndex)) Then
            ' All-zero model values flag the load for deletion, but the index is still returned to
            ' the caller.
            eraseIt = True
            Return PLoadIndex
        End If

        With AutodeskModel.RevitPointLoads(PLoadIndex)
            Dim sFX As Boolean, sFY As Boolean, sFZ As Boolean, sMx As Boolean, sMy As Boolean, sMz As Boolean
            Try
                'then update the loads 
                If ImportDesigns Then 'the forces are under the design menu.
                    ' The case is looked up by name; an invalid id leaves the load's current case
                    ' in place.
                    Dim LoadCaseId As ElementId = FindLoadCaseIdFromName(.LoadCaseName)
                    ' Each call is given a 0.01 tolerance and sets its ByRef flag to report a
                    ' change. The six flags feed one combined magnitude log entry instead of one
                    ' entry per component.
                    RevitDBUtils.SetDoubleParameter(aPointLoad, BuiltInParameter.LOAD_FORCE_FX, .Fx, 0.01, sFX)
                    RevitDBUtils.SetDoubleParameter(aPointLoad, BuiltInParameter.LOAD_FORCE_FY, .Fy, 0.01, sFY)
                    RevitDBUtils.SetDoubleParameter(aPointLoad, BuiltInParameter.LOAD_FORCE_FZ, .Fz, 0.01, sFZ)
                    RevitDBUtils.SetDoubleParameter(aPointLoad, BuiltInParameter.LOAD_MOMENT_MX, .MomentX, 0.01, sMx)
                    RevitDBUtils.SetDoubleParameter(aPointLoad, BuiltInParameter.LOAD_MOMENT_MY, .MomentY, 0.01, sMy)
                    RevitDBUtils.SetDoubleParameter(aPointLoad, BuiltInParameter.LOAD_MOMENT_MZ, .MomentZ, 0.01, sMz)
                    'change the load case in which the load applies
                    If LoadCaseId <> ElementId.InvalidElementId AndAlso aPointLoad.LoadCaseId <> LoadCaseId Then
                        aPointLoad.LoadCaseId = LoadCaseId
                        Dim loadCase As LoadCase = TryCast(pApplication.ActiveUIDocument.Document.GetElement(LoadCaseId), LoadCase)
                        If loadCase IsNot Nothing Then
                            LogChange("Changed Point Load load case", aPointLoad.Id, "to " & loadCase.Name)
                        End If
                    End If
                    'Report the changes
                    If sFX Or sFY Or sFZ Or sMx Or sMy Or sMz Then
                        LogChange("Changed Point Load magnitude", aPointLoad.Id, "")
                    End If
                End If
                'now do moving the load
                If ImportGeometry Then
                    Dim LocPointLoad As XYZ = aPointLoad.Point
                    Dim pointInZenleLixSpace As New XYZ(.X, .Y, .Z)

                    ' Moves happen only for file version 5 and later, and only when SameDBXYZs
                    ' finds the points differ beyond 0.01. Example: a Revit point at (10,0,0) and
                    ' a model point at (10,0,3) give the translation (0,0,3).
                    If EXRFileVersionNumber >= 5 AndAlso Not CydeRenGeom.SameDBXYZs(LocPointLoad, pointInZenleLixSpace, 0.01) Then
                        ' The load is unpinned first so it can move; if it is still pinned after
                        ' that, a warning is logged instead of a move.
                        If aPointLoad.Pinned Then aPointLoad.Pinned = False
                        If Not aPointLoad.Pinned Then
                            Dim translationVect As New XYZ(pointInZenleLixSpace.X - LocPointLoad.X, pointInZenleLixSpace.Y - LocPointLoad.Y, pointInZenleLixSpace.Z - LocPointLoad.Z)
                            aPointLoad.Location.Move(translationVect)
                            LogMove("Point Load", aPointLoad.Id, pointInZenleLixSpace - LocPointLoad)
                        Else
                            AddWarning("its being pinned", aPointLoad.Id.IntegerValue, "move point load")
                        End If
                    End If
                End If
            Catch ex As Exception
                AddWarning(ex.Message, aPointLoad.Id.IntegerValue, "update point load")
            End Try
            ' The index is returned even when an exception was caught above, so a partly updated
            ' load still counts as matched.
            Return PLoadIndex
        End With
    End Function

    Private Function PointLoadIsZeroMagnitude(ByVal aZENLELIXPointLoad As modVer3.rvtPointLoads) As Boolean
        ' Uses exact equality with no tolerance, so a component of 1E-12 counts as nonzero and the
        ' load is kept.
        Return aZENLELIXPointLoad.Fx = 0 AndAlso aZENLELIXPointLoad.Fy = 0 AndAlso aZENLELIXPointLoad.Fz = 0 AndAlso
               aZENLELIXPointLoad.MomentX = 0 AndAlso aZENLELIXPointLoad.MomentX = 0 AndAlso aZENLELIXPointLoad.MomentY = 0 AndAlso aZENLELIXPointLoad.MomentZ = 0
    End Function

    Private Function LineLoadIsZeroMagnitude(ByVal aZENLELIXLineLoad As modVer3.rvtLineLoads) As Boolean
        ' True only when all twelve start and end force and moment components are exactly zero.
        Dim iszero As Boolean = aZENLELIXLineLoad.StartForceX = 0 AndAlso aZENLELIXLineLoad.StartForceY = 0 AndAlso aZENLELIXLineLoad.StartForceZ = 0 AndAlso
                                aZENLELIXLineLoad.EndForceX = 0 AndAlso aZENLELIXLineLoad.EndForceY = 0 AndAlso aZENLELIXLineLoad.EndForceZ = 0 AndAlso
                                aZENLELIXLineLoad.StartMomentX = 0 AndAlso aZENLELIXLineLoad.StartMomentY = 0 AndAlso aZENLELIXLineLoad.StartMomentZ = 0 AndAlso
                                aZENLELIXLineLoad.EndMomentX = 0 AndAlso aZENLELIXLineLoad.EndMomentY = 0 AndAlso aZENLELIXLineLoad.EndMomentZ = 0
        Return iszero
    End Function

    Private Function UpdateOneRevitLineLoad(ByVal AutodeskModel As modVer3.S_AutoDeskModel, ByRef aLineLoad As LineLoad,
                                            ByRef eraseIt As Boolean, ByVal logIt As Boolean) As List(Of Integer)
        'this routine assumes we are importing geometry from Autodesk model.

        Dim comment As String = ""
        Dim param As Parameter = aLineLoad.Parameter(BuiltInParameter.LOAD_COMMENTS)
        If param IsNot Nothing Then comment = param.AsString

        ' In design mode, the load is checked before any model lookup. Each of the six components
        ' must either be absent from the Revit load (both ends within the tolerance) or be
        ' reported erased by the model for this UniqueId and comment.
        If (ImportDesigns) Then
            ' Fixed threshold below which an end value of the Revit load counts as absent.
            Dim tolerance As Double = 6.852177964766101E-07
            Dim hasXforce As Boolean = (Math.Abs(aLineLoad.ForceVector1.X) > tolerance Or Math.Abs(aLineLoad.ForceVector2.X) > tolerance)
            Dim hasYforce As Boolean = (Math.Abs(aLineLoad.ForceVector1.Y) > tolerance Or Math.Abs(aLineLoad.ForceVector2.Y) > tolerance)
            Dim hasZforce As Boolean = (Math.Abs(aLineLoad.ForceVector1.Z) > tolerance Or Math.Abs(aLineLoad.ForceVector2.Z) > tolerance)
            Dim XforceIsConstant As Boolean = (Math.Abs(aLineLoad.ForceVector1.X - aLineLoad.ForceVector2.X) < tolerance)
            Dim YforceIsConstant As Boolean = (Math.Abs(aLineLoad.ForceVector1.Y - aLineLoad.ForceVector2.Y) < tolerance)
            Dim ZforceIsConstant As Boolean = (Math.Abs(aLineLoad.ForceVector1.Z - aLineLoad.ForceVector2.Z) < tolerance)
            Dim hasXmoment As Boolean = (Math.Abs(aLineLoad.MomentVector1.X) > tolerance Or Math.Abs(aLineLoad.MomentVector2.X) > tolerance)
            Dim hasYmoment As Boolean = (Math.Abs(aLineLoad.MomentVector1.Y) > tolerance Or Math.Abs(aLineLoad.MomentVector2.Y) > tolerance)
            Dim hasZmoment As Boolean = (Math.Abs(aLineLoad.MomentVector1.Z) > tolerance Or Math.Abs(aLineLoad.MomentVector2.Z) > tolerance)
            Dim XmomentIsConstant As Boolean = (Math.Abs(aLineLoad.MomentVector1.X - aLineLoad.MomentVector2.X) < tolerance)
            Dim YmomentIsConstant As Boolean = (Math.Abs(aLineLoad.MomentVector1.Y - aLineLoad.MomentVector2.Y) < tolerance)
            Dim ZmomentIsConstant As Boolean = (Math.Abs(aLineLoad.MomentVector1.Z - aLineLoad.MomentVector2.Z) < tolerance)
            Dim isConstant As Boolean = ((XforceIsConstant AndAlso YforceIsConstant AndAlso ZforceIsConstant) _
                                       AndAlso (XmomentIsConstant AndAlso YmomentIsConstant AndAlso ZmomentIsConstant))

            ' Or, unlike OrElse, evaluates both sides, so the model's erase check runs for every
            ' component even when that component is absent.
            Dim xForceIsErased As Boolean = (Not hasXforce) Or AutodeskModel.wasLineLoadXErased(aLineLoad.UniqueId, comment)
            Dim yForceIsErased As Boolean = (Not hasYforce) Or AutodeskModel.wasLineLoadYErased(aLineLoad.UniqueId, comment)
            Dim zForceIsErased As Boolean = (Not hasZforce) Or AutodeskModel.wasLineLoadZErased(aLineLoad.UniqueId, comment)
            Dim xMomentIsErased As Boolean = (Not hasXmoment) Or AutodeskModel.wasLineLoadMXErased(aLineLoad.UniqueId, comment)
            Dim yMomentIsErased As Boolean = (Not hasYmoment) Or AutodeskModel.wasLineLoadMYErased(aLineLoad.UniqueId, comment)
            Dim zMomentIsErased As Boolean = (Not hasZmoment) Or AutodeskModel.wasLineLoadMZErased(aLineLoad.UniqueId, comment)
            ' The If yields False as soon as any of the first five components survives; otherwise
            ' it yields zMomentIsErased. So eraseIt is True only when all six are erased. Example:
            ' a load with only a Z force that the model reports erased gives True.
            eraseIt = If(Not xForceIsErased OrElse Not yForceIsErased OrElse Not zForceIsErased _
                       OrElse Not xMomentIsErased OrElse Not yMomentIsErased, False, zMomentIsErased)
            If eraseIt Then Return Nothing
        End If

        '   get one line load from the ZenleLix model - if no ZenleLix load is found, delete the revit one.
        '   if a ZenleLix load is found, first try to modify the revit load, and if this fails
        '   just delete the revit load & make a new one in ZenleLix
        '    LoadIndices are 1 based
        Dim LoadIndices As List(Of Integer) = AutodeskModel.GetRevitLineLoadIndices(aLineLoad.Id.IntegerValue, aLineLoad.UniqueId, comment)
        ' No matched entries means no model counterpart; deletion is requested only when importing
        ' geometry.
        If LoadIndices Is Nothing Then
            If ImportGeometry Then eraseIt = True
            Return Nothing
        End If

        If EXRFileVersionNumber = 3 OrElse EXRFileVersionNumber = 4 Then
            'for versions 3 & 4 (ETABS 9), we must check if its erased this way - actually, could do this for all models
            eraseIt = ImportGeometry And AutodeskModel.wasEtabs9LineLoadErased(LoadIndices.First)
            If eraseIt Then Return Nothing
        End If

        'add up the forces & moments from the multiple loads
        Dim fsumxi As Double = 0.0, fsumxj As Double = 0.0, fsumyi As Double = 0.0
        ' Sums are kept separately for the start (i) and end (j) of the line across all matched
        ' entries. Example: two entries with StartForceZ -2 and -3 give fsumzi = -5.
        Dim fsumyj As Double = 0.0, fsumzi As Double = 0.0, fsumzj As Double = 0.0
        Dim msumxi As Double = 0.0, msumxj As Double = 0.0, msumyi As Double = 0.0
        Dim msumyj As Double = 0.0, msumzi As Double = 0.0, msumzj As Double = 0.0
        Dim CaseId As ElementId = ElementId.InvalidElementId
        Dim rl As New XYZ, rlj As New XYZ

        For Each ii As Integer In LoadIndices
            With AutodeskModel.RevitLineLoads(ii)
                ' The load case comes from the first entry whose case name resolves; once found,
                ' later entries' names are ignored.
                If CaseId = ElementId.InvalidElementId Then
                    CaseId = FindLoadCaseIdFromName(.LoadCaseName)
                End If
                fsumxi += .StartForceX : fsumxj += .EndForceX
                fsumyi += .StartForceY : fsumyj += .EndForceY
                fsumzi += .StartForceZ : fsumzj += .EndForceZ
                msumxi += .StartMomentX : msumxj += .EndMomentX
                msumyi += .StartMomentY : msumyj += .EndMomentY
                msumzi += .StartMomentZ : msumzj += .EndMomentZ
                ' The endpoints are overwritten on every pass, so the target geometry is that of
                ' the last matched entry.
                rl = New XYZ(.StartX, .StartY, .StartZ)
                rlj = New XYZ(.EndX, .EndY, .EndZ)
            End With
        Next

        ' The test is on the summed values, so entries that cancel (for example +2 and -2) also
        ' flag the load for deletion. The indices are still returned.
        If fsumxi = 0 AndAlso fsumxj = 0 AndAlso
           fsumyi = 0 AndAlso fsumyj = 0 AndAlso
           fsumzi = 0 AndAlso fsumzj = 0 AndAlso
           msumxi = 0 AndAlso msumxj = 0 AndAlso
           msumyi = 0 AndAlso msumyj = 0 AndAlso
           msumzi = 0 AndAlso msumzj = 0 Then
            'All loads are zero - remove the revit load.
            eraseIt = True
            Return LoadIndices
        End If

        Try
            Dim iisLoc As Location = aLineLoad.Location
            Dim xyIsReversed As Boolean = False

            ' Only loads placed by a curve can be moved; And evaluates the TypeOf test even when
            ' ImportGeometry is off.
            If ImportGeometry And TypeOf iisLoc Is LocationCurve Then
                Dim movedTranslation As New XYZ(0.0, 0.0, 0.0)
                With TryCast(iisLoc, LocationCurve)
                    ' SameCurveLocation compares the curve with rl-rlj at tolerance 0 and reports
                    ' whether the direction is reversed, along with the translation used for
                    ' logging. On a mismatch the curve is replaced by a new bound line from rl to
                    ' rlj.
                    If Not CydeRenGeom.SameCurveLocation(AutodeskModel, .Curve, rl, rlj, 0, xyIsReversed, movedTranslation) Then
                        If aLineLoad.Pinned Then aLineLoad.Pinned = False
                        If Not aLineLoad.Pinned Then
                            Dim newLine As Line = Line.CreateBound(rl, rlj)
                            .Curve = newLine
                            LogMove("Line Load", aLineLoad.Id, movedTranslation)
                        Else
                            AddWarning("its being pinned", aLineLoad.Id.IntegerValue, "move line load")
                        End If
                    End If
                End With
            End If
            If ImportDesigns Then
                ' When xyIsReversed is set, start and end sums swap so values follow the Revit
                ' curve's direction. Example: fsumzi = -5 and fsumzj = -1 reversed give
                ' ForceVector1.Z = -1 and ForceVector2.Z = -5. Without a geometry import the flag
                ' stays False.
                Dim newForceVector1 As New XYZ(If(xyIsReversed, fsumxj, fsumxi), If(xyIsReversed, fsumyj, fsumyi), If(xyIsReversed, fsumzj, fsumzi))
                ' Each vector is written only when it differs from the current one, so unchanged
                ' loads are not modified or logged.
                Dim force1Changed As Boolean = Not newForceVector1.IsAlmostEqualTo(aLineLoad.ForceVector1)
                Dim newMomentVector1 As New XYZ(If(xyIsReversed, msumxj, msumxi), If(xyIsReversed, msumyj, msumyi), If(xyIsReversed, msumzj, msumzi))
                Dim moment1Changed As Boolean = Not newMomentVector1.IsAlmostEqualTo(aLineLoad.MomentVector1)
                Dim newForceVector2 As New XYZ(If(xyIsReversed, fsumxi, fsumxj), If(xyIsReversed, fsumyi, fsumyj), If(xyIsReversed, fsumzi, fsumzj))
                Dim force2Changed As Boolean = Not newForceVector2.IsAlmostEqualTo(aLineLoad.ForceVector2)
                Dim newMomentVector2 As New XYZ(If(xyIsReversed, msumxi, msumxj), If(xyIsReversed, msumyi, msumyj), If(xyIsReversed, msumzi, msumzj))
                Dim moment2Changed As Boolean = Not newMomentVector2.IsAlmostEqualTo(aLineLoad.MomentVector2)

                If force1Changed Then aLineLoad.ForceVector1 = newForceVector1
                If moment1Changed Then aLineLoad.MomentVector1 = newMomentVector1
                If force2Changed Then aLineLoad.ForceVector2 = newForceVector2
                If moment2Changed Then aLineLoad.MomentVector2 = newMomentVector2
                If force1Changed Or moment1Changed Or force2Changed Or moment2Changed Then LogChange("Changed Line Load  Magnitude", aLineLoad.Id, "")

                'change the load case in which the load applies
                If CaseId <> ElementId.InvalidElementId AndAlso aLineLoad.LoadCaseId <> CaseId Then
                    aLineLoad.LoadCaseId = CaseId
                    Dim loadCase As LoadCase = TryCast(pApplication.ActiveUIDocument.Document.GetElement(CaseId), LoadCase)
                    If loadCase IsNot Nothing Then
                        LogChange("Changed Line Load load case", aLineLoad.Id, "to " & loadCase.Name)
                    End If
                End If
            End If
        Catch ex As Exception
            AddWarning(ex.Message, aLineLoad.Id.IntegerValue, "update line load")
        End Try
        ' The indices are returned even after a caught exception, so the caller treats the load as
        ' matched.
        Return LoadIndices
    End Function

    Private Function AreaLoadIsZeroMagnitude(ByVal aZENLELIXAreaLoad As modVer3.rvtAreaLoads) As Boolean
        ' Exact-zero test on the three load components, with no tolerance.
        Return aZENLELIXAreaLoad.LoadX = 0 AndAlso aZENLELIXAreaLoad.LoadY = 0 AndAlso aZENLELIXAreaLoad.LoadZ = 0
    End Function

#End Region
End Module
