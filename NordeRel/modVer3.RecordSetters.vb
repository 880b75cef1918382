' Holds the lookups and setters of S_AutoDeskModel, which stores the Revit side of a model
' exchange, together with the record structures it holds. Each setter takes a count and an array
' from the caller, keeps that array, and usually recreates a matching object-number array with
' slots 0 to count. The erased-load queries report a deleted line or area load by checking a
' parsed ETABS GUID first and then the Revit unique id, and they answer False whenever
' SelectedObjectOnly is nonzero. GetRevitAreaLoadIndices maps a Revit area load to stored indices,
' using integer ids when VersionNo is 3 or 4 and unique ids or GUIDs for other versions.
Option Strict Off
Option Explicit On

Imports Autodesk.Revit.DB

Partial Module modVer3

    Partial Structure S_AutoDeskModel
        'Revit Levels (Stories in SAP2000)

        'Revit Lines (Frames in SAP2000)

        'Revit Walls

        'Revit Grids

        'Map object-index -> etabs Object no

        'tells us which line loads (Z force) were erased, (these loads exist in etabs but not revit)
        'when doing selected items in pull mode
        '9.26.2014

        Function wasLineLoadZErased(ByVal uniqueId As String, ByVal etabsGuid As String) As Boolean
            ' Deletion records are used only when SelectedObjectOnly is zero; for any other value
            ' the method returns False without looking at either set.
            If Me.SelectedObjectOnly <> 0 Then Return False

            'first determine if pull is from etabs 9.6 or etabs 9 based on the etabs Guid
            Dim loadGuid As New Guid
            ' An empty or unparsable GUID string leaves loadGuid as Guid.Empty because the parse
            ' exception is swallowed, and then only the unique-id set is checked.
            If Not String.IsNullOrEmpty(etabsGuid) Then
                Try
                    loadGuid = New Guid(etabsGuid)
                Catch ex As Exception

                End Try
            End If
            ' A GUID that parses but is missing from the GUID set still falls through to the
            ' unique-id check, so either set can mark the load erased. Example: GUID absent and
            ' uniqueId present gives True.
            If loadGuid <> Guid.Empty Then
                'pull was from etabs 9.6 
                If (Me.deletedLineLoadsZGuids.Contains(loadGuid)) Then
                    Return True
                End If
            End If

            'pull was from etabs 9
            If (Me.deletedLineLoadsZUniqueIds.Contains(uniqueId)) Then
                Return True
            End If

            Return False

        End Function
        ''' <summary>
        ''' Uses the same steps as the Z-force check (SelectedObjectOnly gate, GUID set, then
        ''' unique-id set), applied to the MX moment sets.
        ''' </summary>
        Function wasLineLoadMXErased(ByVal uniqueId As String, ByVal etabsGuid As String) As Boolean

            If Me.SelectedObjectOnly <> 0 Then Return False

            'first determine if pull is from etabs 9.6 or etabs 9 based on the etabs Guid
            Dim loadGuid As New Guid
            If Not String.IsNullOrEmpty(etabsGuid) Then
                Try
                    loadGuid = New Guid(etabsGuid)
                Catch ex As Exception

                End Try
            End If
            If loadGuid <> Guid.Empty Then
                'pull was from etabs 9.6 
                If (Me.deletedLineLoadsMXGuids.Contains(loadGuid)) Then
                    Return True
                End If
            End If

            'pull was from etabs 9
            If (Me.deletedLineLoadsMXUniqueIds.Contains(uniqueId)) Then
                Return True
            End If

            Return False
        End Function

        ''' <summary>
        ''' Uses the same two-set test, applied to the MY moment sets; a malformed etabsGuid falls
        ''' back to the unique-id lookup alone.
        ''' </summary>
        Function wasLineLoadMYErased(ByVal uniqueId As String, ByVal etabsGuid As String) As Boolean

            If Me.SelectedObjectOnly <> 0 Then Return False

            'first determine if pull is from etabs 9.6 or etabs 9 based on the etabs Guid
            Dim loadGuid As New Guid
            If Not String.IsNullOrEmpty(etabsGuid) Then
                Try
                    loadGuid = New Guid(etabsGuid)
                Catch ex As Exception
                End Try
            End If
            If loadGuid <> Guid.Empty Then
                'pull was from etabs 9.6 
                If (Me.deletedLineLoadsMYGuids.Contains(loadGuid)) Then
                    Return True
                End If
            End If

            'pull was from etabs 9
            If (Me.deletedLineLoadsMYUniqueIds.Contains(uniqueId)) Then
                Return True
            End If

            Return False

        End Function

        ''' <summary>
        ''' Uses the same two-set test, applied to the MZ moment sets; returns False when neither
        ''' set holds the load.
        ''' </summary>
        Function wasLineLoadMZErased(ByVal uniqueId As String, ByVal etabsGuid As String) As Boolean

            If Me.SelectedObjectOnly <> 0 Then Return False

            'first determine if pull is from etabs 9.6 or etabs 9 based on the etabs Guid
            Dim loadGuid As New Guid
            If Not String.IsNullOrEmpty(etabsGuid) Then
                Try
                    loadGuid = New Guid(etabsGuid)
                Catch ex As Exception

                End Try
            End If
            If loadGuid <> Guid.Empty Then
                'pull was from etabs 9.6 
                If (Me.deletedLineLoadsMZGuids.Contains(loadGuid)) Then
                    Return True
                End If
            End If

            'pull was from etabs 9
            If (Me.deletedLineLoadsMZUniqueIds.Contains(uniqueId)) Then
                Return True
            End If

            Return False
        End Function


        '[4/10/2019]
        '[4/10/2019]
        Public Function GetRevitAreaLoadIndices(ByVal id As Integer, ByVal uniqueId As String, ByVal etabsGuid As String) As List(Of Integer)
            Dim indices As List(Of Integer)

            ' VersionNo 3 or 4 uses the integer-id map. A missing id gives Nothing, and so does a
            ' mapped index whose AreaLoadObjectNo is -2; otherwise a one-element list is returned.
            ' Example: id 57 mapped to index 4 with AreaLoadObjectNo(4) = 12 returns {4}.
            If Me.VersionNo = 3 Or Me.VersionNo = 4 Then
                'first determine if pull is from etabs 9.0 or etabs 9.6+ based on the versionNumber
                If Me.rvtAreaLoadIDsToIndices.ContainsKey(id) Then
                    Dim index = Me.rvtAreaLoadIDsToIndices(id)
                    If Me.AreaLoadObjectNo(index) = -2 Then
                        Return Nothing
                    Else
                        Return New List(Of Integer) From {index}
                    End If
                Else
                    Return Nothing
                End If
            Else
                'etabs version is >= 9.6
                If (Me.rvtAreaLoadsUniqueIdsToIndices.ContainsKey(uniqueId)) Then
                    indices = Me.rvtAreaLoadsUniqueIdsToIndices.Item(uniqueId)
                    Return indices
                End If
                ' The ETABS GUID is tried only when the unique id is unmapped; an unparsable
                ' string or an unmapped GUID both end with Nothing.
                If Not String.IsNullOrEmpty(etabsGuid) Then
                    Dim etabsAreaLoadGuid As Guid
                    Try
                        etabsAreaLoadGuid = New Guid(etabsGuid)
                        If Me.rvtAreaLoadsETABSGuidsToIndices.ContainsKey(etabsAreaLoadGuid) Then
                            Dim index = Me.rvtAreaLoadsETABSGuidsToIndices.Item(etabsAreaLoadGuid)
                            Return New List(Of Integer) From {index}
                        End If
                    Catch ex As Exception
                    End Try
                End If
            End If


            Return Nothing

        End Function
        '[04/06/2019]
        Function wasetabs9AreaLoadErased(ByVal index As Integer) As Boolean
            ' Indices 0 and below always give False. AreaLoadObjectNo(index) = -1 marks an erased
            ' load, which is separate from the -2 value that makes GetRevitAreaLoadIndices return
            ' Nothing; an index above the array bound throws.
            If (index <= 0) Then Return False
            If (Me.AreaLoadObjectNo(index) = -1) Then Return True
            Return False
        End Function
        ''' <summary>
        ''' Applies the area-load version of the two-set test to X forces: the GUID set is checked
        ''' first, then the unique-id set, and any nonzero SelectedObjectOnly gives False.
        ''' </summary>
        Function wasAreaLoadXErased(ByVal uniqueId As String, ByVal etabsGuid As String) As Boolean
            If Me.SelectedObjectOnly <> 0 Then Return False

            'first determine if pull is from etabs 9 or etabs 9.6 based on the etabs Guid
            Dim loadGuid As New Guid
            If Not String.IsNullOrEmpty(etabsGuid) Then
                Try
                    loadGuid = New Guid(etabsGuid)
                Catch ex As Exception

                End Try
            End If
            If loadGuid <> Guid.Empty Then
                'pull was from etabs 9.6 
                If (Me.deletedAreaLoadsXGuids.Contains(loadGuid)) Then
                    Return True
                End If
            End If

            'pull was from etabs 9
            If (Me.deletedAreaLoadsXUniqueIds.Contains(uniqueId)) Then
                Return True
            End If

            Return False
        End Function


        ''' <summary>
        ''' Applies the same GUID-then-unique-id test to the Y-force area-load sets.
        ''' </summary>
        Function wasAreaLoadYErased(ByVal uniqueId As String, ByVal etabsGuid As String) As Boolean
            If Me.SelectedObjectOnly <> 0 Then Return False

            'first determine if pull is from etabs 9 or etabs 9.6 based on the etabs Guid
            Dim loadGuid As New Guid
            If Not String.IsNullOrEmpty(etabsGuid) Then
                Try
                    loadGuid = New Guid(etabsGuid)
                Catch ex As Exception

                End Try
            End If
            If loadGuid <> Guid.Empty Then
                'pull was from etabs 9.6 
                If (Me.deletedAreaLoadsYGuids.Contains(loadGuid)) Then
                    Return True
                End If
            End If

            'pull was from etabs 9
            If (Me.deletedAreaLoadsYUniqueIds.Contains(uniqueId)) Then
                Return True
            End If

            Return False
        End Function

        ''' <summary>
        ''' Applies the same GUID-then-unique-id test to the Z-force area-load sets; a load held by
        ''' either set counts as erased.
        ''' </summary>
        Function wasAreaLoadZErased(ByVal uniqueId As String, ByVal etabsGuid As String) As Boolean
            If Me.SelectedObjectOnly <> 0 Then Return False

            'first determine if pull is from etabs 9 or etabs 9.6 based on the etabs Guid
            Dim loadGuid As New Guid
            If Not String.IsNullOrEmpty(etabsGuid) Then
                Try
                    loadGuid = New Guid(etabsGuid)
                Catch ex As Exception

                End Try
            End If
            If loadGuid <> Guid.Empty Then
                'pull was from etabs 9.6 
                If (Me.deletedAreaLoadsZGuids.Contains(loadGuid)) Then
                    Return True
                End If
            End If

            'pull was from etabs 9
            If (Me.deletedAreaLoadsZUniqueIds.Contains(uniqueId)) Then
                Return True
            End If

            Return False
        End Function


        '9.6----------------------End----------------------


        'set the revit models ----------------------------------
        Sub SetRevitLevels(ByVal NoLevels As Integer, ByVal Levels As rvtLevels(), ByVal fdut As DisplayUnitType, ByVal documentTitle As String)
            Dim i As Integer


            ' When Levels is supplied and NoLevels > 0, an extra record is inserted at slot 2, so
            ' the stored count is NoLevels + 1. Levels is read from index 1, and its slot 0 is
            ' ignored. Example with NoLevels = 3: slot 1 gets Levels(1); slot 2 gets Levels(1)'s
            ' elevation, the display unit as ID, the document title as Name and two version
            ' strings; Levels(2) and Levels(3) move to slots 3 and 4.
            If Not Levels Is Nothing AndAlso NoLevels > 0 Then
                Me.NumberRevitLevels = NoLevels + 1

                ReDim Me.RevitLevels(Me.NumberRevitLevels)
                ReDim Me.RevitSpliceLevels(Me.NumberRevitLevels)
                Me.RevitLevels(1) = Levels(1)
                Me.RevitLevels(2).Elevation = Levels(1).Elevation
                Me.RevitLevels(2).ID = fdut
                Me.RevitLevels(2).Name = documentTitle
                ' Reads the Revit application stored by SetRevitApplication; if that has not been
                ' called, pApplication is Nothing and this line throws.
                Me.RevitLevels(2).GUIDS.ETABSGUID = modGlobal.pApplication.Application.VersionName
                Me.RevitLevels(2).GUIDS.RevitGUID = "2019.0"
                For i = 2 To NoLevels
                    Me.RevitLevels(i + 1) = Levels(i)
                Next

            Else

                ' The count is copied unchanged even though both arrays are left with only slot 0.
                Me.NumberRevitLevels = NoLevels

                ReDim Me.RevitLevels(0)
                ReDim Me.RevitSpliceLevels(0)

            End If

            ' ReDim without Preserve gives StoryObjectNo slots 0 to NumberRevitLevels and discards
            ' any earlier story numbers.
            ReDim Me.StoryObjectNo(Me.NumberRevitLevels)

        End Sub

        'set the revit models ----------------------------------
        Sub SetRevitWalls(ByVal NoWalls As Integer, ByVal Walls As rvtWalls())

            ' S_AutoDeskModel is a structure, so these setters change only the instance they are
            ' called on; a copy held in a local variable or returned by a property keeps its old
            ' arrays. The count comes from the caller and is not checked against the array length.
            Me.NumberRevitWalls = NoWalls

            If Not Walls Is Nothing Then
                ' Arrays are reference types, so the structure shares the caller's array, and
                ' later changes the caller makes to it show up here.
                Me.RevitWalls = Walls
            Else
                ReDim Me.RevitWalls(0)
            End If

            ' WallAreaObjectNo is rebuilt with slots 0 to NoWalls, all zero, which clears wall
            ' object numbers from any earlier run.
            ReDim Me.WallAreaObjectNo(Me.NumberRevitWalls)

        End Sub
        'set the revit models ----------------------------------
        Sub SetRevitLines(ByVal NoLines As Integer, ByVal Lines As rvtLines())

            ' Follows the same pattern as the wall setter: the count is taken as given, the array
            ' is shared, and LineObjectNo is rebuilt with zeroed slots.
            Me.NumberRevitLines = NoLines

            If Not Lines Is Nothing Then
                Me.RevitLines = Lines
            Else
                ReDim Me.RevitLines(0)
            End If

            ReDim Me.LineObjectNo(Me.NumberRevitLines)
        End Sub
        'set the revit models ----------------------------------
        Sub SetRevitGrids(ByVal NoGrids As Integer, ByVal Grids As rvtGrids())

            ' Unlike most of the setters, no object-number array is resized here, so grid mappings
            ' are left as they were.
            Me.NumberRevitGrids = NoGrids

            If Not Grids Is Nothing Then
                Me.RevitGrids = Grids
            Else
                ReDim Me.RevitGrids(0)
            End If

        End Sub

        'set the revit models ----------------------------------
        Sub SetRevitFloors(ByVal NoFloors As Integer, ByVal Floors As rvtFloors())

            Me.NumberRevitFloors = NoFloors

            If Not Floors Is Nothing Then
                Me.RevitFloors = Floors
            Else
                ReDim Me.RevitFloors(0)
            End If

            ReDim Me.FloorAreaObjectNo(Me.NumberRevitFloors)

        End Sub
        'set the revit models ----------------------------------
        Sub SetRevitFootings(ByVal NoFootings As Integer, ByVal Footings As rvtFloors())

            ' Footings reuse the rvtFloors record layout, and as with grids, no object-number
            ' array is rebuilt.
            Me.NumberRevitFootings = NoFootings

            If Not Footings Is Nothing Then
                Me.RevitFootings = Footings
            Else
                ReDim Me.RevitFootings(0)
            End If

        End Sub
        'set the revit models ----------------------------------
        Sub SetRevitArcs(ByVal NoArcs As Integer, ByVal Arcs As rvtArcs())

            ' Arcs also have no object-number array, so only the count and the array are replaced.
            Me.NumberRevitArcs = NoArcs

            If Not Arcs Is Nothing Then
                Me.RevitArcs = Arcs
            Else
                ReDim Me.RevitArcs(0)
            End If

        End Sub
        'set the revit models ----------------------------------
        Sub SetRevitLoadCases(ByVal NoLoadCases As Integer, ByVal LoadCases As rvtLoadCases())

            ' LoadCaseObjectNo is rebuilt with slots 0 to NoLoadCases, clearing earlier load-case
            ' numbers.
            Me.NumberRevitLoadCases = NoLoadCases

            If Not LoadCases Is Nothing Then
                Me.RevitLoadCases = LoadCases
            Else
                ReDim Me.RevitLoadCases(0)
            End If

            ReDim Me.LoadCaseObjectNo(Me.NumberRevitLoadCases)

        End Sub


        'set the revit models ----------------------------------
        Sub SetRevitPointLoads(ByVal NoPointLoads As Integer, ByVal PointLoads As rvtPointLoads())

            ' PointLoadObjectNo is recreated with zeros, one slot per point load plus slot 0.
            Me.NumberRevitPointLoads = NoPointLoads

            If Not PointLoads Is Nothing Then
                Me.RevitPointLoads = PointLoads
            Else
                ReDim Me.RevitPointLoads(0)
            End If

            ReDim Me.PointLoadObjectNo(Me.NumberRevitPointLoads)

        End Sub

        'set the revit models ----------------------------------
        Sub SetRevitLineLoads(ByVal NoLineLoads As Integer, ByVal LineLoads As rvtLineLoads())

            ' LineLoadObjectNo is rebuilt with zeros; the deleted line-load sets used by the
            ' erased checks are not touched.
            Me.NumberRevitLineLoads = NoLineLoads

            If Not LineLoads Is Nothing Then
                Me.RevitLineLoads = LineLoads
            Else
                ReDim Me.RevitLineLoads(0)
            End If

            ReDim Me.LineLoadObjectNo(Me.NumberRevitLineLoads)

        End Sub
        'set the revit models ----------------------------------
        Sub SetRevitAreaLoads(ByVal NoAreaLoads As Integer, ByVal AreaLoads As rvtAreaLoads())

            ' AreaLoadObjectNo is rebuilt with zeros, which clears the -1 and -2 values read by
            ' wasetabs9AreaLoadErased and GetRevitAreaLoadIndices until they are set again.
            Me.NumberRevitAreaLoads = NoAreaLoads

            If Not AreaLoads Is Nothing Then
                Me.RevitAreaLoads = AreaLoads
            Else
                ReDim Me.RevitAreaLoads(0)
            End If

            ReDim Me.AreaLoadObjectNo(Me.NumberRevitAreaLoads)

        End Sub

        'set the revit models ----------------------------------
        Sub SetRevitLoadCombos(ByVal NoLoadCombos As Integer, ByVal LoadCombos As rvtLoadCombos())

            ' LoadComboObjectNo is rebuilt with slots 0 to NoLoadCombos, discarding earlier
            ' combination numbers.
            Me.NumberRevitLoadCombos = NoLoadCombos

            If Not LoadCombos Is Nothing Then
                Me.RevitLoadCombos = LoadCombos
            Else
                ReDim Me.RevitLoadCombos(0)
            End If

            ReDim Me.LoadComboObjectNo(Me.NumberRevitLoadCombos)

        End Sub

        'set the revit models ----------------------------------
        Sub SetRevitMaterials(ByVal NoMaterials As Integer, ByVal Materials As rvtMaterials())

            ' MaterialObjectNo is rebuilt with zeros; a Nothing Materials array leaves only slot 0
            ' in RevitMaterials.
            Me.NumberRevitMaterials = NoMaterials

            If Not Materials Is Nothing Then
                Me.RevitMaterials = Materials
            Else
                ReDim Me.RevitMaterials(0)
            End If

            ReDim Me.MaterialObjectNo(Me.NumberRevitMaterials)

        End Sub
    End Structure

    ''' <summary>
    ''' Holds the candidate ETABS object indices for one Revit object, plus the index currently
    ''' chosen among them.
    ''' </summary>
    Friend Class strMappingObject
        Friend ETABSObjectIndex As List(Of Integer)
        '[4/2019] - the index in the ETABSObjectIndex that the Revit model point to
        Friend ETABSSelectedindex As Integer
        Friend Sub New(ByVal indices As List(Of Integer))
            ' A Nothing or empty list leaves ETABSObjectIndex as Nothing and ETABSSelectedindex as
            ' 0; otherwise the list is copied and its first entry is selected.
            If indices Is Nothing OrElse indices.Count < 1 Then Exit Sub
            Me.ETABSObjectIndex = New List(Of Integer)(indices)
            Me.ETABSSelectedindex = indices.First       'based on geometry
        End Sub
        Friend Function Clone() As strMappingObject
            'no need for deep clone of ETABSObjectIndex since it is never modified
            Dim newObj As New strMappingObject(Me.ETABSObjectIndex)
            newObj.ETABSSelectedindex = Me.ETABSSelectedindex
            Return newObj
        End Function
    End Class

    ''' <summary>
    ''' Pairs a Revit id string with an ETABS id string; the record SetRevitLevels inserts at slot 2
    ''' stores version strings here instead.
    ''' </summary>
    Structure StrGUIDS
        Dim RevitGUID As String
        Dim ETABSGUID As String
    End Structure

    ''' <summary>
    ''' The per-axis point and force arrays are stored next to NumberRefPoints and
    ''' NumberCurvePoints, and nothing in this structure ties those counts to the array lengths.
    ''' </summary>
    Structure rvtAreaLoads
        Dim GUIDS As StrGUIDS
        Dim ID As Integer
        Dim LoadCaseName As String
        Dim LoadCaseNo As Integer
        Dim NumberRefPoints As Integer
        Dim NumberCurvePoints As Integer
        Dim RefPointX() As Double
        Dim RefPointY() As Double
        Dim RefPointZ() As Double
        Dim CurvePointX() As Double
        Dim CurvePointY() As Double
        Dim CurvePointz() As Double
        Dim ForceX() As Double
        Dim ForceY() As Double
        Dim ForceZ() As Double
        Dim Force1x As Double
        Dim Force2x As Double
        Dim Force3x As Double
        Dim Force1y As Double
        Dim Force2y As Double
        Dim Force3y As Double
        Dim Force1z As Double
        Dim Force2z As Double
        Dim Force3z As Double
        Dim area As Double
        Dim LoadX As Double
        Dim LoadY As Double
        Dim LoadZ As Double
    End Structure

    Structure rvtETABSColumnSlpiceInfo
        Dim mIsCustom As Integer
        Dim mSpliceHeight As Double
    End Structure

    Structure rvtGrids
        Dim GUIDS As StrGUIDS
        Dim ID As Integer
        Dim Name As String
        Dim OriginX As Double
        Dim OriginY As Double
        Dim OriginZ As Double
        Dim normalX As Double
        Dim normalY As Double
        Dim normalZ As Double
        Dim StartPointX As Double
        Dim StartPointY As Double
        Dim StartPointZ As Double
        Dim EndPointX As Double
        Dim EndPointY As Double
        Dim EndPointZ As Double
        Dim arcNo As Integer
        Dim IsCurved As Byte
    End Structure

    Friend Structure rvtLevelSpliceInfo
        Dim isSplice As Integer
        Dim SpliceHeight As Double
    End Structure

    ''' <summary>
    ''' In the record that SetRevitLevels inserts at slot 2, ID holds a display unit type and Name
    ''' holds the document title.
    ''' </summary>
    Structure rvtLevels
        Dim GUIDS As StrGUIDS
        Dim ID As Integer
        Dim Name As String
        Dim Elevation As Double
    End Structure

    Structure rvtLineLoads
        Dim GUIDS As StrGUIDS
        Dim ID As Integer
        Dim LoadCaseName As String
        Dim LoadCaseNo As Integer
        Dim ProjectedLoad As Byte
        Dim X As Double
        Dim Y As Double
        Dim Z As Double
        Dim Fx As Double
        Dim Fy As Double
        Dim Fz As Double
        Dim MomentX As Double
        Dim MomentY As Double
        Dim MomentZ As Double
        Dim StartX As Double
        Dim StartY As Double
        Dim StartZ As Double
        Dim EndX As Double
        Dim EndY As Double
        Dim EndZ As Double
        Dim StartForceX As Double
        Dim StartForceY As Double
        Dim StartForceZ As Double
        Dim EndForceX As Double
        Dim EndForceY As Double
        Dim EndForceZ As Double
        Dim StartMomentX As Double
        Dim StartMomentY As Double
        Dim StartMomentZ As Double
        Dim EndMomentX As Double
        Dim EndMomentY As Double
        Dim EndMomentZ As Double
    End Structure

    Structure rvtLoadCases
        Dim GUIDS As StrGUIDS
        Dim ID As Integer
        Dim Name As String
        Dim Category As Integer
    End Structure

    Structure rvtLoadCombos
        Dim GUIDS As StrGUIDS
        Dim ID As Integer
        Dim Name As String
        Dim NumberLoadCases As Integer
        Dim LoadCases() As String
        Dim LoadCaseNos() As String
        Dim Factors() As Double
    End Structure

    Structure rvtParameter
        Dim DValue As Double
        Dim LValue As Integer
        Dim SValue As String
        Dim Name As String
    End Structure

    Structure rvtPlaneArea
        Dim NumberPoints As Integer
        Dim Ptx() As Double
        Dim Pty() As Double
        Dim Ptz() As Double
        Dim arcNo() As Integer
    End Structure

    Structure rvtPointLoads
        Dim GUIDS As StrGUIDS
        Dim ID As Integer
        Dim LoadCaseName As String
        Dim LoadCaseNo As Integer
        Dim X As Double
        Dim Y As Double
        Dim Z As Double
        Dim Fx As Double
        Dim Fy As Double
        Dim Fz As Double
        Dim MomentX As Double
        Dim MomentY As Double
        Dim MomentZ As Double
    End Structure

    Structure strString
        Dim DummyInt As Integer

        Dim textValue As String

        Dim DummyInt2 As Integer

    End Structure




End Module
