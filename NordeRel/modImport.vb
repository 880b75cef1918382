' Holds shared import settings, unit constants and option flags, and builds maps from a Revit
' element's integer id to the list of meshed pieces that an S_AutoDeskModel reports for it. Each
' Get...MappingList sub first replaces its SortedDictionary with an empty one. It then collects
' candidate elements through RevitDBUtils.GetElementsOfClass and asks the model for that element's
' meshed pieces. It records an entry only when more than one piece comes back. Line elements are
' sorted into columns, beams or braces before the lookup, so each lands in the matching map. The
' private FindMeshed functions scan the model's own arrays by Revit unique id and return 1-based
' index arrays.
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.ApplicationServices
Imports System.Windows.Forms
Imports System.Collections.Generic

Partial Module modImport

    Friend Const RevitRelease As String = "2019.0"
    Friend Const ConstRevitBuild As String = "20180216_1515"
    Friend Const ProgramVersion As String = "2019.0"

    ''' <summary>
    ''' Compile-time switch; being a Const, code branching on it is fixed when the add-in is built.
    ''' </summary>
    Friend Const PROGRAMFORRELEASE As Boolean = True

    ''' <summary>
    ''' Created once when the module is first touched, so the same options form instance is shared
    ''' by every caller; the status form below is only declared and must be assigned before use.
    ''' </summary>
    Friend oForm As New frmOptions
    Friend sForm As FrmStatus

#Region " Unit Conversion "
    Friend Const ToMetricUnitWeight As Double = 0.010764
    Friend Const GravityAcceleration As Double = 32.174
    Friend Const OneKipInNewton As Double = 4448.222
    ''' <summary>
    ''' Feet per metre, the reciprocal of 0.3048.
    ''' </summary>
    Friend Const OneMeterInFeet As Double = 3.280839895013123
    ''' <summary>
    ''' Equals OneKipInNewton times OneMeterInFeet: 4448.222 × 3.28084 ≈ 14593.9.
    ''' </summary>
    Friend Const OneKipInKgFt As Double = 14593.904199475062
    Friend Const ToMetricStress As Double = 0.334554
    Friend Const ToImperialUnitWeight As Double = 6.365827
    ''' <summary>
    ''' Kilograms in one slug, the imperial mass unit that pairs with GravityAcceleration in ft/s².
    ''' </summary>
    Friend Const OneSlugInKilograms As Double = 14.5939
#End Region

#Region " Revit Language Settings "
    Friend CurrentRevitRelease As String
    Friend CurrentRevitBuild As String
    Friend CurrentRevitLanguage As LanguageType
    ''' <summary>
    ''' Distance tolerance in Revit's internal length unit (feet), used by FindLineTypeFromPts to
    ''' decide whether two coordinates are equal.
    ''' </summary>
    Friend Const Tolerance As Double = 0.01
    Friend Const RelMatPropTolerance As Double = 0.01
    Friend Const AbsMatPropTolerance As Double = 210152.2204724409
