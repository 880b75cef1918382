' Brings an imported structural model into the active Revit document: levels first, then grids and
' frame members, plus an in-place rescaling of load values before the loads are created. For
' levels, the incoming list is reduced to a case-insensitive name-to-elevation map; existing Revit
' levels are matched by name and then by elevation, moved, renamed, and missing ones are created,
' with the module-level levelsDictionary kept in step. ImportAddZENLELIXGrid returns the new grid
' ids that MaximimizeNewGrids3DExtents takes. ImportAddZENLELIXLines returns a map from line index
' to element id that AdjustNewBraceReleases takes. Most per-item failures are caught and reported
' through AddWarning, so one bad item does not stop the rest; all input arrays are read from index
' 1.
Partial Module modImportNew

    Friend Sub UpdateLevelsToRevitApplication(ByVal NumberLevels As Integer, ByVal ZENLELIXLevels() As rvtLevels)

        XMLMainElementAdd("Update-Levels", "12", 0, Nothing, Nothing)

        Try

            Dim newElev(0) As Double, newNames(0) As String
            ' The case-insensitive comparer means incoming names differing only in case end up as
            ' one entry.
            Dim levelsMap As New SortedDictionary(Of String, Double)(StringComparer.OrdinalIgnoreCase)
            SortZENLELIXLevels(NumberLevels, ZENLELIXLevels, newElev, newNames, levelsMap)

            ' Must follow SortZENLELIXLevels, because it reads the levelsMap that call fills.
            SetSAPLevelCutoffs(NumberLevels, ZENLELIXLevels, levelsMap)

            ' Indexes the current Revit levels by name; levelsDictionary is module state keyed by
            ' elevation.
            Dim RevitNamedLevels As New SortedDictionary(Of String, Autodesk.Revit.DB.Level)(StringComparer.OrdinalIgnoreCase)
            For Each Rvtlevel In levelsDictionary.Values
                RevitNamedLevels(Rvtlevel.Name) = Rvtlevel
            Next Rvtlevel


            ' Collects the matched Revit levels, keyed by elevation under cLevelElevCompare, so
            ' two levels that comparer treats as equal share one entry.
            Dim newLevelsElevationDictionary As New SortedDictionary(Of Double, Autodesk.Revit.DB.Level)(New CydeRenGeom.cLevelElevCompare())
            Dim newToOldLevelNames As New SortedDictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            Dim oldToNewLevelNames As New SortedDictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

            ' Each incoming level is matched by name first and by elevation only if no Revit level
            ' has that name. Example: incoming "L3"@30 with Revit levels "L3"@28 and "Roof"@30
            ' matches "L3", which is later moved to 30.
            For Each kvp As KeyValuePair(Of String, Double) In levelsMap
                Dim levelName As String = kvp.Key
                Dim levelElev As Double = kvp.Value
                If Not String.IsNullOrEmpty(levelName) Then
                    If RevitNamedLevels.ContainsKey(levelName) Then
                        Dim revitElev As Double = RevitNamedLevels(levelName).ProjectElevation
                        newLevelsElevationDictionary(revitElev) = RevitNamedLevels(levelName)
                        newToOldLevelNames(levelName) = RevitNamedLevels(levelName).Name
                        ' Keyed by the incoming name, which equals the Revit name ignoring case,
                        ' so the later lookups by rvtLevel.Name still find it.
                        oldToNewLevelNames(levelName) = levelName
                    ElseIf levelsDictionary.ContainsKey(levelElev) Then
                        Dim rvtLevel As Autodesk.Revit.DB.Level = levelsDictionary(levelElev)
                        newLevelsElevationDictionary(levelElev) = rvtLevel
                        newToOldLevelNames(levelName) = rvtLevel.Name
                        ' An elevation match maps the existing Revit name to the incoming name, so
                        ' the rename pass gives that level the incoming name.
                        oldToNewLevelNames(rvtLevel.Name) = levelName
                    End If
                End If
            Next kvp

            ' The move pass runs before the rename pass because oldToNewLevelNames is keyed by the
            ' names the Revit levels have now.
            For Each rvtLevel In newLevelsElevationDictionary.Values
                Dim rvtName As String = rvtLevel.Name
                Try
                    Dim theName As String = oldToNewLevelNames(rvtName)
                    Dim proposedElev As Double = levelsMap(theName)
                    Dim currentElev As Double = rvtLevel.ProjectElevation
                    ' Levels within the comparer's merge tolerance of their target stay where they
                    ' are.
                    If Math.Abs(currentElev - proposedElev) > CydeRenGeom.cLevelElevCompare.mergeTolerance Then
                        ' If another level already sits at the target, the two swap elevations and
                        ' dictionary entries. Example: A at 10 wants 20 while B is at 20, so A
                        ' ends at 20 and B at 10.
                        If levelsDictionary.ContainsKey(proposedElev) Then
                            Dim rvtLevel2 As Autodesk.Revit.DB.Level = levelsDictionary(proposedElev)
                            SetLevelProjectElevation(rvtLevel2, currentElev)
                            SetLevelProjectElevation(rvtLevel, proposedElev)
                            levelsDictionary(currentElev) = rvtLevel2
                            levelsDictionary(proposedElev) = rvtLevel
                        Else
                            SetLevelProjectElevation(rvtLevel, proposedElev)
                            levelsDictionary(proposedElev) = rvtLevel
                            If levelsDictionary.ContainsKey(currentElev) Then
                                levelsDictionary.Remove(currentElev)
                            End If
                        End If
                    End If
                Catch ex As Exception
                    ' A missing key in oldToNewLevelNames or levelsMap also ends up here, so that
                    ' level stays where it was.
                    AddWarning("", rvtLevel.Id.IntegerValue, "Unable to move Revit level '" & rvtName & "'")
                End Try
            Next rvtLevel


            For Each rvtLevel In newLevelsElevationDictionary.Values
                Dim rvtName As String = rvtLevel.Name
                Try
                    Dim newName As String = oldToNewLevelNames(rvtName)
                    ' The name "Base" is never assigned by this pass, whatever the match.
                    If String.Compare(newName, "Base", True) = 0 Then
                        '' skip
                    Else
                        ' Renaming is skipped when the names differ only in case.
                        If String.Compare(rvtName, newName, True) <> 0 Then
                            rvtLevel.Name = newName
                        End If
                    End If
                Catch ex As Exception
                    AddWarning(ex.Message, rvtLevel.Id.IntegerValue, "rename Revit level '" & rvtName & "'")
                End Try

            Next rvtLevel

            ' Only names that matched no Revit level are created, and "Top" is never created.
            For Each kvp As KeyValuePair(Of String, Double) In levelsMap
                Dim levelName As String = kvp.Key
                Dim levelElev As Double = kvp.Value
                If (Not newToOldLevelNames.ContainsKey(levelName)) AndAlso
                                (String.Compare(levelName, "Top", True) <> 0) Then
                    Try
                        Dim levelNew As Autodesk.Revit.DB.Level = Autodesk.Revit.DB.Level.Create(pApplication.ActiveUIDocument.Document, levelElev)
                        levelNew.Name = levelName
                        ' Registers the new level at its elevation so levelsDictionary matches the
                        ' document until GetProjectLevels runs.
                        levelsDictionary(levelElev) = levelNew
                    Catch ex As Exception
                        AddWarning(ex.Message, 0, "create new level '" & levelName & "'")
                    End Try
                End If
            Next kvp
            ' Runs after every move, rename and creation above has been applied.
            GetProjectLevels()

        Catch ex As Exception
            AddWarning(ex.Message, 0, "update levels")
        End Try

    End Sub

    Private Function SortZENLELIXLevels(ByVal NumberLevels As Integer, ByVal ZENLELIXLevels() As rvtLevels, _
                               ByRef newElev() As Double, ByRef newNames() As String, _
                               ByRef levelsMap As SortedDictionary(Of String, Double)) As Integer
        Dim numNewLevels As Integer = 0
        Dim elevMap As New SortedSet(Of Double)(New CydeRenGeom.cLevelElevCompare())
        ' Both passes run from the highest index down to 1, so among duplicates the highest index
        ' wins. Index 0 of the arrays is not used. Entries with ID 9999 are left out here and read
        ' by SetSAPLevelCutoffs; so is the entry SetRevitLevels adds for the document title.
        Dim nm As Integer = NumberLevels
        ' The first pass counts only distinct elevations, to size the arrays.
        For i As Integer = nm To 1 Step -1
            If (ZENLELIXLevels(i).ID = 9999) Or String.IsNullOrEmpty(ZENLELIXLevels(i).Name) Or ZENLELIXLevels(i).GUIDS.RevitGUID = "2019.0" Then
                '' omit
            ElseIf elevMap.Contains(ZENLELIXLevels(i).Elevation) Then
                '' omit
            Else
                elevMap.Add(ZENLELIXLevels(i).Elevation)
                numNewLevels += 1
            End If
        Next i
        ' ReDim gives upper bound numNewLevels, so slots 1..numNewLevels exist. The second pass
        ' filters at least as much as the first, so numLevels never passes that bound.
        ReDim newElev(numNewLevels)
        ReDim newNames(numNewLevels)
        Dim numLevels As Integer = 0
        elevMap.Clear()
        ' Cleared and reused so the second pass judges elevations afresh, alongside the new name
        ' set.
        Dim nameSet As New SortedSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For i As Integer = nm To 1 Step -1
            If ZENLELIXLevels(i).ID = 9999 Or ZENLELIXLevels(i).GUIDS.RevitGUID = "2019.0" Then
                '' omit
            ElseIf String.IsNullOrEmpty(ZENLELIXLevels(i).Name) Then
                '' omit
            ElseIf nameSet.Contains(ZENLELIXLevels(i).Name) Then
                '' omit
            Else
                ' The name is marked as taken before the elevation check, so a name whose
                ' elevation is already used is dropped entirely rather than tried again.
                nameSet.Add(ZENLELIXLevels(i).Name)
                If elevMap.Contains(ZENLELIXLevels(i).Elevation) Then
                    '' omit
                Else
                    elevMap.Add(ZENLELIXLevels(i).Elevation)
                    Try
                        numLevels += 1
                        newElev(numLevels) = ZENLELIXLevels(i).Elevation
                        newNames(numLevels) = ZENLELIXLevels(i).Name
                        levelsMap(ZENLELIXLevels(i).Name) = ZENLELIXLevels(i).Elevation
                    Catch ex As Exception
                    End Try
                End If
            End If
        Next i
        ' The return value is the first-pass count, which can exceed the number of entries
        ' actually written when names repeat.
        Return numNewLevels
    End Function

    ''' <summary>
    ''' For each ID-9999 entry whose name is also a kept level, maps that entry's elevation to the
    ''' kept level's elevation in the shared cutoff map. Entries are read from the top index down,
    ''' so among entries with equal elevation the lowest index writes last.
    ''' </summary>
    Private Sub SetSAPLevelCutoffs(ByVal NumberLevels As Integer, _
                                      ByVal ZENLELIXLevels() As rvtLevels, _
                                      ByVal levelsMap As SortedDictionary(Of String, Double))

        For i As Integer = NumberLevels To 1 Step -1
            Try
                ' A null name makes ContainsKey on the SortedDictionary throw. The empty Catch
                ' skips that entry only.
                If (ZENLELIXLevels(i).ID = 9999) AndAlso (levelsMap.ContainsKey(ZENLELIXLevels(i).Name)) Then
                    Dim sap2000Elevation As Double = ZENLELIXLevels(i).Elevation
                    Dim etabsElevation As Double = levelsMap(ZENLELIXLevels(i).Name)
                    SAP2000levelCutoffs(sap2000Elevation) = etabsElevation
                End If
            Catch ex As Exception
            End Try
        Next i

    End Sub

    ''' <summary>
    ''' Holds two names, apparently a from/to pair, that PairStringsCompare orders.
    ''' </summary>
    Friend Structure PairStrings
        Public fName As String
        Public tName As String
        Friend Sub New(ByVal fn As String, ByVal tn As String)
            fName = fn
            tName = tn
        End Sub
    End Structure
    ''' <summary>
    ''' Orders pairs case-insensitively by fName, then by tName. Example: ("A","z") against
    ''' ("a","B") ties on fName and sorts after on tName.
    ''' </summary>
    Public Class PairStringsCompare
        Inherits Comparer(Of PairStrings)
        Public Overrides Function Compare(ByVal ps1 As PairStrings, _
                                          ByVal ps2 As PairStrings) As Integer

            Dim cprFN As Integer = String.Compare(ps1.fName, ps2.fName, True)
            If cprFN <> 0 Then
                Return cprFN
            End If

            Dim cprTN As Integer = String.Compare(ps1.tName, ps2.tName, True)
            Return cprTN

        End Function
    End Class
    Friend Structure PairDoubles
        Public First As Double
        Public Second As Double
    End Structure

    ''' <summary>
    ''' Creates one Revit grid per incoming grid and returns the ids of those that were created and
    ''' named. Skipped or failed grids get a warning, or are silently dropped when zero-length, and
    ''' do not stop the loop.
    ''' </summary>
    Friend Function ImportAddZENLELIXGrid(ByVal NumberGrids As Integer, ByVal ZENLELIXGrids() As rvtGrids, _
                                     ByVal ZENLELIXArcs() As rvtArcs) As List(Of Autodesk.Revit.DB.ElementId)

        Dim revitGridIds As New List(Of Autodesk.Revit.DB.ElementId)
        Dim m2 As Autodesk.Revit.DB.Grid = Nothing
        Dim rvtLine3 As Autodesk.Revit.DB.Line = Nothing
        Dim rvtArc3 As Autodesk.Revit.DB.Arc = Nothing
        Dim lSuccess As Boolean

        XMLMainElementAdd("Add-New-Grid", "6", 0, Nothing, Nothing)

        For i As Integer = 1 To NumberGrids
            Try
                StatusForm.lbl.Text = "Adding Grid...(" & Trim(Str(i)) & "/" & Trim(Str(NumberGrids)) & ")"
                StatusForm.Refresh()

                Dim startPoint As New Autodesk.Revit.DB.XYZ(ZENLELIXGrids(i).StartPointX, ZENLELIXGrids(i).StartPointY, ZENLELIXGrids(i).StartPointZ)
                Dim endPoint As New Autodesk.Revit.DB.XYZ(ZENLELIXGrids(i).EndPointX, ZENLELIXGrids(i).EndPointY, ZENLELIXGrids(i).EndPointZ)
                ' A grid whose ends coincide has no length and would give no usable curve, so it
                ' is skipped without a warning.
                If startPoint.IsAlmostEqualTo(endPoint) Then
                    Continue For  ''go on to next grid
                End If

                ' A positive arcNo indexes ZENLELIXArcs and makes an arc grid. In that case the
                ' start and end points only serve the zero-length check.
                If ZENLELIXGrids(i).arcNo > 0 Then
                    ' arcNo must be a valid index into ZENLELIXArcs. An out-of-range index throws
                    ' and is reported by the Catch below.
                    rvtArc3 = CreateRevitArc(ZENLELIXArcs(ZENLELIXGrids(i).arcNo), lSuccess)
                    If rvtArc3 Is Nothing Then
                        AddWarning("", 0, " Unable to create grid line'" & ZENLELIXGrids(i).Name & "'")
                        Continue For  ''go on to next grid
                    End If
                    m2 = Autodesk.Revit.DB.Grid.Create(pApplication.ActiveUIDocument.Document, rvtArc3)
                    If m2 Is Nothing Then
                        AddWarning("", 0, " Unable to create grid line'" & ZENLELIXGrids(i).Name & "'")
                        Continue For  ''go on to next grid
                    End If
                Else
                    rvtLine3 = Autodesk.Revit.DB.Line.CreateBound(startPoint, endPoint)
                    If rvtLine3 Is Nothing Then
                        AddWarning("", 0, " Unable to create grid line'" & ZENLELIXGrids(i).Name & "'")
                        Continue For  ''go on to next grid
                    End If
                    m2 = Autodesk.Revit.DB.Grid.Create(pApplication.ActiveUIDocument.Document, rvtLine3)
                    If m2 Is Nothing Then
                        AddWarning("", 0, " Unable to create grid line'" & ZENLELIXGrids(i).Name & "'")
                        Continue For  ''go on to next grid

                    End If
                    Dim axisLine As Autodesk.Revit.DB.Line = Autodesk.Revit.DB.Line.CreateUnbound(startPoint, Autodesk.Revit.DB.XYZ.BasisZ)
                    If Not m2.Location.Rotate(axisLine, 0.0) Then
                        AddWarning("", m2.Id.IntegerValue, "Unable to rotate grid line'" & ZENLELIXGrids(i).Name & "'")
                    End If
                End If

                ' Leading and trailing spaces are removed from the grid name. If naming throws,
                ' the grid remains in the document but its id is not returned.
                m2.Name = Trim(ZENLELIXGrids(i).Name)
                If Not String.IsNullOrEmpty(ZENLELIXGrids(i).GUIDS.ETABSGUID) Then
                    Call RevitDBUtils.AssignETABSGUID(m2, ZENLELIXGrids(i).GUIDS.ETABSGUID, True, Nothing)
                End If
                ' Only ids reaching this line are passed on to MaximimizeNewGrids3DExtents.
                revitGridIds.Add(m2.Id)
            Catch ex As Exception
                AddWarning(ex.Message, 0, " create grid line'" & ZENLELIXGrids(i).Name & "'")
            End Try
        Next i
        Return revitGridIds
    End Function

    ''' <summary>
    ''' Ids that no longer resolve to a Grid are skipped.
    ''' </summary>
    Friend Sub MaximimizeNewGrids3DExtents(ByVal newGridIds As List(Of Autodesk.Revit.DB.ElementId))
        Dim rvtDoc As Autodesk.Revit.DB.Document = pApplication.ActiveUIDocument.Document
        For Each gridId As Autodesk.Revit.DB.ElementId In newGridIds
            Dim grid As Autodesk.Revit.DB.Grid = TryCast(rvtDoc.GetElement(gridId), Autodesk.Revit.DB.Grid)
            If grid IsNot Nothing Then
                grid.Maximize3DExtents()
            End If
        Next gridId
    End Sub
    ''' <summary>
    ''' Creates one Revit element per column stack, beam or brace and returns the line index to
    ''' element id map that AdjustNewBraceReleases takes. Line types other than 1, 2 and 3 are
    ''' ignored.
    ''' </summary>
    Friend Function ImportAddZENLELIXLines(ByVal AutodeskModel As S_AutoDeskModel) As SortedDictionary(Of Integer, Autodesk.Revit.DB.ElementId)
        XMLMainElementAdd("Add-New-Frame", "7", 0, Nothing, Nothing)
        Dim ZENLELIXLineToRevitLine As New SortedDictionary(Of Integer, Autodesk.Revit.DB.ElementId)
        Dim bracesToSpecifyReleases As New List(Of Autodesk.Revit.DB.ElementId)
        For i As Integer = 1 To AutodeskModel.NumberRevitLines
            Try

                ' Throttles UI updates. For 60 lines, the label changes at 1, 5, 10, …, 60, and
                ' DoEvents runs at 1, 25, 50 and 60.
                If (i = 1) Or (i Mod 5 = 0) Or (i = AutodeskModel.NumberRevitLines) Then
                    StatusForm.lbl.Text = "Adding Frame Member...(" & Trim(Str(i)) & "/" & Trim(Str(AutodeskModel.NumberRevitLines)) & ")"
                    StatusForm.lbl.Refresh()
                End If
                If (i = 1) Or (i Mod 25 = 0) Or (i = AutodeskModel.NumberRevitLines) Then
                    System.Windows.Forms.Application.DoEvents()
                End If

                ' A line lying entirely within another line object is reported as omitted and
                ' creates nothing.
                Dim owningLineObject As String = IsLineObjectWithinOtherLineObject(i, AutodeskModel)
                If Not (String.IsNullOrEmpty(owningLineObject)) Then
                    AddOmittedMemberWarning(AutodeskModel.RevitLines(i).Name, " because it is entirely within line object " & owningLineObject)
                Else
                    Dim revitLineType As Integer = AutodeskModel.RevitLines(i).LineType
                    If revitLineType = 1 Then ''column
                        Dim startElevation As Double = 0.0, endElevation As Double = 0.0
                        ' GetPhysicalColumn supplies the segment indexes and the start and end
                        ' elevations that make up one column element. When it returns Nothing, no
                        ' entry is added for this index.
                        Dim columnSegments As List(Of Integer) = AutodeskModel.GetPhysicalColumn(i, startElevation, endElevation)
                        If columnSegments IsNot Nothing Then
                            Dim columnElementId As Autodesk.Revit.DB.ElementId = _
                                           AddOneZENLELIXFrameObject(AutodeskModel, columnSegments, startElevation, endElevation)
                            ZENLELIXLineToRevitLine(i) = columnElementId
                        End If

                    ElseIf (revitLineType = 2) Or (revitLineType = 3) Then ''beam or brace
                        ' Beams and braces are created from their single segment, with zero
                        ' elevations passed.
                        Dim segmentList As New List(Of Integer) From {i}
                        Dim beamElementId As Autodesk.Revit.DB.ElementId = AddOneZENLELIXFrameObject(AutodeskModel, segmentList, 0.0, 0.0)
                        ZENLELIXLineToRevitLine(i) = beamElementId
                        If (revitLineType = 3) Then
                            bracesToSpecifyReleases.Add(beamElementId)
                        End If
                    End If
                End If

            Catch ex As Exception
                AddWarning(ex.Message, 0, "add frames")
            End Try
        Next i
        Return ZENLELIXLineToRevitLine
    End Function
    ''' <summary>
    ''' Only entries whose line is type 3 and whose element is a FamilyInstance are processed, so
    ''' passing the full map from ImportAddZENLELIXLines is fine.
    ''' </summary>
    Friend Sub AdjustNewBraceReleases(ByVal AutodeskModel As S_AutoDeskModel, ByVal elementIds As SortedDictionary(Of Integer, Autodesk.Revit.DB.ElementId))
        For Each kvp As KeyValuePair(Of Integer, Autodesk.Revit.DB.ElementId) In elementIds
            Dim lineNo As Integer = kvp.Key
            Dim newBrace As Autodesk.Revit.DB.FamilyInstance = TryCast(pApplication.ActiveUIDocument.Document.GetElement(kvp.Value), Autodesk.Revit.DB.FamilyInstance)
            If newBrace IsNot Nothing AndAlso AutodeskModel.RevitLines(lineNo).LineType = 3 Then
                Dim analyticalModel As Autodesk.Revit.DB.Structure.AnalyticalModel = Nothing
                Try
                    ' A brace whose analytical model cannot be read is skipped rather than failing
                    ' the loop.
                    analyticalModel = newBrace.GetAnalyticalModel
                Catch
                    Continue For
                End Try

                If analyticalModel IsNot Nothing AndAlso analyticalModel.IsEnabled Then
                    Dim iEndReleased As Boolean = False
                    Dim iEndLoc As New Autodesk.Revit.DB.XYZ(0, 0, 0)
                    ' Releases and offsets are applied only when SameFrameModelLocation accepts
                    ' the analytical model for this line. The same line is passed as both ends'
                    ' source.
                    If SameFrameModelLocation(AutodeskModel, lineNo, lineNo, 0.0, 0.0, analyticalModel, iEndReleased, iEndLoc) Then
                        UpdateOneFrameEndReleases(AutodeskModel.RevitLines(lineNo), iEndReleased, newBrace, False)
                        UpdateOneFrameEndOffsets(AutodeskModel.RevitLines(lineNo), AutodeskModel.RevitLines(lineNo), iEndReleased, iEndReleased, newBrace)
                    End If
                End If
            End If
        Next kvp

    End Sub
    ''' <summary>
    ''' Scales every force, moment and area-load component in place through the ByRef arrays, so
    ''' each load set must go through here exactly once; a second call scales again.
    ''' </summary>
    Friend Sub AdjustLoadsBeforeCreationInRevit(ByVal NumberRevitPointLoads As Integer, ByRef RevitPointLoads() As rvtPointLoads, _
                                                ByVal NumberRevitLineLoads As Integer, ByRef RevitLineLoads() As rvtLineLoads, _
                                                ByVal NumberRevitAreaLoads As Integer, ByRef RevitAreaLoads() As rvtAreaLoads)

        ''
        '' point loads
        ''
        For i As Integer = 1 To NumberRevitPointLoads
            With RevitPointLoads(i)
                ' Each value is multiplied by 3.28084 × 4.44822162 × 1000 ≈ 14593.9, so an Fx of 2
                ' becomes about 29187.8.
                .Fx = (.Fx * 3.28084 * 4.44822162 * 1000)
                .Fy = (.Fy * 3.28084 * 4.44822162 * 1000)
                .Fz = (.Fz * 3.28084 * 4.44822162 * 1000)
                .MomentX = (.MomentX * 3.28084 * 4.44822162 * 1000)
                .MomentY = (.MomentY * 3.28084 * 4.44822162 * 1000)
                .MomentZ = (.MomentZ * 3.28084 * 4.44822162 * 1000)
            End With

        Next i
        ''
        '' line loads 
        ''
        For i As Integer = 1 To NumberRevitLineLoads
            ' Start and end components get the same factor as point loads.
            With RevitLineLoads(i)
                .StartForceX = (.StartForceX * 3.28084 * 4.44822162 * 1000)
                .StartForceY = (.StartForceY * 3.28084 * 4.44822162 * 1000)
                .StartForceZ = (.StartForceZ * 3.28084 * 4.44822162 * 1000)
                .StartMomentX = (.StartMomentX * 3.28084 * 4.44822162 * 1000)
                .StartMomentY = (.StartMomentY * 3.28084 * 4.44822162 * 1000)
                .StartMomentZ = (.StartMomentZ * 3.28084 * 4.44822162 * 1000)
                .EndForceX = (.EndForceX * 3.28084 * 4.44822162 * 1000)
                .EndForceY = (.EndForceY * 3.28084 * 4.44822162 * 1000)
                .EndForceZ = (.EndForceZ * 3.28084 * 4.44822162 * 1000)
                .EndMomentX = (.EndMomentX * 3.28084 * 4.44822162 * 1000)
                .EndMomentY = (.EndMomentY * 3.28084 * 4.44822162 * 1000)
                .EndMomentZ = (.EndMomentZ * 3.28084 * 4.44822162 * 1000)

            End With

        Next i
        ''
        '' area loads
        ''
        For i As Integer = 1 To NumberRevitAreaLoads
            ' Area-load components get the same factor as point loads.
            With RevitAreaLoads(i)
                .LoadX = (.LoadX * 3.28084 * 4.44822162 * 1000)
                .LoadY = (.LoadY * 3.28084 * 4.44822162 * 1000)
                .LoadZ = (.LoadZ * 3.28084 * 4.44822162 * 1000)
            End With
        Next i

    End Sub

End Module
