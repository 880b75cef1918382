' Maps an element given by its integer id, uniqueId string and etabsGuid string onto indices in
' the model's line, floor, wall, opening and load arrays, and answers whether that element was
' erased or meshed into several pieces. When VersionNo is 3 or 4, most lookups work from the
' integer id and the per-index ObjectNo arrays, where -1 is read as erased and a positive value as
' present. Otherwise they use the prepared dictionaries and deleted sets, trying the identifiers
' in a fixed precedence and skipping the GUID when its string does not parse. The wasXMeshed
' checks call the matching FindMeshed function and report meshing only when two or more indices
' come back; GetRevitFloorIndex and GetRevitWallIndex then swap the direct index for the first
' mesh piece. GetPhysicalColumn separately walks the height-sorted column stack at a plan point,
' merging touching steel members with matching material, section and orientation until it meets a
' splice or a property change.
Option Strict Off
Option Explicit On

Imports Autodesk.Revit.DB
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports System.Math
Imports System.Linq

Partial Module modVer3
    Partial Structure S_AutoDeskModel

        ''' <summary>
        ''' In the legacy layout (VersionNo 3 or 4) the index alone decides, and an entry counts as
        ''' erased only when index is positive and its LineObjectNo is -1. Otherwise, nothing is
        ''' reported erased while SelectedObjectOnly is set. If it is not set, the deleted-line sets
        ''' are checked by parsed GUID first, then uniqueId, then id, and a hit in any one of them
        ''' is enough.
        ''' </summary>
        Function wasLineErased(index As Integer, id As Integer, uniqueId As String, etabsGuid As String) As Boolean
            If VersionNo = 3 Or VersionNo = 4 Then
                Return index > 0 AndAlso LineObjectNo(index) = -1
            End If

            If SelectedObjectOnly Then
                Return False
            End If

            Dim etabsOrigGuid As Guid = Nothing
            If Not String.IsNullOrEmpty(etabsGuid) Then
                ' A malformed etabsGuid is swallowed and leaves the default Guid.Empty, so the
                ' check falls through to uniqueId and id instead of failing.
                Try
                    etabsOrigGuid = New Guid(etabsGuid)
                Catch ex As Exception
                End Try
            End If

            If etabsOrigGuid <> Guid.Empty AndAlso deletedLinesGuids.Contains(etabsOrigGuid) Then
                Return True
            ElseIf deletedLinesUniqueIds.Contains(uniqueId) Then
                Return True
            ElseIf deletedLinesIds.Contains(id) Then
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' A single mapped index counts as not meshed, and only two or more pieces from
        ''' FindMeshedLines make this True. An unsplit element and an element that cannot be found
        ''' both give False.
        ''' </summary>
        Function wasLineMeshed(id As Integer, uniqueId As String, etabsGuid As String, lt As Integer) As Boolean
            Dim meshedGuids = FindMeshedLines(id, uniqueId, etabsGuid, lt)
            Return meshedGuids IsNot Nothing AndAlso meshedGuids.Count > 1
        End Function

        ''' <summary>
        ''' lt selects which family of maps is searched: 1 the column maps, 2 the beam maps and 3
        ''' the brace maps; any other value falls through to Nothing. Within a family the parsed
        ''' GUID is tried before uniqueId and id, and the returned list holds GUID strings of the
        ''' mesh pieces, not array indices.
        ''' </summary>
        Function FindMeshedLineGuids(id As Integer, uniqueId As String, etabsGuid As String, lt As Integer) As List(Of String)

            ' only runs for ZENLELIX, not Tekla. list may contain only a single mesh guid.

            ' missing from list if element could not be meshed. (Not modeled in Revit.)

            If VersionNo = 3 Or VersionNo = 4 Then
                ' The legacy layout has no mesh maps here, so callers must handle Nothing;
                ' FindMeshedLines takes its own legacy path and does not reach this branch.
                Return Nothing
            End If

            Dim etabsOrigGuid As Guid = Nothing
            If Not String.IsNullOrEmpty(etabsGuid) Then
                Try
                    etabsOrigGuid = New Guid(etabsGuid)
                Catch ex As Exception
                    ' Unlike the erased checks, a malformed etabsGuid here ends the whole lookup
                    ' instead of falling back to uniqueId or id.
                    Return Nothing
                End Try
            End If

            Select Case lt
                Case 1
                    If etabsOrigGuid <> Guid.Empty And meshedColumnObjectGuids.ContainsKey(etabsOrigGuid) Then
                        Return meshedColumnObjectGuids(etabsOrigGuid)
                    ElseIf meshedColumnObjectUniqueIds.ContainsKey(uniqueId) Then
                        Return meshedColumnObjectUniqueIds(uniqueId)
                    ElseIf meshedColumnObjectIds.ContainsKey(id) Then
                        Return meshedColumnObjectIds(id)
                    End If
                Case 2
                    If etabsOrigGuid <> Guid.Empty And meshedBeamObjectGuids.ContainsKey(etabsOrigGuid) Then
                        Return meshedBeamObjectGuids(etabsOrigGuid)
                    ElseIf meshedBeamObjectUniqueIds.ContainsKey(uniqueId) Then
                        Return meshedBeamObjectUniqueIds(uniqueId)
                    ElseIf meshedBeamObjectIds.ContainsKey(id) Then
                        Return meshedBeamObjectIds(id)
                    End If
                Case 3
                    If etabsOrigGuid <> Guid.Empty And meshedBraceObjectGuids.ContainsKey(etabsOrigGuid) Then
                        Return meshedBraceObjectGuids(etabsOrigGuid)
                    ElseIf meshedBraceObjectUniqueIds.ContainsKey(uniqueId) Then
                        Return meshedBraceObjectUniqueIds(uniqueId)
                    ElseIf meshedBraceObjectIds.ContainsKey(id) Then
                        Return meshedBraceObjectIds(id)
                    End If
            End Select

            Return Nothing

        End Function

        ''' <summary>
        ''' Returns indices into RevitLines and never Nothing, so an empty list means no surviving
        ''' piece was located.
        ''' </summary>
        Function FindMeshedLines(id As Integer, uniqueId As String, etabsGuid As String, lt As Integer) As List(Of Integer)

            Dim list = New List(Of Integer)()

            ' only runs for ZENLELIX, not Tekla. list may end up empty if element could not be found in model.
            If VersionNo = 3 Or VersionNo = 4 Then
                ' Legacy scan over the 1-based arrays keeps every line whose ID equals id and
                ' whose LineObjectNo is positive. For example, id 42 on entries 3, 9 and 12 with
                ' LineObjectNo 5, -1 and 2 gives {3, 12}.
                For j = 1 To NumberRevitLines
                    If RevitLines(j).ID = id AndAlso LineObjectNo(j) > 0 Then
                        list.Add(j)
                    End If
                Next
            Else
                Dim meshedGuids = FindMeshedLineGuids(id, uniqueId, etabsGuid, lt)
                If meshedGuids IsNot Nothing Then
                    ' could still end up empty if element was fully assembled into other revit elements
                    For Each meshGuid In meshedGuids
                        ' Mesh pieces are stored as strings and parsed back to Guid so they can
                        ' key rvtLinesETABSGuidsToIndices; pieces with no entry there are skipped.
                        Dim etabsOrigGuid = New Guid(meshGuid)
                        If rvtLinesETABSGuidsToIndices.ContainsKey(etabsOrigGuid) Then
                            list.Add(rvtLinesETABSGuidsToIndices(etabsOrigGuid))
                        End If
                    Next
                End If
            End If

            Return list

        End Function

        ''' <summary>
        ''' Returns the indices, bottom to top, of the run of stacked members that forms one
        ''' physical column starting at i, or Nothing when i cannot start such a run.
        ''' bottomSpliceHeight can be set only when a member sits directly below i. topSpliceHeight
        ''' can be set by the checks on members above, including the member that ends the run.
        ''' </summary>
        Function GetPhysicalColumn(i As Integer, ByRef bottomSpliceHeight As Double, ByRef topSpliceHeight As Double) As List(Of Integer)

            ' Any member not classed as steel, including one whose MatNo lies outside the material
            ' table, forms its own physical column with no merging.
            If Not isSteelMember(i) Then
                ' concrete
                Return New List(Of Integer) From {i}
            End If

            ' meshing steel member - first find all members of combined physical column; stops at any pair of members that have a metadata conflict
            ' maintained in terms of ascending height
            ' basePoint is listed by using z1 value from the original stud, as the column could be cut off and not have the correct z1 value.
            Dim basePoint As XYZ = RevitLines(i).NodePoint1_2D

            ' columnStacks is keyed by the plan point and holds a SortedDictionary from base
            ' height to line index, so its Values come out in ascending height.
            If Not columnStacks.ContainsKey(basePoint) Then
                Return Nothing
            End If

            Dim columnStack As SortedDictionary(Of Double, Integer) = columnStacks(basePoint)

            Dim z1 = Min(RevitLines(i).z1, RevitLines(i).z2)
            ' i must be the entry registered at its own lower-end height; otherwise it is not the
            ' stack member for that slot and no run is built from it.
            If Not columnStack.ContainsKey(z1) OrElse columnStack(z1) <> i Then
                Return Nothing  ' can only start on bottom member
            End If

            Dim idx = i
            Dim stackIndices = New List(Of Integer)(columnStack.Values)

            ' A run may start at i when nothing touches it from below, when it is spliced at its
            ' base, or when the member below differs in material, section or orientation. A
            ' matching, unspliced member directly below means i continues that member's run
            ' instead.
            Dim belowIdx = ColumnIndexBefore(idx, stackIndices, z1)
            Dim pierCanStart = False
            If belowIdx = -1 Then
                pierCanStart = True
            ElseIf isColumnSplicedAtBase(idx, bottomSpliceHeight) Then
                pierCanStart = True
            Else
                pierCanStart = Not ConsistentColumnProperties(belowIdx, idx)
            End If

            If Not pierCanStart Then
                Return Nothing
            End If

            Dim z2 = Max(RevitLines(idx).z1, RevitLines(idx).z2)

            Dim aboveIdx = ColumnIndexAfter(idx, stackIndices, z2)
            ' Example: a stack {0.0 → 5, 3.0 → 8}, where member 5 spans 0 to 3 and member 8 spans
            ' 3 to 6, with the same section and orientation and no splice at 8. The loop adds 8
            ' and returns {5, 8}.
            Dim merged = New List(Of Integer) From {idx}

            ' The climb continues while the next member touches within 0.01 of the current top, is
            ' not spliced at its base and matches the current member. Both tests are evaluated
            ' with And, so topSpliceHeight is updated even when the properties already differ.
            While aboveIdx <> -1 AndAlso (Not isColumnSplicedAtBase(aboveIdx, topSpliceHeight) And ConsistentColumnProperties(idx, aboveIdx))
                idx = aboveIdx
                merged.Add(idx)
                z2 = Max(RevitLines(idx).z1, RevitLines(idx).z2)
                aboveIdx = ColumnIndexAfter(idx, stackIndices, z2)
            End While

            Return merged

        End Function

        ''' <summary>
        ''' Returns the stack entry just before index only if its top lies within 0.01 of z1. For
        ''' example, member 5 spanning 0 to 2.5 below member 8 starting at 3.0 leaves a gap and
        ''' gives -1. -1 also covers an index that is absent from the stack or first in it.
        ''' </summary>
        Private Function ColumnIndexBefore(index As Integer, stackIndices As List(Of Integer), z1 As Double) As Integer
            Dim i = stackIndices.IndexOf(index)
            If i = -1 Then
                Return -1
            ElseIf i = 0 Then
                Return -1
            Else
                Dim iPrev = stackIndices(i - 1)
                If Abs(Max(RevitLines(iPrev).z1, RevitLines(iPrev).z2) - z1) > 0.01 Then
                    Return -1
                Else
                    Return iPrev
                End If
            End If
        End Function

        ''' <summary>
        ''' Mirrors ColumnIndexBefore: the following entry counts as above only if its lower end is
        ''' within 0.01 of z2, and -1 covers an index that is absent, last, or followed by a gap.
        ''' </summary>
        Private Function ColumnIndexAfter(index As Integer, stackIndices As List(Of Integer), z2 As Double) As Integer
            Dim i = stackIndices.IndexOf(index)
            If i = -1 Then
                Return -1
            ElseIf i = stackIndices.Count - 1 Then
                Return -1
            Else
                Dim iPrev = stackIndices(i + 1)
                If Abs(Min(RevitLines(iPrev).z1, RevitLines(iPrev).z2) - z2) > 0.01 Then
                    Return -1
                Else
                    Return iPrev
                End If
            End If
        End Function

        ''' <summary>
        ''' Tests for MaterialType 1. A MatNo below 1 or above NumberRevitMaterials gives False
        ''' before RevitMaterials is indexed.
        ''' </summary>
        Private Function isConcreteMember(i As Integer) As Boolean
            Dim matno = RevitLines(i).MatNo
            If matno < 1 Or matno > NumberRevitMaterials Then
                Return False
            End If

            Return RevitMaterials(matno).MaterialType = 1

        End Function
        ''' <summary>
        ''' Uses the same range guard for MaterialType 2, so a member with no valid material is
        ''' neither steel nor concrete.
        ''' </summary>
        Private Function isSteelMember(i As Integer) As Boolean
            Dim matno = RevitLines(i).MatNo
            If matno < 1 Or matno > NumberRevitMaterials Then
                Return False
            End If

            Return RevitMaterials(matno).MaterialType = 2

        End Function

        ''' <summary>
        ''' Index overload that passes the two RevitLines entries on to the shared comparison.
        ''' </summary>
        Private Function ConsistentColumnProperties(i1 As Integer, i2 As Integer) As Boolean
            Return ConsistentColumnProperties(RevitLines(i1), RevitLines(i2))
        End Function

        Private Shared Function ConsistentColumnProperties(c1 As rvtLines, c2 As rvtLines) As Boolean
            ' given two valid column materials - must be same material name and section (and thicknesses) - or must match properties for concrete or double angle
            ' doesn't check coordinates.
            If c1.MatNo <> c2.MatNo Then
                Return False
            End If

            ' A blank section name on either side never matches, even when both sides are blank.
            If String.IsNullOrEmpty(c1.Section.Name) Or String.IsNullOrEmpty(c2.Section.Name) Then
                Return False
            End If
            ' Names that differ only in letter case still match.
            If String.Compare(c1.Section.Name, c2.Section.Name, True) <> 0 Then
                Return False
            End If
            If c1.Section.NumberLayers <> c2.Section.NumberLayers Then
                Return False
            End If

            ' A layer count of 9 is the only case treated as circular, and it lets any orientation
            ' difference pass. Every other section goes through the angle test with isSquare
            ' False, so only multiples of a half turn match.
            Dim isCircular = (c1.Section.NumberLayers = 9)

            Return ConsistentColumnOrientations(Abs(c1.OrientationAngle - c2.OrientationAngle), isCircular, False)

        End Function

        ''' <summary>
        ''' Accepts angDiff when it is within 0.01 of a whole multiple of deltaAngle, measured in
        ''' units of deltaAngle (about 0.031 rad when deltaAngle is PI). For example, angDiff PI
        ''' gives 1.0 and passes. PI/2 gives 0.5, which CInt rounds to 0, leaving 0.5, so it fails.
        ''' 2*PI + 0.02 gives about 2.006 and passes.
        ''' </summary>
        Private Shared Function ConsistentColumnOrientations(angDiff As Double, isCircular As Boolean, isSquare As Boolean) As Boolean
            If isCircular Then
                Return True ' any orientation allowed
            End If
            Dim deltaAngle As Double
            If isSquare Then
                deltaAngle = PI / 2
            Else
                deltaAngle = PI
            End If
            Dim modAngDiff = angDiff / deltaAngle
            Dim modAngDiffDiff = modAngDiff - CInt(modAngDiff)
            Return Abs(modAngDiffDiff) < 0.01 Or Abs(modAngDiffDiff - 1) < 0.01
        End Function

        ''' <summary>
        ''' Returns True without writing spliceHeight when i is -1 or EXRFileVersionNumber is below
        ''' 5, so for such files GetPhysicalColumn returns single-member runs. mIsCustom 1 means no
        ''' splice with height 0, and 2 means a splice at the stored mSpliceHeight. 0 defers to
        ''' isLevelSpliced with the story elevation found from the member's z2, and any other value
        ''' acts like 1.
        ''' </summary>
        Function isColumnSplicedAtBase(i As Integer, ByRef spliceHeight As Double) As Boolean
            If i = -1 Or EXRFileVersionNumber < 5 Then
                Return True
            End If
            Select Case RevitETABSColumnSplices(i).mIsCustom
                Case 0
                    Return isLevelSpliced(ElevationofStoryatorAbove(RevitLines(i).z2), spliceHeight)
                Case 1
                    spliceHeight = 0
                    Return False
                Case 2
                    spliceHeight = RevitETABSColumnSplices(i).mSpliceHeight
                    Return True
            End Select
            spliceHeight = 0
            Return False

        End Function

        ''' <summary>
        ''' In the legacy layout only id is consulted, FloorAreaObjectNo -2 gives 0, and wasMeshed
        ''' is left untouched whenever 0 is returned. In that layout a meshed floor keeps its own
        ''' index rather than being swapped for a mesh piece.
        ''' </summary>
        Function GetRevitFloorIndex(id As Integer, uniqueId As String, etabsGuid As String, ByRef wasMeshed As Boolean) As Integer
            If VersionNo = 3 Or VersionNo = 4 Then
                Dim i As Integer
                If rvtFloorsIDsToIndices.ContainsKey(id) Then
                    i = rvtFloorsIDsToIndices(id)
                    If FloorAreaObjectNo(i) = -2 Then
                        Return 0
                    Else
                        wasMeshed = wasFloorMeshed(id, uniqueId, etabsGuid)
                        Return i
                    End If
                Else
                    Return 0
                End If
            End If

            ' Does an object w/ same uniqueId exist?
            Dim index As Integer
            ' Here uniqueId is tried before id and GUID, which is the reverse of the meshing and
            ' erased lookups, where the GUID goes first; index stays 0 when nothing matches.
            If rvtFloorsUniqueIdsToIndices.ContainsKey(uniqueId) Then
                index = rvtFloorsUniqueIdsToIndices(uniqueId)
            ElseIf rvtFloorsIDsToIndices.ContainsKey(id) Then
                index = rvtFloorsIDsToIndices(id)
            ElseIf Not String.IsNullOrEmpty(etabsGuid) Then
                Try
                    Dim etabsOrigGuid = New Guid(etabsGuid)
                    If rvtFloorsETABSGuidsToIndices.ContainsKey(etabsOrigGuid) Then
                        index = rvtFloorsETABSGuidsToIndices(etabsOrigGuid)
                    End If
                Catch ex As Exception
                End Try
            End If

            wasMeshed = wasFloorMeshed(id, uniqueId, etabsGuid)
            If wasMeshed Then
                ' wasMeshed True means FindMeshedFloors returned at least two entries, so First
                ' has an element; which piece comes first depends on the order in the mesh map.
                index = FindMeshedFloors(id, uniqueId, etabsGuid).First
            End If

            Return index

        End Function

        ''' <summary>
        ''' Applies the same rules as wasLineErased to FloorAreaObjectNo and the deleted-floor sets.
        ''' </summary>
        Function wasFloorErased(index As Integer, id As Integer, uniqueId As String, etabsGuid As String) As Boolean
            If VersionNo = 3 Or VersionNo = 4 Then
                Return index > 0 AndAlso FloorAreaObjectNo(index) = -1
            End If

            If SelectedObjectOnly Then
                Return False
            End If

            Dim etabsOrigGuid As Guid = Nothing
            If Not String.IsNullOrEmpty(etabsGuid) Then
                Try
                    etabsOrigGuid = New Guid(etabsGuid)
                Catch ex As Exception
                End Try
            End If

            If etabsOrigGuid <> Guid.Empty AndAlso deletedFloorsGuids.Contains(etabsOrigGuid) Then
                Return True
            ElseIf deletedFloorsUniqueIds.Contains(uniqueId) Then
                Return True
            ElseIf deletedFloorsIds.Contains(id) Then
                Return True
            Else
                Return False
            End If
        End Function
        ''' <summary>
        ''' Openings have no legacy marker, so VersionNo 3 or 4 never reports erasure. Only the GUID
        ''' and uniqueId sets are checked, with no id fallback.
        ''' </summary>
        Function wasFloorOpeningErased(uniqueId As String, etabsGuid As String) As Boolean
            If VersionNo = 3 Or VersionNo = 4 Then
                Return False
            End If
            If SelectedObjectOnly Then
                Return False
            End If

            Dim etabsOrigGuid As Guid = Nothing
            If Not String.IsNullOrEmpty(etabsGuid) Then
                Try
                    etabsOrigGuid = New Guid(etabsGuid)
                Catch ex As Exception
                End Try
            End If

            If etabsOrigGuid <> Guid.Empty AndAlso deletedFloorOpeningsGuids.Contains(etabsOrigGuid) Then
                Return True
            ElseIf deletedFloorOpeningsUniqueIds.Contains(uniqueId) Then
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' As with lines, a single found floor piece does not count as meshed.
        ''' </summary>
        Function wasFloorMeshed(id As Integer, uniqueId As String, etabsGuid As String) As Boolean
            Dim meshedGuids = FindMeshedFloors(id, uniqueId, etabsGuid)
            Return meshedGuids IsNot Nothing AndAlso meshedGuids.Count > 1
        End Function

        ''' <summary>
        ''' Returns indices into RevitFloors, looked up by GUID, then uniqueId, then id. This mesh
        ''' map already holds Guid values, so no per-piece string parsing is needed.
        ''' </summary>
        Function FindMeshedFloors(id As Integer, uniqueId As String, etabsGuid As String) As List(Of Integer)
            Dim list = New List(Of Integer)

            If VersionNo = 3 Or VersionNo = 4 Then
                For j = 1 To NumberRevitFloors
                    If RevitFloors(j).ID = id AndAlso FloorAreaObjectNo(j) > 0 Then
                        list.Add(j)
                    End If
                Next
            Else
                Dim etabsOrigGuid As Guid = Nothing
                If Not String.IsNullOrEmpty(etabsGuid) Then
                    Try
                        etabsOrigGuid = New Guid(etabsGuid)
                    Catch ex As Exception
                    End Try
                End If

                Dim meshedGuids As List(Of Guid) = Nothing
                If etabsOrigGuid <> Guid.Empty And meshedFloorAreaObjectGuids.ContainsKey(etabsOrigGuid) Then
                    meshedGuids = meshedFloorAreaObjectGuids(etabsOrigGuid)
                ElseIf meshedFloorAreaObjectUniqueIds.ContainsKey(uniqueId) Then
                    meshedGuids = meshedFloorAreaObjectUniqueIds(uniqueId)
                ElseIf meshedFloorAreaObjectIds.ContainsKey(id) Then
                    meshedGuids = meshedFloorAreaObjectIds(id)
                End If

                If meshedGuids IsNot Nothing Then
                    For Each meshGuid In meshedGuids
                        If rvtFloorsETABSGuidsToIndices.ContainsKey(meshGuid) Then
                            list.Add(rvtFloorsETABSGuidsToIndices(meshGuid))
                        End If
                    Next
                End If
            End If

            Return list
        End Function

        ''' <summary>
        ''' Returns Nothing when no opening is found, never an empty list. A uniqueId hit returns
        ''' the mapped list, while a GUID hit is wrapped as a one-element list; index 0 from the
        ''' GUID path is treated as not found.
        ''' </summary>
        Function GetRevitFloorOpeningIndices(id As Integer, uniqueId As String, etabsGuid As String) As List(Of Integer)
            Dim index As Integer = 0
            If VersionNo = 3 Or VersionNo = 4 Then
                Return Nothing
            End If


            If rvtFloorOpeningUniqueIdsToIndices.ContainsKey(uniqueId) Then
                Return rvtFloorOpeningUniqueIdsToIndices(uniqueId)
            ElseIf Not String.IsNullOrEmpty(etabsGuid) Then
                Try
                    Dim etabsOrigGuid = New Guid(etabsGuid)
                    If rvtFloorOpeningETABSGuidsToIndices.ContainsKey(etabsOrigGuid) Then
                        index = rvtFloorOpeningETABSGuidsToIndices(etabsOrigGuid)
                    End If
                Catch ex As Exception
                End Try
                If index <> 0 Then
                    Return New List(Of Integer) From {index}
                End If
            End If

            Return Nothing

        End Function
        ''' <summary>
        ''' Works like GetRevitFloorIndex, except that a uniqueId maps to a collection of wall
        ''' indices and its first entry is taken; a meshed wall again resolves to the first piece
        ''' from FindMeshedWalls.
        ''' </summary>
        Function GetRevitWallIndex(id As Integer, uniqueId As String, etabsGuid As String, ByRef wasMeshed As Boolean) As Integer
            If VersionNo = 3 Or VersionNo = 4 Then
                Dim i As Integer
                If rvtWallsIDsToIndices.ContainsKey(id) Then
                    i = rvtWallsIDsToIndices(id)
                    If WallAreaObjectNo(i) = -2 Then
                        Return 0
                    Else
                        wasMeshed = wasWallMeshed(id, uniqueId, etabsGuid)
                        Return i
                    End If
                Else
                    Return 0
                End If
            End If

            Dim index As Integer
            If rvtWallsUniqueIdsToIndices.ContainsKey(uniqueId) Then
                index = rvtWallsUniqueIdsToIndices(uniqueId).First
            ElseIf rvtWallsIDsToIndices.ContainsKey(id) Then
                index = rvtWallsIDsToIndices(id)
            ElseIf Not String.IsNullOrEmpty(etabsGuid) Then
                Try
                    Dim etabsOrigGuid = New Guid(etabsGuid)
                    If rvtWallsETABSGuidsToIndices.ContainsKey(etabsOrigGuid) Then
                        index = rvtWallsETABSGuidsToIndices(etabsOrigGuid)
                    End If
                Catch ex As Exception
                End Try
            End If

            wasMeshed = wasWallMeshed(id, uniqueId, etabsGuid)
            If wasMeshed Then
                index = FindMeshedWalls(id, uniqueId, etabsGuid).First
            End If

            Return index

        End Function

        Function wasWallErased(index As Integer, id As Integer, uniqueId As String, etabsGuid As String) As Boolean
            If VersionNo = 3 Or VersionNo = 4 Then
                Return index > 0 AndAlso WallAreaObjectNo(index) = -1
            End If

            If SelectedObjectOnly Then
                Return False
            End If

            Dim etabsOrigGuid As Guid = Nothing
            If Not String.IsNullOrEmpty(etabsGuid) Then
                Try
                    etabsOrigGuid = New Guid(etabsGuid)
                Catch ex As Exception
                End Try
            End If

            If etabsOrigGuid <> Guid.Empty AndAlso deletedWallsGuids.Contains(etabsOrigGuid) Then
                Return True
            ElseIf deletedWallsUniqueIds.Contains(uniqueId) Then
                Return True
            ElseIf deletedWallsIds.Contains(id) Then
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Because FindMeshedWalls also gathers every wall sharing a uniqueId, a uniqueId spread
        ''' over two unmeshed walls still yields two indices and counts as meshed here.
        ''' </summary>
        Function wasWallMeshed(id As Integer, uniqueId As String, etabsGuid As String) As Boolean
            Dim meshedGuids = FindMeshedWalls(id, uniqueId, etabsGuid)
            Return meshedGuids IsNot Nothing AndAlso meshedGuids.Count > 1
        End Function

        ''' <summary>
        ''' Outside the legacy layout the pieces are gathered in three steps: collect GUIDs for the
        ''' wall, expand each GUID through the mesh map, then map the results to RevitWalls indices.
        ''' For example, if uniqueId maps to walls 4 and 7 with GUIDs A and B, A meshes to A1 and
        ''' A2, and B has no mesh entry, the result is the indices of A1, A2 and B that exist in
        ''' rvtWallsETABSGuidsToIndices.
        ''' </summary>
        Function FindMeshedWalls(id As Integer, uniqueId As String, etabsGuid As String) As List(Of Integer)
            ' list is not necessarily ordered in any particular way.
            Dim list = New List(Of Integer)

            If VersionNo = 3 Or VersionNo = 4 Then
                For j = 1 To NumberRevitWalls
                    If RevitWalls(j).ID = id AndAlso WallAreaObjectNo(j) > 0 Then
                        list.Add(j)
                    End If
                Next
            Else
                Dim allEtabsGuidsAsGuids = New List(Of Guid)()
                ' When uniqueId is known, the GUIDs come from the stored walls themselves and the
                ' etabsGuid argument is not used; a stored wall with a blank ETABSGUID contributes
                ' nothing.
                If Not String.IsNullOrEmpty(uniqueId) And rvtWallsUniqueIdsToIndices.ContainsKey(uniqueId) Then
                    For Each sampleIndex In rvtWallsUniqueIdsToIndices(uniqueId)
                        Dim sampleEtabsGuidAsGuid As Guid = Nothing
                        If Not String.IsNullOrEmpty(RevitWalls(sampleIndex).GUIDS.ETABSGUID) Then
                            Try
                                sampleEtabsGuidAsGuid = New Guid(RevitWalls(sampleIndex).GUIDS.ETABSGUID)
                            Catch ex As Exception
                            End Try
                            allEtabsGuidsAsGuids.Add(sampleEtabsGuidAsGuid)
                        End If
                    Next
                Else
                    Dim etabsGuidAsGuid As Guid = Nothing
                    If Not String.IsNullOrEmpty(etabsGuid) Then
                        Try
                            etabsGuidAsGuid = New Guid(etabsGuid)
                        Catch ex As Exception
                        End Try
                        allEtabsGuidsAsGuids.Add(etabsGuidAsGuid)
                    End If
                End If

                Dim overallGuidAsGuidList = New List(Of Guid)
                For Each etabsGuidAsGuid In allEtabsGuidsAsGuids
                    If etabsGuidAsGuid <> Guid.Empty And meshedWallAreaObjectGuids.ContainsKey(etabsGuidAsGuid) Then
                        Dim matchingEtabsGuids = meshedWallAreaObjectGuids(etabsGuidAsGuid)
                        overallGuidAsGuidList.AddRange(matchingEtabsGuids)
                    ElseIf allEtabsGuidsAsGuids.Count > 0 Then
                        overallGuidAsGuidList.Add(etabsGuidAsGuid)
                    End If
                Next
                If overallGuidAsGuidList.Count > 0 Then
                    For Each etabsGuidAsGuid In overallGuidAsGuidList
                        If rvtWallsETABSGuidsToIndices.ContainsKey(etabsGuidAsGuid) Then
                            Dim index = rvtWallsETABSGuidsToIndices(etabsGuidAsGuid)
                            list.Add(index)
                        End If
                    Next
                End If
            End If

            Return list
        End Function

        ''' <summary>
        ''' Returns 0 when nothing is found. uniqueId is tried first, and a malformed or unknown
        ''' GUID also yields 0.
        ''' </summary>
        Function GetRevitWallOpeningIndex(id As Integer, uniqueId As String, etabsGuid As String) As Integer
            Dim index As Integer = 0
            If VersionNo = 3 Or VersionNo = 4 Then
                Return 0
            End If

            If rvtWallOpeningUniqueIdsToIndices.ContainsKey(uniqueId) Then
                Return rvtWallOpeningUniqueIdsToIndices(uniqueId)
            ElseIf Not String.IsNullOrEmpty(etabsGuid) Then
                Try
                    Dim etabsOrigGuid = New Guid(etabsGuid)
                    If rvtWallOpeningETABSGuidsToIndices.ContainsKey(etabsOrigGuid) Then
                        index = rvtWallOpeningETABSGuidsToIndices(etabsOrigGuid)
                    End If
                Catch ex As Exception
                End Try
                Return index
            End If

            Return index

        End Function
        ''' <summary>
        ''' Legacy lookups go by id, with PointLoadObjectNo -2 treated as absent. Otherwise uniqueId
        ''' is tried, then GUID, with no id fallback, and 0 means not found.
        ''' </summary>
        Function GetRevitPointLoadIndex(id As Integer, uniqueId As String, etabsGuid As String) As Integer
            If VersionNo = 3 Or VersionNo = 4 Then
                Dim i As Integer
                If rvtPointLoadIDsToIndices.ContainsKey(id) Then
                    i = rvtPointLoadIDsToIndices(id)
                    If PointLoadObjectNo(i) = -2 Then
                        Return 0
                    Else
                        Return i
                    End If
                Else
                    Return 0
                End If
            End If

            Dim index As Integer
            If rvtPointLoadsUniqueIdsToIndices.ContainsKey(uniqueId) Then
                index = rvtPointLoadsUniqueIdsToIndices(uniqueId)
            ElseIf Not String.IsNullOrEmpty(etabsGuid) Then
                Try
                    Dim etabsOrigGuid = New Guid(etabsGuid)
                    If rvtPointLoadsETABSGuidsToIndices.ContainsKey(etabsOrigGuid) Then
                        index = rvtPointLoadsETABSGuidsToIndices(etabsOrigGuid)
                    End If
                Catch ex As Exception
                End Try
            End If


            Return index
        End Function
        ''' <summary>
        ''' Follows the pattern of the other erased checks, restricted to the GUID and uniqueId
        ''' sets.
        ''' </summary>
        Function wasPointLoadErased(index As Integer, uniqueId As String, etabsGuid As String) As Boolean
            If VersionNo = 3 Or VersionNo = 4 Then
                Return index > 0 AndAlso PointLoadObjectNo(index) = -1
            End If

            If SelectedObjectOnly Then
                Return False
            End If

            Dim etabsOrigGuid As Guid = Nothing
            If Not String.IsNullOrEmpty(etabsGuid) Then
                Try
                    etabsOrigGuid = New Guid(etabsGuid)
                Catch ex As Exception
                End Try
            End If

            If etabsOrigGuid <> Guid.Empty AndAlso deletedPointLoadsGuids.Contains(etabsOrigGuid) Then
                Return True
            ElseIf deletedPointLoadsUniqueIds.Contains(uniqueId) Then
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Returns Nothing rather than an empty list when not found. The legacy path wraps the
        ''' single id-mapped index unless its LineLoadObjectNo is -2. Otherwise a uniqueId may map
        ''' to several indices, while a GUID gives exactly one.
        ''' </summary>
        Function GetRevitLineLoadIndices(id As Integer, uniqueId As String, etabsGuid As String) As List(Of Integer)
            Dim index As Integer
            If VersionNo = 3 Or VersionNo = 4 Then
                If rvtLineLoadIDsToIndices.ContainsKey(id) Then
                    index = rvtLineLoadIDsToIndices(id)
                    If LineLoadObjectNo(index) = -2 Then
                        Return Nothing
                    Else
                        Return New List(Of Integer) From {index}
                    End If
                Else
                    Return Nothing
                End If
            End If
            If rvtLineLoadsUniqueIdsToIndices.ContainsKey(uniqueId) Then
                Return rvtLineLoadsUniqueIdsToIndices(uniqueId)
            ElseIf Not String.IsNullOrEmpty(etabsGuid) Then
                Try
                    Dim etabsOrigGuid = New Guid(etabsGuid)
                    If rvtLineLoadsETABSGuidsToIndices.ContainsKey(etabsOrigGuid) Then
                        index = rvtLineLoadsETABSGuidsToIndices(etabsOrigGuid)
                        Return New List(Of Integer) From {index}
                    End If
                Catch ex As Exception
                End Try
            End If


            Return Nothing
        End Function
        ''' <summary>
        ''' Has no VersionNo guard, unlike the other erased checks, and an index of 0 or below is
        ''' never reported erased.
        ''' </summary>
        Function wasEtabs9LineLoadErased(index As Integer) As Boolean
            Return index > 0 AndAlso LineLoadObjectNo(index) = -1
        End Function

        ''' <summary>
        ''' X and Y line loads keep separate deleted sets, and neither this check nor
        ''' wasLineLoadYErased tests VersionNo.
        ''' </summary>
        Function wasLineLoadXErased(uniqueId As String, etabsGuid As String) As Boolean
            If SelectedObjectOnly Then
                Return False
            End If

            Dim etabsOrigGuid As Guid = Nothing
            If Not String.IsNullOrEmpty(etabsGuid) Then
                Try
                    etabsOrigGuid = New Guid(etabsGuid)
                Catch ex As Exception
                End Try
            End If

            If etabsOrigGuid <> Guid.Empty AndAlso deletedLineLoadsXGuids.Contains(etabsOrigGuid) Then
                Return True
            ElseIf deletedLineLoadsXUniqueIds.Contains(uniqueId) Then
                Return True
            Else
                Return False
            End If
        End Function

        Function wasLineLoadYErased(uniqueId As String, etabsGuid As String) As Boolean
            If SelectedObjectOnly Then
                Return False
            End If

            Dim etabsOrigGuid As Guid = Nothing
            If Not String.IsNullOrEmpty(etabsGuid) Then
                Try
                    etabsOrigGuid = New Guid(etabsGuid)
                Catch ex As Exception
                End Try
            End If

            If etabsOrigGuid <> Guid.Empty AndAlso deletedLineLoadsYGuids.Contains(etabsOrigGuid) Then
                Return True
            ElseIf deletedLineLoadsYUniqueIds.Contains(uniqueId) Then
                Return True
            Else
                Return False
            End If
        End Function

    End Structure
End Module