#End Region

    ''' <summary>
    ''' Defaults to 3; values 3 and 4 make line classification geometric rather than based on
    ''' StructuralType.
    ''' </summary>
    Friend EXRFileVersionNumber As Integer = 3

    Friend ColumnDeleteAndCreatedETABMeshedOnes As Boolean
    Friend BeamBraceDeleteAndCreatedETABMeshedOnes As Boolean
    Friend FloorDeleteAndCreatedETABMeshedOnes As Boolean
    Friend WallDeleteAndCreatedETABMeshedOnes As Boolean


    Private StructuralColumnWarning As Boolean = False
    Private StructuralBeamWarning As Boolean = False
    Private StructuralBraceWarning As Boolean = False

    Friend strCONCRETE_RECTANGULAR_COLUMN As String = "CONCRETE-RECTANGULAR-COLUMN"
    Friend strCONCRETE_ROUND_COLUMN As String = "CONCRETE-ROUND-COLUMN"
    Friend strCONCRETE_SQUARE_COLUMN As String = "CONCRETE-SQUARE-COLUMN"
    Friend strPRECAST_RECTANGULAR_COLUMN As String = "PRECAST-RECTANGULAR COLUMN"

    Friend strPRECAST_DOUBLE_TEE As String = "PRECAST-DOUBLE TEE"
    Friend strPRECAST_INVERTED_TEE As String = "PRECAST-INVERTED TEE"
    Friend strPRECAST_L_SHAPED_BEAM As String = "PRECAST-L SHAPED BEAM"
    Friend strPRECAST_RECTANGULAR_BEAM As String = "PRECAST-RECTANGULAR BEAM"
    Friend strCONCRETE_RECTANGULAR_BEAM As String = "CONCRETE-RECTANGULAR BEAM"
    Friend strPRECAST_SINGLE_TEE As String = "PRECAST-SINGLE TEE"
    Friend strPlate As String = "PLATE"
    Friend strRoundBar As String = "ROUND BAR"

    Friend strDEPTH As String = "DEPTH"
    Friend strWIDTH As String = "WIDTH"
    Friend strSTEM_WIDTH As String = "STEM WIDTH"
    Friend strSLAB_DEPTH As String = "SLAB DEPTH"
    Friend strTEE_WIDTH As String = "TEE WIDTH"
    Friend strSeat As String = "SEAT"
    Friend strLENGTH As String = "LENGTH"
    Friend strTHICKNESS As String = "THICKNESS"
    Friend strAngle As String = "ANGLE"


    Friend ImportWalls As Boolean
    Friend ImportGrids As Boolean
    Friend ImportFrames As Boolean
    Friend ImportFloors As Boolean
    Friend ImportOpenings As Boolean
    Friend ImportLoadCombos As Boolean
    Friend ImportPointLoads As Boolean
    Friend ImportLineLoads As Boolean
    Friend ImportAreaLoads As Boolean
    Friend ImportGeometry As Boolean
    Friend ImportDesigns As Boolean


    Friend NoEOpenings As Integer
    Private tmpNumberRevitOpenings As Integer

    ''' <summary>
    ''' Fills MappedColumns, MappedBeams and MappedBraces for family instances whose analytical
    ''' model is enabled and is one curve. Any exception ends the scan and is shown in a message
    ''' box, so the maps keep only the entries added before the failure.
    ''' </summary>
    Friend Sub GetRevitAndETABSLineMappingList(ByVal AutoDeskModel As modVer3.S_AutoDeskModel)
        MappedColumns = New SortedDictionary(Of Integer, modVer3.strMappingObject)
        MappedBeams = New SortedDictionary(Of Integer, modVer3.strMappingObject)
        MappedBraces = New SortedDictionary(Of Integer, modVer3.strMappingObject)
        Dim doc As Document = pApplication.ActiveUIDocument.Document

        ' DoRevitSelectedItemsOnly is passed through, so the candidate set follows that shared
        ' setting.
        Dim collector1 As ICollection(Of ElementId) = RevitDBUtils.GetElementsOfClass(GetType(FamilyInstance), DoRevitSelectedItemsOnly)

        Try
            For Each id As ElementId In collector1
                Dim addedFamilyInstance As FamilyInstance = TryCast(doc.GetElement(id), FamilyInstance)

                If Not addedFamilyInstance Is Nothing Then
                    Dim analyticalModel As Autodesk.Revit.DB.Structure.AnalyticalModel = addedFamilyInstance.GetAnalyticalModel()

                    ' Instances without an analytical model, with it disabled, or with a
                    ' multi-curve model are skipped and never mapped.
                    If Not analyticalModel Is Nothing AndAlso analyticalModel.IsEnabled() AndAlso analyticalModel.IsSingleCurve() Then
                        Dim StructuralType As Autodesk.Revit.DB.Structure.StructuralType

                        StructuralType = addedFamilyInstance.StructuralType

                        Dim Intype As Integer = 0
                        If EXRFileVersionNumber = 3 Or EXRFileVersionNumber = 4 Then
                            ' Only the first and last tessellated points are compared, so a curved
                            ' member is typed by its end points alone.
                            Dim ptList As New List(Of XYZ)(analyticalModel.GetCurve().Tessellate())
                            Intype = FindLineTypeFromPts(ptList(0), ptList((ptList.Count - 1)))
                        Else
                            ' Any other structural type leaves Intype at 0, which the later Select
                            ' matches to no map, so the element is dropped.
                            Select Case StructuralType
                                Case Autodesk.Revit.DB.Structure.StructuralType.Brace
                                    Intype = 3

                                Case Autodesk.Revit.DB.Structure.StructuralType.Beam
                                    Intype = 2

                                Case Autodesk.Revit.DB.Structure.StructuralType.Column
                                    Intype = 1

                            End Select
                        End If


                        Dim InetabsGUID As String = RetrieveETABSGUID(addedFamilyInstance, False)
                        Dim InetabsID As Integer = addedFamilyInstance.Id.IntegerValue
                        Dim InrevitUniqueId As String = addedFamilyInstance.UniqueId
                        ' The integer element id, the Revit unique id, the stored GUID and the
                        ' line type are all handed to the model for matching.
                        Dim ListOfMeshed As List(Of Integer) = AutoDeskModel.FindMeshedLines(InetabsID, InrevitUniqueId, InetabsGUID, Intype)
                        ' An element that maps to zero or one piece gets no entry.
                        If Not ListOfMeshed Is Nothing AndAlso ListOfMeshed.Count > 1 Then
                            Select Case Intype
                                Case 1
                                    ' Assignment through the indexer overwrites any earlier entry
                                    ' for the same id instead of throwing on a duplicate key.
                                    MappedColumns(InetabsID) = New modVer3.strMappingObject(ListOfMeshed)
                                Case 2
                                    MappedBeams(InetabsID) = New modVer3.strMappingObject(ListOfMeshed)
                                Case 3
                                    MappedBraces(InetabsID) = New modVer3.strMappingObject(ListOfMeshed)
                            End Select
                        End If
                    End If
                End If
            Next id
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Classifies a segment as 2 (beam) when its end heights match, 1 (column) when its plan
    ''' positions match, otherwise 3 (brace). For example, (0,0,10)→(20,0,10) gives 2,
    ''' (5,5,0)→(5,5,12) gives 1, and (0,0,0)→(10,0,10) gives 3. The horizontal test runs first, so
    ''' two coincident points count as a beam.
    ''' </summary>
    Private Function FindLineTypeFromPts(ByVal pt1 As XYZ, ByVal pt2 As XYZ) As Integer
        FindLineTypeFromPts = 0
        If Math.Abs(pt1.Z - pt2.Z) < Tolerance Then
            FindLineTypeFromPts = 2
        ElseIf Math.Abs(pt1.X - pt2.X) < Tolerance And Math.Abs(pt1.Y - pt2.Y) < Tolerance Then
            FindLineTypeFromPts = 1
        Else
            FindLineTypeFromPts = 3
        End If
    End Function

    ''' <summary>
    ''' Same pattern as the line mapping, but for floors and with no exception handler, so a failure
    ''' in the model lookup propagates to the caller with MappedFloors partly filled.
    ''' </summary>
    Friend Sub GetRevitAndETABSFloorMappingList(ByVal AutoDeskModel As modVer3.S_AutoDeskModel)
        MappedFloors = New SortedDictionary(Of Integer, modVer3.strMappingObject)
        Dim collector1 As ICollection(Of ElementId) = RevitDBUtils.GetElementsOfClass(GetType(Floor), DoRevitSelectedItemsOnly)
        Dim doc As Document = pApplication.ActiveUIDocument.Document
        For Each id As ElementId In collector1
            Dim floor As Floor = TryCast(doc.GetElement(id), Floor)
            If floor IsNot Nothing Then
                Dim InetabsGUID As String = RetrieveETABSGUID(floor, False)
                Dim Inetabsuniqueid As Integer = floor.Id.IntegerValue
                Dim ListOfMeshed As List(Of Integer) = AutoDeskModel.FindMeshedFloors(Inetabsuniqueid, floor.UniqueId, InetabsGUID)
                If Not ListOfMeshed Is Nothing AndAlso ListOfMeshed.Count > 1 Then
                    MappedFloors(Inetabsuniqueid) = New modVer3.strMappingObject(ListOfMeshed)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Wall counterpart of the floor mapping, with the same one-entry-per-id overwrite rule and no
    ''' local exception handling.
    ''' </summary>
    Friend Sub GetRevitAndETABSWallMappingList(ByVal AutoDeskModel As modVer3.S_AutoDeskModel)
        MappedWalls = New SortedDictionary(Of Integer, modVer3.strMappingObject)
        Dim collector1 As ICollection(Of ElementId) = RevitDBUtils.GetElementsOfClass(GetType(Wall), DoRevitSelectedItemsOnly)
        Dim doc As Document = pApplication.ActiveUIDocument.Document
        For Each id As ElementId In collector1
            Dim Wall As Wall = TryCast(doc.GetElement(id), Wall)
            If Wall IsNot Nothing Then
                Dim InetabsGUID As String = RetrieveETABSGUID(Wall, False)
                Dim Inetabsuniqueid As Integer = Wall.Id.IntegerValue
                Dim ListOfMeshed As List(Of Integer) = AutoDeskModel.FindMeshedWalls(Inetabsuniqueid, Wall.UniqueId, InetabsGUID)
                If Not ListOfMeshed Is Nothing AndAlso ListOfMeshed.Count > 1 Then
                    MappedWalls(Inetabsuniqueid) = New modVer3.strMappingObject(ListOfMeshed)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns an array whose slot 0 is unused and whose slots 1..n hold the 1-based indices into
    ''' RevitLines whose RevitGUID equals the given unique id. A unique id in deletedLinesUniqueIds
    ''' yields a one-slot array, meaning no matches.
    ''' </summary>
    Private Function FindMeshedLines(ByVal AutodeskModel As modVer3.S_AutoDeskModel, ByVal InLineRevitUniqueID As String) As Integer()
        Dim Lines() As Integer
        Dim Numberfound As Integer = 0
        If AutodeskModel.deletedLinesUniqueIds.Contains(InLineRevitUniqueID) Then
            ReDim Lines(0)
            Return Lines
        End If
        ' Starts with 101 slots. When the count reaches the upper bound, the array grows to count
        ' + 100, so at the 100th hit UBound 100 becomes 200.
        ReDim Lines(100)

        For k As Integer = 1 To AutodeskModel.NumberRevitLines
            If AutodeskModel.RevitLines(k).GUIDS.RevitGUID = InLineRevitUniqueID Then
                Numberfound = Numberfound + 1
                If UBound(Lines) <= Numberfound Then
                    ReDim Preserve Lines(Numberfound + 100)
                End If
                Lines(Numberfound) = k
            End If
        Next
        ' Trims to exactly Numberfound, so Length is always matches + 1 and a search with no hits
        ' returns just slot 0.
        ReDim Preserve Lines(Numberfound)
        Return Lines
    End Function
    ''' <summary>
    ''' Floor variant of the same scan, using deletedFloorsUniqueIds and RevitFloors with the same
    ''' 1-based result layout.
    ''' </summary>
    Private Function FindMeshedFloors(ByVal AutodeskModel As modVer3.S_AutoDeskModel, ByVal InFloorRevitUniqueID As String) As Integer()
        Dim Floors() As Integer
        Dim Numberfound As Integer = 0
        If AutodeskModel.deletedFloorsUniqueIds.Contains(InFloorRevitUniqueID) Then
            ReDim Floors(0)
            Return Floors
        End If
        ReDim Floors(100)

        ' Matching is by exact string equality on RevitGUID, so every meshed floor piece carrying
        ' the same unique id is collected in index order.
        For k As Integer = 1 To AutodeskModel.NumberRevitFloors
            If AutodeskModel.RevitFloors(k).GUIDS.RevitGUID = InFloorRevitUniqueID Then
                Numberfound = Numberfound + 1
                If UBound(Floors) <= Numberfound Then
                    ReDim Preserve Floors(Numberfound + 100)
                End If
                Floors(Numberfound) = k
            End If
        Next
        ReDim Preserve Floors(Numberfound)
        Return Floors
    End Function
    ''' <summary>
    ''' Wall variant of the same scan, using deletedWallsUniqueIds and RevitWalls. Slot 0 stays
    ''' empty and a deleted id returns a single empty slot.
    ''' </summary>
    Private Function FindMeshedWalls(ByVal AutodeskModel As modVer3.S_AutoDeskModel, ByVal InWallRevitUniqueID As String) As Integer()
        Dim Walls() As Integer
        Dim Numberfound As Integer = 0
        If AutodeskModel.deletedWallsUniqueIds.Contains(InWallRevitUniqueID) Then
            ReDim Walls(0)
            Return Walls
        End If
        ReDim Walls(100)

        For k As Integer = 1 To AutodeskModel.NumberRevitWalls
            If AutodeskModel.RevitWalls(k).GUIDS.RevitGUID = InWallRevitUniqueID Then
                Numberfound = Numberfound + 1
                If UBound(Walls) <= Numberfound Then
                    ReDim Preserve Walls(Numberfound + 100)
                End If
                Walls(Numberfound) = k
            End If
        Next
        ' After trimming, callers can loop from 1 to UBound to visit each matching wall index.
        ReDim Preserve Walls(Numberfound)
        Return Walls
    End Function
End Module
