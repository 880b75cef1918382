' Adds geometry helpers for the line (member), wall and floor records read into modVer3, plus a
' material record. For lines, the cross-section width and depth come from the Revit type chosen
' for the section when a lookup finds it, and otherwise from the section itself. The cardinal
' point then splits them either side of the member axis, and IsWithinEnvelope combines a padded
' bounding box with a box test in local coordinates. Wall and floor records keep 1-based
' coordinate and area arrays, so the loops skip slot 0. Walls rebuild their corners, distinct
' elevations and arc flags on every read and classify themselves as rectangular or vertical from
' those. Floors read their flags from special ID values and from X(0).
Option Explicit On

Imports CydeRenGeom
Imports Autodesk.Revit.DB

Partial Module modVer3
    Partial Public Structure rvtLines

        ''' <summary>
        ''' A nonzero width from the selected Revit type wins. Zero, which the lookup returns on any
        ''' miss or unknown line type, falls back to the section's own width. The property declares
        ''' no type, so it returns Object, which IsWithinEnvelope converts with CDbl.
        ''' </summary>
        Private ReadOnly Property GetWidth
            Get
                Dim width As Double = GetSelectedRevitSectionWidth()     '07 March 2017
                If width <> 0 Then Return width
                Return Section.GetWidth
            End Get
        End Property

        ''' <summary>
        ''' The signed left offset follows the cardinal point column: 1, 4 and 7 put the whole width
        ''' on the right (left 0), 2, 5 and 8 centre it, and 3, 6 and 9 put it on the left. Any
        ''' other value is treated as centred. Example: width 0.4 and point 3 give left -0.4 and
        ''' right 0.
        ''' </summary>
        Private ReadOnly Property GetWidthLeftOfCenterLine()
            Get
                Dim width As Double = GetWidth()
                Select Case GetCardinalPoint()
                    Case 1, 4, 7 : Return 0.0
                    Case 2, 5, 8 : Return -0.5 * width
                    Case 3, 6, 9 : Return -width
                    Case Else : Return -0.5 * width
                End Select
            End Get
        End Property

        ''' <summary>
        ''' Mirrors the left offset, so right minus left is always the full width; for width 0.4 and
        ''' point 5 this gives 0.2 against -0.2.
        ''' </summary>
        Private ReadOnly Property GetWidthRightOfCenterLine()
            Get
                Dim width As Double = GetWidth()
                Select Case GetCardinalPoint()
                    Case 1, 4, 7 : Return width
                    Case 2, 5, 8 : Return 0.5 * width
                    Case 3, 6, 9 : Return 0
                    Case Else : Return 0.5 * width
                End Select
            End Get
        End Property

        ''' <summary>
        ''' Columns (LineType 1) are looked up in the column dimension table, while beams (2) and
        ''' braces (3) both use the framing table, and the pair's Second holds the depth. A missing
        ''' section name, a missing type pair or any other line type all give 0.0, so a miss cannot
        ''' be told apart from a real zero depth.
        ''' </summary>
        Private Function GetSelectedRevitSectionDepth() As Double       '07 March 2017
            'get the depth of the selected Revit section (depends on the member type)
            'in the Revit project
            Select Case LineType
                Case 1
                    Dim columnStringPair As PairStrings
                    If SelectedColumnTypes.ContainsKey(Me.Section.Name) Then
                        columnStringPair = SelectedColumnTypes(Me.Section.Name)
                        If ProjectColumnFamilyTypeDimensions.ContainsKey(columnStringPair) Then
                            Return ProjectColumnFamilyTypeDimensions(columnStringPair).Second
                        End If
                    End If
                    Return 0.0
                Case 2
                    Dim beamStringPair As PairStrings
                    If SelectedBeamTypes.ContainsKey(Me.Section.Name) Then
                        beamStringPair = SelectedBeamTypes(Me.Section.Name)
                        If ProjectFramingFamilyTypeDimensions.ContainsKey(beamStringPair) Then
                            Return ProjectFramingFamilyTypeDimensions(beamStringPair).Second
                        End If
                    End If
                    Return 0.0
                Case 3
                    Dim braceStringPair As PairStrings
                    If SelectedBraceTypes.ContainsKey(Me.Section.Name) Then
                        braceStringPair = SelectedBraceTypes(Me.Section.Name)
                        If ProjectFramingFamilyTypeDimensions.ContainsKey(braceStringPair) Then
                            Return ProjectFramingFamilyTypeDimensions(braceStringPair).Second
                        End If
                    End If
                    Return 0.0
                Case Else
                    Return 0.0
            End Select
        End Function

        ''' <summary>
        ''' This uses the same lookups as the depth function but returns the width (First) instead of
        ''' the depth (Second). It likewise returns 0 on any miss.
        ''' </summary>
        Private Function GetSelectedRevitSectionWidth() As Double       '07 March 2017
            'get the width of the selected Revit section (depends on the member type)
            'in the Revit project
            Select Case LineType
                ' The codes 1, 2 and 3 are the values CheckLineType returns for vertical,
                ' horizontal and diagonal members. The result feeds GetWidth, where 0.0 means use
                ' the section's own width.
                Case 1
                    Dim columnStringPair As PairStrings
                    If SelectedColumnTypes.ContainsKey(Me.Section.Name) Then
                        columnStringPair = SelectedColumnTypes(Me.Section.Name)
                        If ProjectColumnFamilyTypeDimensions.ContainsKey(columnStringPair) Then
                            Return ProjectColumnFamilyTypeDimensions(columnStringPair).First
                        End If
                    End If
                    Return 0.0
                Case 2
                    Dim beamStringPair As PairStrings
                    If SelectedBeamTypes.ContainsKey(Me.Section.Name) Then
                        beamStringPair = SelectedBeamTypes(Me.Section.Name)
                        If ProjectFramingFamilyTypeDimensions.ContainsKey(beamStringPair) Then
                            Return ProjectFramingFamilyTypeDimensions(beamStringPair).First
                        End If
                    End If
                    Return 0.0
                Case 3
                    Dim braceStringPair As PairStrings
                    If SelectedBraceTypes.ContainsKey(Me.Section.Name) Then
                        braceStringPair = SelectedBraceTypes(Me.Section.Name)
                        If ProjectFramingFamilyTypeDimensions.ContainsKey(braceStringPair) Then
                            Return ProjectFramingFamilyTypeDimensions(braceStringPair).First
                        End If
                    End If
                    Return 0.0
                Case Else
                    Return 0.0
            End Select
        End Function

        ''' <summary>
        ''' The depth split follows the cardinal point row: 1, 2 and 3 put the full depth on the
        ''' positive side, 4, 5 and 6 centre it, and 7, 8 and 9 put it on the negative side. Other
        ''' values centre it. Example: depth 0.6 and point 8 give above 0 and below -0.6.
        ''' </summary>
        Private ReadOnly Property GetDepthAboveCenterLine()
            Get
                Dim depth As Double = GetDepth()
                Select Case GetCardinalPoint()
                    Case 1, 2, 3 : Return depth
                    Case 4, 5, 6 : Return 0.5 * depth
                    Case 7, 8, 9 : Return 0.0
                    Case Else : Return 0.5 * depth
                End Select
            End Get
        End Property

        ''' <summary>
        ''' Returns the signed negative-side limit, so above minus below is always the full depth.
        ''' </summary>
        Private ReadOnly Property GetDepthBelowCenterLine()
            Get
                Dim depth As Double = GetDepth()
                Select Case GetCardinalPoint()
                    Case 1, 2, 3 : Return 0.0
                    Case 4, 5, 6 : Return -0.5 * depth
                    Case 7, 8, 9 : Return -depth
                    Case Else : Return -0.5 * depth
                End Select
            End Get
        End Property

        ''' <summary>
        ''' Classifies a member from its end coordinates with a 0.01 tolerance: equal elevations
        ''' give 2 (horizontal), an equal plan position gives 1 (vertical), and anything else gives
        ''' 3 (diagonal). The elevation test runs first, so a zero-length member counts as
        ''' horizontal. Example: (0,0,0) to (0,0,3) gives 1, and (0,0,0) to (4,0,3) gives 3.
        ''' </summary>
        Public Shared Function CheckLineType(ByVal x1 As Double, ByVal y1 As Double, ByVal z1 As Double, ByVal x2 As Double, ByVal y2 As Double, ByVal z2 As Double) As Integer
            ' Every branch below overwrites this 0, so the result is always 1, 2 or 3.
            CheckLineType = 0
            '----- is this member horizontal
            If Math.Abs(z1 - z2) < 0.01 Then
                'horizontal
                CheckLineType = 2
            ElseIf Math.Abs(x1 - x2) < 0.01 And Math.Abs(y1 - y2) < 0.01 Then
                'vertical
                CheckLineType = 1
            Else
                'diagonal
                CheckLineType = 3
            End If
        End Function

        ''' <summary>
        ''' A two-stage test. A box around both node points, padded by the larger cross-section
        ''' dimension, rejects far points. Points that pass are moved into the member's local frame
        ''' and checked against the length and the cardinal-point extents, each with 0.01 slack.
        ''' </summary>
        Friend Function IsWithinEnvelope(ByVal pt As XYZ) As Boolean
            'true if this point is within the section
            '--- get a limit for the element
            Dim objLimit As udtObjectLimit = Nothing
            objLimit.initialize()
            objLimit.AddPoint(NodePoint1())
            objLimit.AddPoint(NodePoint2())
            ' --- offset the limit about cross-sectional dimension
            Dim width As Double = CDbl(GetWidth())
            Dim depth As Double = CDbl(GetDepth())
            Dim maxDim As Double = Math.Max(width, depth)
            ' This padded box is only a coarse prefilter; points it passes are still checked
            ' exactly in local coordinates below.
            objLimit.OffsetSides(maxDim)
            ' --- test if the point is within this limit
            If Not objLimit.isWithin(pt, 0.01) Then Return False
            ' --- the point is within a limit containing the element
            '     Is it in the section? (transform to local coordinates)
            Dim trf As Transform = GetGlobalToLocalTransform()
            Dim ptLocal As XYZ = trf.OfPoint(pt)
            ' Local X is the position along the member and must lie between 0 and GetLength, with
            ' 0.01 slack at each end.
            If ptLocal.X < -0.01 OrElse ptLocal.X > GetLength() + 0.01 Then Return False
            ' --- get depth and width of element. Get horizontal distances to local min/max
            Dim yBW As Double = CDbl(GetDepthAboveCenterLine())
            Dim yTW As Double = CDbl(GetDepthBelowCenterLine())
            Dim xLeft As Double = CDbl(GetWidthLeftOfCenterLine())
            Dim xRight As Double = CDbl(GetWidthRightOfCenterLine())
            ' --- see if point lies within
            Return ptLocal.Y <= yBW + 0.01 AndAlso ptLocal.Y >= yTW - 0.01 AndAlso _
                ptLocal.Z <= xRight + 0.01 AndAlso ptLocal.Z >= xLeft - 0.01
        End Function

    End Structure '----- end of Structure rvtLines

    ''' <summary>
    ''' Wall record with 1-based arrays: X, Y and Z hold NumberPoints corners from index 1, and
    ''' Areas(1) is the first area.
    ''' </summary>
    Public Structure rvtWalls
        Public GUIDS As StrGUIDS
        Public ID As Integer
        Public Name As String
        Public NumberPoints As Integer
        Public X() As Double
        Public Y() As Double
        Public Z() As Double
        Public Thickness As Double
        Public Section As rvtSection
        Public NumberAreas As Integer
        Public Areas() As rvtPlaneArea
        Public isFooting As Boolean

        Public MatNo As Integer

        Public IsOpening As Byte    'does not need to be a Boolean because rvt and REX don't keep separate lists of XXXs and openings

        ''' <summary>
        ''' For EXR file versions 3 and 4 an opening is marked by an ID of 9999 or -9999, and the
        ''' IsOpening byte is ignored. Other versions use only the byte, and any nonzero value means
        ''' an opening.
        ''' </summary>
        Public ReadOnly Property isOpeningProp() As Boolean
            Get
                If EXRFileVersionNumber = 3 Or EXRFileVersionNumber = 4 Then
                    Return Math.Abs(Me.ID) = 9999
                End If
                Return Me.IsOpening <> 0
            End Get
        End Property
        ''' <summary>
        ''' Returns -1 (True when converted to Boolean) or 0. Areas needs at least two slots because
        ''' index 0 is unused, so a length of 1 still counts as no area.
        ''' </summary>
        Public ReadOnly Property HasFirstArea() As Integer
            Get
                Return If(Me.Areas Is Nothing OrElse Me.Areas.Length < 2, 0, -1)
            End Get
        End Property
        Public ReadOnly Property FirstArea() As rvtPlaneArea
            Get
                If HasFirstArea Then
                    Return Me.Areas(1)
                Else
                    Return Nothing
                End If
            End Get
        End Property
        ''' <summary>
        ''' A wall is an arc wall when exactly two vertices of its first area carry a positive arc
        ''' number. arcNo must hold an entry for every 1-based vertex, otherwise the wall is not an
        ''' arc. Example: arc numbers 2, 2, 0, 0 at vertices 1 to 4 give two arc vertices and True;
        ''' three flagged vertices give False.
        ''' </summary>
        Public ReadOnly Property isArcWall() As Boolean
            Get
                If Not HasFirstArea Then Return False
                Dim area As rvtPlaneArea = FirstArea()      'the first and only area (1-BASED)
                If area.arcNo.Count < area.NumberPoints + 1 Then Return False
                Dim arcVertices As Integer = 0
                For i As Integer = 1 To area.NumberPoints
                    If area.arcNo(i) > 0 Then arcVertices += 1
                Next
                Return (arcVertices = 2)
            End Get
        End Property

        ''' <summary>
        ''' does this 'rvtWall' item represent a rectangle (I think i mean
        ''' any rectangle, including non-planar ones)?
        ''' </summary>
        Public ReadOnly Property isRectangularWall() As Boolean
            Get
                ' A rectangle here has four straight corners on two elevations that share only two
                ' plan positions under cPoint2dCompare.
                If NumberPoints <> 4 Then Return False
                If elevations.Count <> 2 Then Return False
                If isArcWall Then Return False

                'so, far so good, only two elevations, exactly four corner points
                'now make sure of exactly two distinct corners in plan
                Dim corners2d As New SortedSet(Of XYZ)(New cPoint2dCompare())
                For Each pt As XYZ In corners
                    corners2d.Add(pt)
                Next
                If corners2d.Count <> 2 Then Return False

                Return True
            End Get
        End Property

        ''' <summary>
        ''' does this 'rvtWall' item represent a wall (vertical plane) whose 
        ''' %corners.Count% is bigger than 2 and whose corners all lie,
        ''' within %mergeTolerance%, in one vertical plane?
        ''' </summary>
        Public ReadOnly Property isVerticalWall() As Boolean
            Get
                ' Each read of corners builds a new list, so it is read once and held here.
                Dim wallCorners As List(Of XYZ) = corners
                Dim cornerCount As Integer = wallCorners.Count
                If cornerCount <= 2 Then Return False
                '
                Dim pt0 As New XYZ(wallCorners.Item(0).X, wallCorners.Item(0).Y, 0.0)
                ' Finds the corner farthest in plan from the first. A later corner replaces the
                ' current one only when it is farther by more than mergeTolerance, so near-ties
                ' keep the earlier index.
                Dim nextIndex As Integer = 0        'zero-based
                Dim maxDistanceFromFirst As Double = 0.0
                Dim maxIndex As Integer = -1
                For Each pt As XYZ In wallCorners
                    Dim dist As Double = (New XYZ(pt.X - pt0.X, pt.Y - pt0.Y, 0)).GetLength()
                    If dist > maxDistanceFromFirst + cPoint2dCompare.mergeTolerance Then
                        maxDistanceFromFirst = dist
                        maxIndex = nextIndex
                    End If
                    nextIndex += 1
                Next
                '
                If maxIndex = -1 Then Return False
                '
                Dim normal As New XYZ(wallCorners.Item(maxIndex).Y - pt0.Y, pt0.X - wallCorners.Item(maxIndex).X, 0.0)   'horizontal in x-y
                normal = normal.Normalize()
                For Each pt As XYZ In wallCorners
                    ' Each corner's plan offset from the first must lie within mergeTolerance of
                    ' that plane; elevation plays no part.
                    If Math.Abs((New XYZ(pt.X - pt0.X, pt.Y - pt0.Y, 0.0)).DotProduct(normal)) > cPoint2dCompare.mergeTolerance Then Return False
                Next
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Scans the 1-based Z values for the lowest and highest, keeping the first index on ties.
        ''' It then looks at the two neighbours of each around the closed outline: zClosestToMin is
        ''' the lower neighbour of the minimum and zClosestToMax the higher neighbour of the
        ''' maximum. Example: Z = 0, 0, 3, 3 puts the minimum at point 1, whose neighbours 4 (3) and
        ''' 2 (0) give 0, and the maximum at point 3, whose neighbours 2 (0) and 4 (3) give 3.
        ''' NumberPoints must be at least 1.
        ''' </summary>
        Public Sub GetMinMaxElevations(ByRef zMin As Double, ByRef zMax As Double, ByRef zClosestToMin As Double, ByRef zClosestToMax As Double) 'assuming only one elevation for each point (with coordinates) in the 'layer'
            zMin = Z(1)
            Dim zMinIndex As Integer = 1
            zMax = Z(1)
            Dim zMaxIndex As Integer = 1
            zClosestToMin = Z(1)
            zClosestToMax = Z(1)
            For i As Integer = 1 To NumberPoints
                If Z(i) < zMin Then zMin = Z(i) : zMinIndex = i
                If Z(i) > zMax Then zMax = Z(i) : zMaxIndex = i
            Next

            ' Wraps around, so point 1's previous neighbour is the last point and the last point's
            ' next neighbour is point 1.
            Dim prevIndex As Integer = If(zMinIndex = 1, NumberPoints, zMinIndex - 1)
            Dim nextIndex As Integer = If(zMinIndex = NumberPoints, 1, zMinIndex + 1)
            zClosestToMin = If(Z(prevIndex) < Z(nextIndex), Z(prevIndex), Z(nextIndex))

            prevIndex = If(zMaxIndex = 1, NumberPoints, zMaxIndex - 1)
            nextIndex = If(zMaxIndex = NumberPoints, 1, zMaxIndex + 1)
            zClosestToMax = If(Z(prevIndex) > Z(nextIndex), Z(prevIndex), Z(nextIndex))

        End Sub

        ''' <summary>
        ''' Takes the first plan point in cPoint2dCompare order and places it at the lowest
        ''' elevation. The end point property takes the last plan point, so both ends share zMin.
        ''' </summary>
        Public ReadOnly Property rectangularWallStartPoint() As XYZ   'for walls whose %corners% collection contains only two distinct points
            Get
                Dim zMin, zMax, zClosestToMin, zClosestToMax As Double
                GetMinMaxElevations(zMin, zMax, zClosestToMin, zClosestToMax)
                Dim corners2d As New SortedSet(Of XYZ)(New cPoint2dCompare())
                For Each pt As XYZ In corners
                    corners2d.Add(pt)
                Next

                Return New XYZ(corners2d.First().X, corners2d.First().Y, zMin)
            End Get
        End Property
        Public ReadOnly Property rectangularWallEndPoint() As XYZ
            Get
                Dim zMin, zMax, zClosestToMin, zClosestToMax As Double
                GetMinMaxElevations(zMin, zMax, zClosestToMin, zClosestToMax)
                Dim corners2d As New SortedSet(Of XYZ)(New cPoint2dCompare())
                For Each pt As XYZ In corners
                    corners2d.Add(pt)
                Next

                Return New XYZ(corners2d.Last().X, corners2d.Last().Y, zMin)
            End Get
        End Property
        ''' <summary>
        ''' Maps each arc vertex's elevation to its arc number, sorted by elevation, and returns the
        ''' number at the lowest elevation. A vertex at the same Z as an earlier one overwrites its
        ''' entry. No first area or no arc vertex gives 0.
        ''' </summary>
        Public ReadOnly Property lowestArcNo() As Integer
            Get
                Dim orderedArcNos As New SortedDictionary(Of Double, Integer)
                For i As Integer = 1 To NumberPoints
                    Dim arcNoValue As Integer = If(HasFirstArea, Areas(1).arcNo(i), 0)
                    If arcNoValue > 0 Then orderedArcNos(Z(i)) = arcNoValue
                Next
                Return If(orderedArcNos.Count <= 0, 0, orderedArcNos.First.Value)
            End Get
        End Property

        Public ReadOnly Property elevations() As SortedSet(Of Double)
            Get
                ' cLevelElevCompare decides which elevations are equal, so values it rates the
                ' same count once; isRectangularWall relies on this count.
                Dim result As New SortedSet(Of Double)(New cLevelElevCompare())
                For i As Integer = 1 To NumberPoints
                    result.Add(Z(i))
                Next
                Return result
            End Get
        End Property
        Public ReadOnly Property corners() As List(Of XYZ)
            Get
                ' Index 0 of the coordinate arrays is skipped. The list is rebuilt on every read,
                ' so changes to it do not reach X, Y or Z.
                Dim result As New List(Of XYZ)
                For i As Integer = 1 To NumberPoints      '1-based
                    Dim pt As New XYZ(X(i), Y(i), Z(i))
                    result.Add(pt)
                Next
                Return result
            End Get
        End Property

    End Structure

    ''' <summary>
    ''' Floor record with the same 1-based layout; X(0) also serves as a flag slot read by IsOpening
    ''' and IsSloped.
    ''' </summary>
    Public Structure rvtFloors
        Public GUIDS As StrGUIDS
        Public ID As Integer
        Public Name As String
        Public NumberPoints As Integer
        Public X() As Double
        Public y() As Double
        Public z() As Double
        Public Thickness As Double
        Public Section As rvtSection
        Public NumberAreas As Integer
        Public Areas() As rvtPlaneArea
        Public Width As Double
        Public Length As Double
        Public Depth As Double

        Public MatNo As Integer

        ''' <summary>
        ''' An opening is marked by ID 9998 or -9998 or by X(0) = 9998. Or evaluates every operand,
        ''' so X must be allocated with a slot 0 even when the ID already matches.
        ''' </summary>
        Public ReadOnly Property IsOpening() As Boolean
            Get
                Return (ID = 9998 Or ID = -9998 Or _
                    X(0) = 9998)
            End Get
        End Property
        ''' <summary>
        ''' The same scheme with 9999 marks a sloped floor.
        ''' </summary>
        Public ReadOnly Property IsSloped() As Boolean
            Get
                Return (ID = 9999 Or ID = -9999 Or _
                    X(0) = 9999)
            End Get
        End Property

        ''' <summary>
        ''' Any negative ID counts, including the -9998 and -9999 markers.
        ''' </summary>
        Public ReadOnly Property Ver3NotPreviouslyInRevit() As Boolean
            Get
                Return ID < 0
            End Get
        End Property

        ''' <summary>
        ''' Returns Areas(1) only when slot 1 exists; with no Areas array or a single slot it
        ''' returns Nothing.
        ''' </summary>
        Public ReadOnly Property FirstArea() As rvtPlaneArea     'usually (almost always) there is only one planar shape
            Get
                If (Areas IsNot Nothing) AndAlso (Areas.Length >= 2) Then Return Areas(1)
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' A deck section is recognised only by having six parameters.
        ''' </summary>
        Public ReadOnly Property isDeck() As Boolean
            Get
                Return Section.NumberParameters = 6
            End Get
        End Property

        ''' <summary>
        ''' Deck floors add the section parameter at index 2 to the slab thickness. Example:
        ''' thickness 0.15 and Parameters(2).DValue 0.05 give 0.2.
        ''' </summary>
        Public ReadOnly Property TotalThickness() As Double
            Get
                Dim thickness_temp As Double = Me.Thickness
                If Section.NumberParameters = 6 Then thickness_temp += Section.Parameters(2).DValue
                Return thickness_temp
            End Get
        End Property
    End Structure

    ''' <summary>
    ''' Material record whose array fields stay Nothing until Initialize runs, so call it before
    ''' writing to them.
    ''' </summary>
    Public Structure rvtMaterials
        Public GUIDS As StrGUIDS
        '----- material
        Public ID As Integer
        Public MaterialName As String
        Public MaterialType As Integer 'CSidb document says material type does not exist
        Public YoungsModulus() As Double
        Public PoissonModulus() As Double
        Public ShearModulus() As Double
        Public ThermalExpCoeff() As Double
        Public UnitWeight As Double
        Public DampingRatio As Double
        Public BendingReinforcement As Double
        Public ShearReinforcement As Double
        '--- additional values for concrete
        Public ResistanceCalcStrength As Double
        Public Behaviour As Integer
        Public ConcreteCompression As Double
        Public ConcreteLightWeight As Double
        Public ConcreteShearStrengthReduction As Double
        Public SteelMinimumYieldStress As Double
        Public SteelMinimumTensileStrength As Double
        Public SteelReductionFactor As Double

        Public Sub Initialize()
            ID = 0
            MaterialName = ""
            MaterialType = 0
            ' ReDim(3) gives four elements, indices 0 to 3, and discards any previous values.
            ReDim YoungsModulus(3)
            ReDim PoissonModulus(3)
            ReDim ShearModulus(3)
            ReDim ThermalExpCoeff(3)
            UnitWeight = 0.0
            DampingRatio = 0.0
            BendingReinforcement = 0.0
            ShearReinforcement = 0.0
            '----- additional concrete settings
            ResistanceCalcStrength = 0.0
            Behaviour = 0
            ConcreteCompression = 0.0
            ConcreteLightWeight = 0.0
            ConcreteShearStrengthReduction = 0.0
            SteelMinimumYieldStress = 0.0
            SteelMinimumTensileStrength = 0.0
            SteelReductionFactor = 0.0
        End Sub
    End Structure

End Module
