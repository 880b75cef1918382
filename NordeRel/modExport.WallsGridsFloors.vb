Option Strict Off
Option Explicit On

Imports Autodesk.Revit.DB.Structure
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.ExtensibleStorage

Partial Module modExport
    '   Get Wall information
    Private Function ExportOneWall(ByVal Wallx As Wall) As Boolean
        'returns true for successfull export
        Dim analytMod As AnalyticalModel = Wallx.GetAnalyticalModel()
        ' export only walls that are enabled for analytical modee
        If (analytMod Is Nothing OrElse Not analytMod.IsEnabled()) Then
            ' Walls without an enabled analytical model are skipped before any counter or XML
            ' element changes.
            ExportOneWall = False
            Exit Function
        End If
        'create a new Wall element 
        XMLMainElementAdd("Wall", "2", 0, Nothing, Nothing)
        'record a new wall 
        NumberRevitProjectWalls = NumberRevitProjectWalls + 1
        ' The counter and the XML element are already advanced when the Try starts. A wall that
        ' fails below gives its count back. RevitProjectWalls is not resized here and must
        ' already hold this index.
        Try
            'prepare data structures to hold data
            With RevitProjectWalls(NumberRevitProjectWalls)
                Dim i As Integer
                Dim p As Integer
                'get identification information 
                .GUIDS.RevitGUID = Wallx.UniqueId
                .ID = Wallx.Id.IntegerValue
                .Name = Wallx.Name

                .GUIDS.ETABSGUID = RetrieveETABSGUID(Wallx)
                'get boundary geometry of each wall
                Dim analyticalCurves As IList(Of Curve) = analytMod.GetCurves(AnalyticalCurveType.ActiveCurves)
                Dim dMinZ As Double
                Dim dMaxZ As Double
                Dim crv As Curve
                Dim ptStart As XYZ
                ' NumberPoints is the curve count, not the number of points stored in the areas.
                .NumberPoints = analyticalCurves.Count
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()
                '   cycle through all the closed/open loops and record each vertex and radii
                .X = New Double(analyticalCurves.Count) {}

                '   Note on coordinates
                '   Revit arrays of doubles start at  zero
                '   ETABS arrays of vertices start at 1
                '   Therefore the coordinate arrays' extent is analyticalCurves.Count
                '   arrays of coordinates and radii start at zer0
                .Y = New Double(analyticalCurves.Count) {}
                .Z = New Double(analyticalCurves.Count) {}
                '   go through all the (rounded) corners of this wall
                Dim ptend As XYZ
                Dim Areas As Integer
                Dim PointsWall As Integer
                Dim nArcno As Integer
                .Thickness = Wallx.Width
                Areas = 0
                PointsWall = 0
                Dim XinitialPoint As Double
                Dim YinitialPoint As Double
                Dim ZinitialPoint As Double
                For i = 0 To analyticalCurves.Count - 1
                    crv = analyticalCurves(i)
                    ptStart = crv.GetEndPoint(0)
                    ' Slot i + 1 holds the start of curve i. With four curves, X(1) to X(4) are
                    ' filled and X(0) stays unused.
                    .X(i + 1) = ptStart.X
                    .Y(i + 1) = ptStart.Y
                    .Z(i + 1) = ptStart.Z

                    'for each curve segment save end point and curve type (arc or line)
                    If PointsWall = 0 Then
                        Areas = Areas + 1
                        ReDim Preserve .Areas(Areas)
                        .NumberAreas = Areas
                        XinitialPoint = ptStart.X
                        YinitialPoint = ptStart.Y
                        ZinitialPoint = ptStart.Z
                    End If
                    ptend = crv.GetEndPoint(1)

                    If TypeOf crv Is Line Or TypeOf crv Is Arc Then
                        ' Lines and arcs each add their start and their end, so shared corners are
                        ' stored twice. A closed loop of four lines gives eight points.
                        .Areas(Areas).NumberPoints += 2
                        ' The arrays are grown to PointsWall + 2 before PointsWall is advanced
                        ' twice, so the end point lands exactly on the new upper bound.
                        ReDim Preserve .Areas(Areas).Ptx(PointsWall + 2)
                        ReDim Preserve .Areas(Areas).Pty(PointsWall + 2)
                        ReDim Preserve .Areas(Areas).Ptz(PointsWall + 2)
                        ReDim Preserve .Areas(Areas).arcNo(PointsWall + 2)
                        PointsWall = PointsWall + 1
                        If TypeOf crv Is Arc Then
                            Dim ArcX As Arc = TryCast(crv, Arc)
                            nArcno = ExportOneArc(ArcX)
                            ' The start point carries the arc number, or 0 for a line, and the end
                            ' point is marked -1 below.
                            .Areas(Areas).arcNo(PointsWall) = nArcno
                        Else
                            .Areas(Areas).arcNo(PointsWall) = 0
                        End If

                        .Areas(Areas).Ptx(PointsWall) = ptStart.X
                        .Areas(Areas).Pty(PointsWall) = ptStart.Y
                        .Areas(Areas).Ptz(PointsWall) = ptStart.Z
                        ' Only the very first point of the first area seeds the Z range; every
                        ' later point widens it.
                        If Areas = 1 And PointsWall = 1 Then
                            'get the min pw max z of the enclosing region 
                            SetWallMinZAndMaxZ(ptStart, dMinZ, dMaxZ)
                        Else
                            ReSetWallMinZAndMaxZ(ptStart, dMinZ, dMaxZ)
                        End If


                        PointsWall = PointsWall + 1
                        .Areas(Areas).Ptx(PointsWall) = ptend.X
                        .Areas(Areas).Pty(PointsWall) = ptend.Y
                        .Areas(Areas).Ptz(PointsWall) = ptend.Z
                        .Areas(Areas).arcNo(PointsWall) = -1
                        ReSetWallMinZAndMaxZ(ptend, dMinZ, dMaxZ)
                    Else
                        ' if crv is not a line tessellate to a ploygonal line
                        Dim polygon As IList(Of XYZ) = New List(Of XYZ)(crv.Tessellate())
                        Dim NoPonListW As Integer = polygon.Count
                        .Areas(Areas).NumberPoints += NoPonListW
                        ReDim Preserve .Areas(Areas).Ptx(PointsWall + NoPonListW)
                        ReDim Preserve .Areas(Areas).Pty(PointsWall + NoPonListW)
                        ReDim Preserve .Areas(Areas).Ptz(PointsWall + NoPonListW)
                        ReDim Preserve .Areas(Areas).arcNo(PointsWall + NoPonListW)
                        For p = 0 To polygon.Count - 1
                            PointsWall = PointsWall + 1
                            .Areas(Areas).Ptx(PointsWall) = polygon.Item(p).X
                            .Areas(Areas).Pty(PointsWall) = polygon.Item(p).Y
                            .Areas(Areas).Ptz(PointsWall) = polygon.Item(p).Z
                            ' Tessellated points carry 0 on the first point and -1 on the rest,
                            ' since no arc number applies.
                            If p > 0 Then
                                .Areas(Areas).arcNo(PointsWall) = -1
                            Else
                                .Areas(Areas).arcNo(PointsWall) = 0
                            End If

                            If Areas = 1 And PointsWall = 1 Then
                                'get the min pw max z of the enclosing region 
                                SetWallMinZAndMaxZ(polygon(p), dMinZ, dMaxZ)
                            Else
                                ReSetWallMinZAndMaxZ(polygon(p), dMinZ, dMaxZ)
                            End If
                        Next p
                    End If
                    'store the information contained in polygon


                    If SamePoints(XinitialPoint, YinitialPoint, ZinitialPoint, ptend.X, ptend.Y, ptend.Z) Then
                        PointsWall = 0
                    End If
                Next i
                '
                If Math.Abs(dMaxZ - dMinZ) * 12 > 0.1 Then
                    .isFooting = False
                Else
                    .isFooting = True
                End If

                'get thickness 
                RevitProjectWalls(NumberRevitProjectWalls).Thickness = Wallx.Width
                'get material 
                RevitProjectWalls(NumberRevitProjectWalls).Section.Name = If(Wallx.WallType Is Nothing, "", Wallx.WallType.Name)
                ' The entry is passed ByRef, so the layer data is written into the stored wall
                ' record.
                ExportWallLayers(Wallx, RevitProjectWalls(NumberRevitProjectWalls))
            End With

        Catch ex As Exception
            ' A failure is logged as a warning and reported as False, and the progress line is
            ' then not updated.
            Call AddWarning(ex.Message, Wallx.Id.IntegerValue, "export wall")
            NumberRevitProjectWalls = NumberRevitProjectWalls - 1
            Return False
        End Try

        '   Show activity
        If NumberRevitProjectWalls = 1 Or NumberRevitProjectWalls Mod 5 = 0 Or NumberRevitProjectWalls = MaxRevitWalls Then
            sForm.lstActivity.Items.Item(5) = "  Total Walls Processed...(" & Trim(Str(NumberRevitProjectWalls)) & "/" & Trim(Str(MaxRevitWalls)) & ")"
            sForm.lstActivity.Refresh()
        End If
        ExportOneWall = True
    End Function

    ''' <summary>
    ''' Lookup order is the 2018 storage schema first. The 2013 schema is tried next, but only when
    ''' lookForExtendedIf2013 is set. The "ETABS GUID" text parameter comes last.
    ''' </summary>
    Friend Function RetrieveETABSGUID(Elem As Element, Optional lookForExtendedIf2013 As Boolean = False) As String
        'look for extended storage
        'if not found look for text parameter
        Try
            Dim schema As Schema = RevitDBUtils.GetCydeRen2018GuidSchema(False)
            Dim entity As Entity = If(schema IsNot Nothing, Elem.GetEntity(schema), Nothing)
            Dim ETABSGuid As String = Nothing
            If entity IsNot Nothing AndAlso entity.Schema IsNot Nothing Then 'check if there is any extended data attached to this element
                ETABSGuid = entity.Get(Of String)(schema.GetField("ETABSGuid"))
                Dim uniqueID As String = entity.Get(Of String)(schema.GetField("RevitUniqueId"))
                ' A stored GUID is accepted only when the stored RevitUniqueId matches this
                ' element. On a mismatch an empty string is returned and the "ETABS GUID"
                ' parameter is not consulted.
                Return If(Elem.UniqueId = uniqueID, ETABSGuid, "")
            Else
                If lookForExtendedIf2013 Then
                    Dim schemaFor2013 As Schema = RevitDBUtils.GetCydeRen2013GuidSchema()
                    Dim entityFor2013 As Entity = If(schemaFor2013 IsNot Nothing, Elem.GetEntity(schemaFor2013), Nothing)
                    If entityFor2013 IsNot Nothing AndAlso entityFor2013.Schema IsNot Nothing Then
                        ETABSGuid = entityFor2013.Get(Of String)(schemaFor2013.GetField("ETABSGuid"))
                    End If
                    If Not String.IsNullOrEmpty(ETABSGuid) Then
                        Return ETABSGuid
                    Else
                        Dim param As Parameter = Elem.LookupParameter("ETABS GUID")
                        Return If(param IsNot Nothing, param.AsString, "")
                    End If

                Else
                    Dim param As Parameter = Elem.LookupParameter("ETABS GUID")
                    Return If(param IsNot Nothing, param.AsString, "")
                End If
            End If
        Catch ex As Exception
            ' Any exception from the schema lookups drops to the text parameter. An exception from
            ' LookupParameter itself is not caught here.
            Dim param As Parameter = Elem.LookupParameter("ETABS GUID")
            Return If(param IsNot Nothing, param.AsString, "")
        End Try
    End Function
    '   SetCaptionAndEcentricty
    '       ground floors are set at -10,000
    '   For a wall that intersect only the bottom region:
    '       allows to produce a thin wall that does not display
    Private Sub SetWallMinZAndMaxZ(pt As XYZ, ByRef minz As Double, ByRef MaxZ As Double)
        ' Both bounds start at the first point's Z so that the later Min and Max calls have a real
        ' starting value.
        minz = pt.Z
        MaxZ = pt.Z
    End Sub
    '   SetCaptionAndEcentricty
    '       ground floors are set at -10,000
    '   ReSetCaptionAndEcentricty
    '       ground floors are ignored
    Private Sub ReSetWallMinZAndMaxZ(pt As XYZ, ByRef minz As Double, ByRef MaxZ As Double)
        minz = Math.Min(pt.Z, minz)
        MaxZ = Math.Max(pt.Z, MaxZ)
    End Sub

    Private Sub ExportWallLayers(ByVal Wallx As Wall, ByRef aRvtWall As rvtWalls)
        'get information on the layers 
        Dim wType As WallType = Wallx.WallType
        Dim CompoundStr As CompoundStructure = Nothing

        If Not Wallx Is Nothing Then
            CompoundStr = wType.GetCompoundStructure
        End If

        Dim layers As IList(Of CompoundStructureLayer) = Nothing
        If Not CompoundStr Is Nothing Then
            'get structural layers from elem structure
            layers = CompoundStr.GetLayers()
        End If

        ' With no layers, slots 0 and 1 are still allocated and NumberLayers is 0. Readers
        ' indexing slot 1 then find a zero entry instead of a missing array.
        If layers Is Nothing OrElse layers.Count = 0 Then
            ' this is a material without layers
            ' add a default concrete layer
            aRvtWall.Section.NumberLayers = 0
            aRvtWall.Section.LayerMaterialID = New Integer(1) {}
            aRvtWall.Section.LayerThickness = New Double(1) {}
            Exit Sub
        End If

        'find the layer with the greatest width.
        'this layer will be defined later as the layer for which to export the material
        Dim indexOfMaxWidthLayer As Integer = RevitDBUtils.GetIndexOfThickestLayer(layers)

        Dim iNoLayers As Integer = layers.Count
        aRvtWall.Section.NumberLayers = iNoLayers
        '   Every layer has two materials: one at the left one at the left side
        '   the layers are identified as negative as they are associated with the left and the right 
        ReDim aRvtWall.Section.LayerMaterialID(iNoLayers)
        ReDim aRvtWall.Section.LayerThickness(iNoLayers)
        For iLayerIndex As Integer = 0 To iNoLayers - 1
            Dim layer As CompoundStructureLayer = layers(iLayerIndex)
            aRvtWall.Section.LayerThickness(iLayerIndex + 1) = layer.Width
            Dim bExportedLayerMaterial As Boolean = False
            Dim idMaterial As Integer = layer.MaterialId.IntegerValue 'idMaterial could be a number less then -1
            'export the material of the layer with the greatest with only; every other layer in the wall uses the same material
            If iLayerIndex <> indexOfMaxWidthLayer Then
                ' it is not the default layer.
                ' only one of the layers has the material in the wall.
                'all other layers in the wall should get the same genaric concrete, for ETABS
                aRvtWall.Section.LayerMaterialID(iLayerIndex + 1) = -1
                bExportedLayerMaterial = True
            Else
                '  it is the default layer. set the material to the one of the wall
                If layer.MaterialId.IntegerValue > -1 Then
                    ' with valid material
                    aRvtWall.Section.LayerMaterialID(iLayerIndex + 1) = layer.MaterialId.IntegerValue 'idMaterial
                    Try
                        ' export the material of the structural layer
                        ' export it only the first it is encountered (does not work with html file)
                        ' the ExportOneMaterial routine takes care of tracking what was exported
                        ' before. If a material was exported already there is no export.
                        ExportOneMaterialFromFloor(layer.MaterialId)
                        ' The flag is set only if the export call returns normally. If it throws,
                        ' the layer keeps the id written above, and the fallback below may replace
                        ' it.
                        bExportedLayerMaterial = True
                    Catch ex As Exception
                    End Try
                End If
            End If
            If bExportedLayerMaterial = False And iLayerIndex = indexOfMaxWidthLayer Then
                'The function above o get the material of the structural layer
                'structural layer does not carry this material or a valid one
                'Another situation exits in Revit when the material is not carried by every structural layer
                'In this case the material is carried bu every element of the wall element
                Try
                    Dim materialIds As ICollection(Of ElementId) = Wallx.GetMaterialIds(False)
                    ' The fallback takes the wall material at the same position as the thickest
                    ' layer. If the collection is shorter, the layer keeps whatever id it already
                    ' has.
                    If materialIds IsNot Nothing AndAlso iLayerIndex < materialIds.Count Then
                        Dim idWallMaterial As ElementId = materialIds.ElementAt(iLayerIndex)
                        Dim materialWall As Material
                        Dim wallMaterialType As StructuralAssetClass = Nothing
                        materialWall = TryCast(pApplication.ActiveUIDocument.Document.GetElement(idWallMaterial), Material)
                        If materialWall IsNot Nothing Then
                            wallMaterialType = GetMaterialType(materialWall)
                        End If
                        ' Comparing with Nothing tests the enum's zero value, which is also what
                        ' remains when the id does not resolve to a Material.
                        If wallMaterialType = StructuralAssetClass.Generic Or wallMaterialType = Nothing Then
                            materialWall = Wallx.Category.Material
                            wallMaterialType = GetMaterialType(materialWall)
                        End If
                        If wallMaterialType = StructuralAssetClass.Generic Or wallMaterialType = Nothing Then
                            Call AddWarning("", Wallx.Id.IntegerValue, "Other material (by category) is assigned to wall")
                        End If
                        ' If materialWall is Nothing here, the exception is swallowed by the Catch
                        ' below and the layer keeps its earlier id.
                        aRvtWall.Section.LayerMaterialID(iLayerIndex + 1) = materialWall.Id.IntegerValue
                        ExportOneMaterialFromFloor(materialWall.Id)
                        bExportedLayerMaterial = True
                    End If
                Catch ex As Exception

                End Try
            End If
        Next iLayerIndex
    End Sub

    Private Function ExortOneGrid(ByRef gridx As Grid) As Boolean
        'returns true for successfull export
        If gridx Is Nothing Then
            ' A missing grid returns False before the counter or XML element changes. Grids are
            ' not checked for an analytical model.
            ExortOneGrid = False
            Exit Function
        End If
        'record a new grid 
        'create a new Grid element 
        XMLMainElementAdd("Grid", "3", 0, Nothing, Nothing)
        NumberRevitProjectGrids = NumberRevitProjectGrids + 1
        Try
            'prepare data structures to hold data
            With RevitProjectGrids(NumberRevitProjectGrids)
                'get identification information 
                .GUIDS.RevitGUID = gridx.UniqueId
                .GUIDS.ETABSGUID = RetrieveETABSGUID(gridx)
                .ID = gridx.Id.IntegerValue
                .Name = gridx.Name
                'get if the grid is arced or linear
                .IsCurved = CByte(gridx.IsCurved)
                'we dup[licate grid line is they are curved. THe first has a small arc, the second has a large arc with negative radiius
                'get the point on the grid (left side)
                .StartPointX = gridx.Curve.GetEndPoint(0).X
                .StartPointY = gridx.Curve.GetEndPoint(0).Y
                .StartPointZ = gridx.Curve.GetEndPoint(0).Z
                'End point
                .EndPointX = gridx.Curve.GetEndPoint(1).X
                .EndPointY = gridx.Curve.GetEndPoint(1).Y
                .EndPointZ = gridx.Curve.GetEndPoint(1).Z
                Dim gridCurve As Curve = gridx.Curve
                If TypeOf gridCurve Is Arc Then
                    Dim ArcX As Arc = DirectCast(gridCurve, Arc)
                    ' For arced grids arcNo is the number returned by ExportOneArc; straight grids
                    ' get 0.
                    .arcNo = ExportOneArc(ArcX)
                Else
                    .arcNo = 0
                End If

            End With
        Catch ex As Exception
            Call AddWarning(ex.Message, gridx.Id.IntegerValue, "export grid line")
            NumberRevitProjectGrids = NumberRevitProjectGrids - 1
            Return False
        End Try

        '   Show activity
        sForm.lstActivity.Items.Item(3) = "  Total Grids Processed...(" & Trim(Str(NumberRevitProjectGrids)) & "/" & Trim(Str(MaxRevitGrids)) & ")"
        ' Unlike the wall progress line, slot 3 is rewritten for every grid.
        sForm.lstActivity.Refresh()


        ExortOneGrid = True
    End Function

    '   Get Floor information
    Private Function ExportOneFloor(ByVal Floor As Floor) As Boolean
        'returns true for successfull export
        If Floor Is Nothing Then
            ExportOneFloor = False
            Exit Function
        End If
        '8/31/2015
        Dim analytMod As AnalyticalModel = Floor.GetAnalyticalModel()
        ' export only floors that are enabled for analytical modee
        If (analytMod Is Nothing OrElse Not analytMod.IsEnabled()) Then
            ExportOneFloor = False
            Exit Function
        End If

        '   record a new floor 
        'create a new Floor element 
        XMLMainElementAdd("Floor", "4", 0, Nothing, Nothing)
        NumberRevitProjectFloors = NumberRevitProjectFloors + 1
        Try
            ' A floor type without a compound structure makes these calls throw, which ends in the
            ' Catch with a warning and False.
            Dim CompoundStr As CompoundStructure = Floor.FloorType.GetCompoundStructure()
            Dim layers As IList(Of CompoundStructureLayer) = CompoundStr.GetLayers()
            Dim iNumberLayers As Integer = layers.Count

            'prepare data structures to hold data
            Dim i As Integer
            Dim layer As CompoundStructureLayer
            With RevitProjectFloors(NumberRevitProjectFloors)
                'get identification information 
                .GUIDS.RevitGUID = Floor.UniqueId
                .ID = Floor.Id.IntegerValue
                .Name = Floor.Name

                .GUIDS.ETABSGUID = RetrieveETABSGUID(Floor)
                'get boundary geometry of each floor
                Dim analyticalCurves As IList(Of Curve) = analytMod.GetCurves(AnalyticalCurveType.ActiveCurves)
                SetFloorArea(RevitProjectFloors(NumberRevitProjectFloors), analyticalCurves)
                .Section.Name = Floor.FloorType.Name
                .Section.ID = Floor.FloorType.Id.IntegerValue
                .Section.NumberLayers = iNumberLayers
                ' With no layers, two slots are still allocated, as in the wall case.
                If .Section.NumberLayers > 0 Then
                    ReDim .Section.LayerMaterialID(iNumberLayers)
                    ReDim .Section.LayerThickness(iNumberLayers)
                Else
                    ReDim .Section.LayerMaterialID(1)
                    ReDim .Section.LayerThickness(1)
                End If
                'find the layer with the greatest width.
                'this layer will be defined later as the layer for which to export the  material
                Dim indexOfMaxWidthLayer As Integer = RevitDBUtils.GetIndexOfThickestLayer(layers)

                For i = 0 To iNumberLayers - 1
                    layer = layers(i)
                    ' A missing layer is stored as zero thickness with material -1.
                    If layer Is Nothing Then
                        .Section.LayerThickness(i + 1) = 0.0
                        .Section.LayerMaterialID(i + 1) = -1
                    Else
                        ExportOneFloorLayerParameters(i + 1, layer, .Section)
                        .Section.LayerThickness(i + 1) = layer.Width
                        Dim bExportedLayerMaterial As Boolean = False
                        Dim idMaterial As Integer = layer.MaterialId.IntegerValue
                        If i <> indexOfMaxWidthLayer Then
                            ' it is not the default layer.
                            ' only one of the layers has the material in the floor.
                            'all other layers in the floor should get the same genaric concrete, for ETABS
                            .Section.LayerMaterialID(i + 1) = -1
                            bExportedLayerMaterial = True
                        Else
                            '  it is the default layer. set the material to the one of the floor
                            If layer.MaterialId.IntegerValue > -1 Then
                                ' with valid material
                                .Section.LayerMaterialID(i + 1) = layer.MaterialId.IntegerValue 'idMaterial
                                Try
                                    ' export the material of the structural layer
                                    ' export it only the first it is encountered (does not work with html file)
                                    ' the ExportOneMaterial routine takes care of tracking what was exported
                                    ' before. If a material was exported already there is no export.
                                    ExportOneMaterialFromFloor(layer.MaterialId)
                                    bExportedLayerMaterial = True
                                Catch ex As Exception
                                End Try
                            End If
                        End If
                        If bExportedLayerMaterial = False And i = indexOfMaxWidthLayer Then
                            'The function above o get the material of the structural layer
                            'structural layer does not carry this material or a valid one
                            'Another situation exits in Revit when the material is not carried by every structural layer
                            'In this case the material is carried bu every element of the floor element
                            Try
                                Dim materialIds As ICollection(Of ElementId) = Floor.GetMaterialIds(False)
                                If materialIds IsNot Nothing AndAlso i < materialIds.Count Then
                                    Dim idWallMaterial As ElementId = materialIds.ElementAt(i)
                                    Dim materialWall As Material
                                    Dim wallMaterialType As StructuralAssetClass = Nothing
                                    materialWall = TryCast(pApplication.ActiveUIDocument.Document.GetElement(idWallMaterial), Material)
                                    If materialWall IsNot Nothing Then
                                        wallMaterialType = GetMaterialType(materialWall)
                                    End If
                                    If wallMaterialType = StructuralAssetClass.Generic Or wallMaterialType = Nothing Then
                                        materialWall = Floor.Category.Material
                                        wallMaterialType = GetMaterialType(materialWall)
                                    End If
                                    If wallMaterialType = StructuralAssetClass.Generic Or wallMaterialType = Nothing Then
                                        Call AddWarning("", Floor.Id.IntegerValue, "Other material (by category) is assigned to floor")
                                    End If
                                    .Section.LayerMaterialID(i + 1) = materialWall.Id.IntegerValue
                                    ExportOneMaterialFromFloor(materialWall.Id)
                                    bExportedLayerMaterial = True
                                End If
                            Catch ex As Exception

                            End Try
                        End If
                    End If
                Next i
                ' .Thickness takes the floor thickness parameter in Revit internal feet. It is left
                ' unchanged when the floor has no such parameter.
                Dim parameterLength As Parameter = Floor.Parameter(BuiltInParameter.FLOOR_ATTR_THICKNESS_PARAM)
                If Not parameterLength Is Nothing Then .Thickness = parameterLength.AsDouble
            End With
        Catch ex As Exception
            Call AddWarning(ex.Message, Floor.Id.IntegerValue, "export floor")
            NumberRevitProjectFloors = NumberRevitProjectFloors - 1
            Return False
        End Try

        '   Show activity
        If NumberRevitProjectFloors <= MaxRevitFloors Then
            sForm.lstActivity.Items.Item(6) = "  Total Floors Processed...(" & Trim(Str(NumberRevitProjectFloors)) & "/" & Trim(Str(MaxRevitFloors)) & ")"
            sForm.lstActivity.Refresh()
        End If
        ExportOneFloor = True
    End Function

    ''' <summary>
    ''' Curves may arrive with mixed directions. Each one is oriented so that its start meets the
    ''' previous end within 0.01 ft, and a new area begins each time the path returns to the loop
    ''' origin.
    ''' </summary>
    Private Sub SetFloorArea(ByRef aFloor As rvtFloors, ByVal curves As IList(Of Curve))
        'build a close loop floor boundary; assume that the last point has the coordinates of the xthe first one
        aFloor.NumberPoints = curves.Count
        ReDim aFloor.X(aFloor.NumberPoints)
        ReDim aFloor.y(aFloor.NumberPoints)
        ReDim aFloor.z(aFloor.NumberPoints)
        Dim origin As XYZ = New XYZ(0, 0, 0)
        Dim j As Integer = 0
        Dim areas As Integer = 0
        Dim startPoint As XYZ = New XYZ(0, 0, 0)
        Dim EndPoint As XYZ = New XYZ(0, 0, 0)
        ' X, y and z are 1-based: curve i - 1 supplies slot i, so slot 0 stays unused.
        For i As Integer = 1 To curves.Count
            Dim curve As Curve = curves(i - 1)
            If j = 0 Then
                ' find first curve.
                ' if in case of a wall corner affected by the Revit bug, the walls are considered in the order (anticlock)
                ' first wall0, wall1, wall2
                Dim curveNext As Curve = If(i < curves.Count, curves(i), Nothing)
                Dim iCurve1 As Integer = 0
                Dim iCurve2 As Integer = 0
                If Not CurvesCommonEnds(curve, curveNext, iCurve1, iCurve2) Then
                    ' A loop start with no common end is skipped. X(i) keeps zero, j stays 0, and
                    ' the next curve is tried as the start instead.
                    Continue For
                End If
                ' iCurve1 is the end touching the next curve, so the start is the other end: 0
                ' gives 1 and 1 gives 0.
                startPoint = curve.GetEndPoint((iCurve1 + 1) Mod 2)
                EndPoint = curve.GetEndPoint(iCurve1)
            Else
                ' Only end 0 is tested. Any curve whose end 0 is not near the previous end is
                ' taken as reversed.
                If SameDBXYZs(curve.GetEndPoint(0), EndPoint, 0.01) Then
                    startPoint = curve.GetEndPoint(0)
                    EndPoint = curve.GetEndPoint(1)
                Else
                    startPoint = curve.GetEndPoint(1)
                    EndPoint = curve.GetEndPoint(0)
                End If
            End If
            aFloor.X(i) = startPoint.X
            aFloor.y(i) = startPoint.Y
            aFloor.z(i) = startPoint.Z
            If j = 0 Then
                areas = areas + 1
                ReDim Preserve aFloor.Areas(areas)
                aFloor.NumberAreas = areas
                origin = startPoint

            End If

            Dim ArcNoW As Integer = 0
            Dim polygon As IList(Of XYZ) = Nothing
            If TypeOf curve Is Arc Then
                ArcNoW = ExportOneArc(TryCast(curve, Arc))
                ' An arc is stored by its two end points only, with its arc number on the first
                ' point.
                polygon = New List(Of XYZ) From {startPoint, EndPoint}
            Else
                'find if there is an arc
                'revit 2009 does not need this code
                Dim tessellated As List(Of XYZ) = New List(Of XYZ)(curve.Tessellate())
                If Not SameDBXYZs(curve.GetEndPoint(0), startPoint, 0.01) Then
                    tessellated.Reverse()
                End If
                polygon = tessellated
            End If
            For n As Integer = 0 To polygon.Count - 1
                ' j counts points within the current area and the arrays grow by one per point, so
                ' ends shared between curves appear twice.
                j += 1
                'polyloop is the information contained in each polyline
                aFloor.Areas(areas).NumberPoints = j
                ReDim Preserve aFloor.Areas(areas).Ptx(j)
                ReDim Preserve aFloor.Areas(areas).Pty(j)
                ReDim Preserve aFloor.Areas(areas).Ptz(j)
                ReDim Preserve aFloor.Areas(areas).arcNo(j)

                aFloor.Areas(areas).Ptx(j) = polygon(n).X
                aFloor.Areas(areas).Pty(j) = polygon(n).Y
                aFloor.Areas(areas).Ptz(j) = polygon(n).Z
                If n > 0 Then
                    ' The first point of a curve carries the arc number, or 0 for a line; the last
                    ' point carries 0 and interior points -1. A line tessellated to two points
                    ' stores 0 and 0.
                    aFloor.Areas(areas).arcNo(j) = If(n = polygon.Count - 1, 0, -1)
                Else
                    aFloor.Areas(areas).arcNo(j) = ArcNoW
                End If
            Next n
            ' the parrallel wall art different and cannot be identified by the coordinates
            If SameDBXYZs(origin, EndPoint, 0.01) Then
                j = 0
            End If
        Next i
    End Sub


End Module
