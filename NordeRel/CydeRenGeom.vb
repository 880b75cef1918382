' Geometry helpers over Revit data: bounding extents of coordinate arrays, polygon area and
' plane-coefficient math, tolerance-based point and curve matching, and comparers that let sorted
' sets merge nearly equal points, elevations, grades and deck profiles. ConnectAreaCurves uses
' CurvesCommonEnds and SameDBXYZs to chain a curve list into closed loops. SameCurveLocation hands
' arc checks to SameArcLocation, and both report a displacement vector when the endpoints fail to
' match. The corner functions re-sort points with cPoint2dCompare and take their Z from
' GetLowestZElevation. Most point tests use a tolerance of 0.01 on each axis rather than a
' distance.
Imports Autodesk.Revit.DB

Friend Module CydeRenGeom


    ''' <summary>
    ''' The arrays are read from index 1 to Tot, so index 0 is ignored. The first point seeds all
    ''' six limits and later points only widen them. If Tot is 0 the freshly initialized limits come
    ''' back unchanged. An exception, such as an array shorter than Tot, is logged as a warning and
    ''' the limits gathered so far are returned.
    ''' </summary>
    Friend Function FillLimit(ByVal Tot As Integer, ByVal X() As Double, ByVal y() As Double, ByVal z() As Double) As udtObjectLimit
        Dim i As Integer
        Dim ol As udtObjectLimit = New udtObjectLimit
        ol.initialize()
        Try
            For i = 1 To Tot
                If i = 1 Then
                    ol.xmax = X(i)
                    ol.xmin = X(i)
                    ol.ymax = y(i)
                    ol.ymin = y(i)
                    ol.zmax = z(i)
                    ol.zmin = z(i)
                Else
                    If (ol.xmin > X(i)) Then ol.xmin = X(i)
                    If (ol.xmax < X(i)) Then ol.xmax = X(i)
                    If (ol.ymin > y(i)) Then ol.ymin = y(i)
                    If (ol.ymax < y(i)) Then ol.ymax = y(i)
                    If (ol.zmin > z(i)) Then ol.zmin = z(i)
                    If (ol.zmax < z(i)) Then ol.zmax = z(i)
                End If
            Next i
        Catch ex As Exception
            modLogFile.AddWarning(ex.Message, 0, "retrieve ZenleLix object extents")
        End Try

        Return ol
    End Function


    ''' <summary>
    ''' Tests the four endpoint pairings in a fixed order and stops at the first match, so a curve
    ''' pair that touches at both ends reports only the first pairing found. i1 and i2 are written
    ''' only when True is returned.
    ''' </summary>
    Friend Function CurvesCommonEnds(ByVal curve1 As Curve, ByVal curve2 As Curve,
                                     ByRef i1 As Integer, ByRef i2 As Integer) As Boolean
        If curve1 Is Nothing Or curve2 Is Nothing Then Return False
        Dim ptDet1 As XYZ = curve1.GetEndPoint(0)
        Dim ptDet2 As XYZ = curve1.GetEndPoint(1)
        Dim ptCol1 As XYZ = curve2.GetEndPoint(0)
        Dim ptCol2 As XYZ = curve2.GetEndPoint(1)

        If SameDBXYZs(ptDet1, ptCol1, 0.01) Then
            i1 = 0 : i2 = 0 : Return True
        ElseIf SameDBXYZs(ptDet1, ptCol2, 0.01) Then
            i1 = 0 : i2 = 1 : Return True
        ElseIf SameDBXYZs(ptDet2, ptCol1, 0.01) Then
            i1 = 1 : i2 = 0 : Return True
        ElseIf SameDBXYZs(ptDet2, ptCol2, 0.01) Then
            i1 = 1 : i2 = 1 : Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Builds closed loops from curves listed in traversal order. Each entry keeps the curve
    ''' together with the endpoint the walk enters it from, so curves drawn backwards are still
    ''' chained correctly.
    ''' </summary>
    Friend Function ConnectAreaCurves(ByVal curves As IList(Of Curve)) As List(Of List(Of CurveAndStartPoint))
        Dim cvs As List(Of CurveAndStartPoint)
        Dim pt0 As XYZ = New XYZ(0, 0, 0)
        Dim iCount As Integer = 0
        Dim ptDet1 As XYZ = New XYZ(0, 0, 0)
        Dim ptDet2 As XYZ = New XYZ(0, 0, 0)
        Dim csp As CurveAndStartPoint

        Dim ptsAndCurves As List(Of List(Of CurveAndStartPoint)) = New List(Of List(Of CurveAndStartPoint))

        cvs = New List(Of CurveAndStartPoint)

        For i = 0 To curves.Count - 1
            Dim cv As Curve = curves(i)
            ' At the start of a loop, the curve's direction is fixed by the next curve: the shared
            ' end becomes the exit point and the other end becomes the start. A curve whose
            ' successor shares no end, including the last curve in the list, is skipped and never
            ' added.
            If (iCount = 0) Then
                Dim cvNext As Curve =
                    If(i < curves.Count - 1, curves(i + 1), Nothing)

                Dim end1 As Integer = 0
                Dim end2 As Integer = 0
                If Not CurvesCommonEnds(cv, cvNext, end1, end2) Then Continue For
                ptDet1 = cv.GetEndPoint((end1 + 1) Mod 2)
                ptDet2 = cv.GetEndPoint(end1)
            Else
                ' Inside a loop, endpoint 1 is taken as the entry whenever endpoint 0 fails to
                ' match the previous exit. Endpoint 1 itself is not checked.
                If SameDBXYZs(cv.GetEndPoint(0), ptDet2, 0.01) Then
                    ptDet1 = cv.GetEndPoint(0)
                    ptDet2 = cv.GetEndPoint(1)
                Else
                    ptDet1 = cv.GetEndPoint(1)
                    ptDet2 = cv.GetEndPoint(0)
                End If
            End If

            If (iCount = 0) Then
                cvs = New List(Of CurveAndStartPoint)
                ptsAndCurves.Add(cvs)
                pt0 = ptDet1
            End If

            csp = New CurveAndStartPoint(cv, ptDet1)
            cvs.Add(csp)

            iCount = iCount + 1
            ' The loop closes when the exit returns to the loop's start point. Resetting iCount
            ' makes the next curve open a new list. For example, four lines of a square close
            ' after the fourth line, giving one list of four entries.
            If (SameDBXYZs(pt0, ptDet2, 0.01)) Then iCount = 0

        Next i
        Return ptsAndCurves
    End Function
    ''' <summary>
    ''' Cofactor expansion along the first row. Each argument group is one row of the 3x3 matrix.
    ''' </summary>
    Private Function FindDeterminant(ByVal a11 As Double, ByVal a12 As Double, ByVal a13 As Double, _
                                     ByVal b21 As Double, ByVal b22 As Double, ByVal b23 As Double, _
                                     ByVal c31 As Double, ByVal c32 As Double, ByVal c33 As Double) As Double
        FindDeterminant = 0.0 + a11 * (b22 * c33 - b23 * c32) - a12 * (b21 * c33 - b23 * c31) + _
        a13 * (b21 * c32 - b22 * c31)
    End Function
    ''' <summary>
    ''' Solves a*x + b*y + c*z = h through three points by Cramer's rule, with each numerator
    ''' swapping the h column in for x, y or z. Example: the points (1,0,0) with h=2, (0,1,0) with
    ''' h=3 and (0,0,1) with h=4 give d=1 and a=2, b=3, c=4.
    ''' </summary>
    Friend Sub SolveForLoadingCoeff(ByVal xi As Double, ByVal yi As Double, ByVal zi As Double, ByVal hi As Double, _
                            ByVal xj As Double, ByVal yj As Double, ByVal zj As Double, ByVal hj As Double, _
                            ByVal xk As Double, ByVal yk As Double, ByVal zk As Double, ByVal hk As Double, _
                            ByRef a As Double, ByRef b As Double, ByRef c As Double)

        Dim d As Double = FindDeterminant(xi, yi, zi, xj, yj, zj, xk, yk, zk)
        ' For a singular system, such as coplanar points through the origin, the sub exits early
        ' and a, b and c keep whatever values the caller passed in.
        If d = 0 Then Exit Sub
        Dim da As Double = FindDeterminant(hi, yi, zi, hj, yj, zj, hk, yk, zk)
        Dim db As Double = FindDeterminant(xi, hi, zi, xj, hj, zj, xk, hk, zk)
        Dim dc As Double = FindDeterminant(xi, yi, hi, xj, yj, hj, xk, yk, hk)

        a = da / d : b = db / d : c = dc / d
    End Sub

    ''' <summary>
    ''' Sums the cross products of consecutive vertex vectors (1-based, wrapping from n back to 1).
    ''' The area is half the length of that sum. Example: the unit square (0,0),(1,0),(1,1),(0,1)
    ''' sums to (0,0,2), so the area is 1. The result is unsigned whatever the winding.
    ''' </summary>
    Friend Function PolygonArea3D(ByVal n As Integer, ByVal X() As Double, ByVal y() As Double, ByVal z() As Double) As Double
        Dim x1 As Double, y1 As Double, z1 As Double
        Dim mag As Double, x2 As Double, y2 As Double, z2 As Double
        Dim xp As Double, yp As Double, zp As Double
        Dim m As Integer, mNext As Integer, AreaVect() As Double

        ReDim AreaVect(3)

        AreaVect(1) = 0.0# : AreaVect(2) = 0.0# : AreaVect(3) = 0.0#

        For m = 1 To n
            x1 = X(m) : y1 = y(m) : z1 = z(m)
            If (m < n) Then : mNext = m + 1 : Else : mNext = 1 : End If
            x2 = X(mNext) : y2 = y(mNext) : z2 = z(mNext)

            Call cross3D(x1, y1, z1, x2, y2, z2, xp, yp, zp)

            AreaVect(1) = AreaVect(1) + xp
            AreaVect(2) = AreaVect(2) + yp
            AreaVect(3) = AreaVect(3) + zp
        Next m

        mag = Math.Sqrt(AreaVect(1) ^ 2 + AreaVect(2) ^ 2 + AreaVect(3) ^ 2)

        If (mag <> 0.0#) Then
            AreaVect(1) = AreaVect(1) / mag
            AreaVect(2) = AreaVect(2) / mag
            AreaVect(3) = AreaVect(3) / mag
        Else
            AreaVect(1) = 1.0#
            AreaVect(2) = 0.0#
            AreaVect(3) = 0.0#
        End If

        PolygonArea3D = 0.5# * mag
        Return PolygonArea3D
    End Function
    Private Sub cross3D(ByVal x1 As Double, ByVal y1 As Double, ByVal z1 As Double, _
                        ByVal x2 As Double, ByVal y2 As Double, ByVal z2 As Double, _
                        ByRef x3 As Double, ByRef y3 As Double, ByRef z3 As Double)

        x3 = y1 * z2 - z1 * y2
        y3 = z1 * x2 - x1 * z2
        z3 = x1 * y2 - y1 * x2
    End Sub
    Friend Function SamePoints(ByVal x1 As Double, ByVal y1 As Double, ByVal z1 As Double, _
                               ByVal x2 As Double, ByVal y2 As Double, ByVal z2 As Double) As Boolean
        Dim d As Double
        ' Euclidean distance with a strict bound, unlike SameDBXYZs, which tests each axis
        ' separately.
        d = Math.Sqrt((x2 - x1) ^ 2 + (y2 - y1) ^ 2 + (z2 - z1) ^ 2)
        If (d < 1.0E-06) Then
            SamePoints = True
        Else
            SamePoints = False
        End If
        Return SamePoints

    End Function
    ''' <summary>
    ''' Each axis is tested on its own, with the bound included. Points 0.01 apart on all three axes
    ''' therefore still match, although they are about 0.0173 apart in distance.
    ''' </summary>
    Friend Function SameDBXYZs(ByVal pt1 As XYZ, ByVal pt2 As XYZ, ByVal tol As Double) As Boolean
        Return (Math.Abs(pt1.X - pt2.X) <= tol AndAlso
                Math.Abs(pt1.Y - pt2.Y) <= tol AndAlso
                Math.Abs(pt1.Z - pt2.Z) <= tol)
    End Function
    ''' <summary>
    ''' Signed area of the closed polygon projected onto normal. It is positive when the corners
    ''' wind counterclockwise about normal and is scaled by the length of normal. Example: the unit
    ''' square counterclockwise with normal (0,0,1) gives 1, and the reverse order gives -1. An
    ''' empty list gives 0.
    ''' </summary>
    Friend Function OrientedArea(ByVal corners As List(Of XYZ), ByVal normal As XYZ) As Double
        Dim sum As Double = 0.0
        For i = 0 To corners.Count - 1
            Dim j = (i + 1) Mod corners.Count
            Dim pi As XYZ = corners(i)
            Dim pj As XYZ = corners(j)
            Dim vij As XYZ = pi.CrossProduct(pj)
            sum += 0.5 * (normal.DotProduct(vij))
        Next
        Return sum
    End Function
    ''' <summary>
    ''' Matches a Revit line or arc to ZenleLix endpoints in either direction, within 0.01 per axis.
    ''' displacement is written only on some False results; a type mismatch or an exception returns
    ''' False without writing it.
    ''' </summary>
    Friend Function SameCurveLocation(ByVal AutodeskModel As modVer3.S_AutoDeskModel, ByVal rc As Curve,
                                      ByVal csipt1 As XYZ, ByVal csipt2 As XYZ, ByVal arcNo As Integer,
                                      ByRef reversed As Boolean, ByRef displacement As XYZ) As Boolean

        Try
            If rc Is Nothing Then Return False
            If Not (TypeOf rc Is Line Or TypeOf rc Is Arc) Then Return False
            Dim pt1 As XYZ = rc.GetEndPoint(0)
            Dim pt2 As XYZ = rc.GetEndPoint(1)
            Dim sameDir As Boolean =
                SameDBXYZs(pt1, csipt1, 0.01) AndAlso SameDBXYZs(pt2, csipt2, 0.01)
            Dim revDir As Boolean =
                SameDBXYZs(pt2, csipt1, 0.01) AndAlso SameDBXYZs(pt1, csipt2, 0.01)

            If Not sameDir AndAlso Not revDir Then
                ' With no endpoint match, displacement moves the Revit midpoint onto the other
                ' midpoint. If the midpoints already agree, for example a chord of different
                ' length or a rotated one, it uses the start-point offset instead.
                Dim ptM As XYZ = MidPointXYZ(pt1, pt2)
                Dim csiptM As XYZ = MidPointXYZ(csipt1, csipt2)
                If Not SameDBXYZs(ptM, csiptM, 0.01) Then
                    displacement = csiptM - ptM
                Else
                    displacement = csipt1 - pt1
                End If
                Return False
            End If

            ' reversed is written only after the endpoints have matched.
            reversed = revDir
            ' arcNo greater than 0 marks an arc entry, so a Line paired with an arc entry or an
            ' Arc paired with arcNo 0 is rejected. The arc data is then fetched from RevitArcs by
            ' arcNo.
            If (TypeOf rc Is Line And arcNo > 0) _
               Or (TypeOf rc Is Arc And arcNo = 0) Then Return False
            If TypeOf rc Is Line Then Return True
            If TypeOf rc Is Arc Then Return SameArcLocation(rc, AutodeskModel.RevitArcs(arcNo), displacement)
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function
    Friend Function SameArcLocation(ByVal rc As Curve, ByVal zenlelixArc As modVer3.rvtArcs,
                                    ByRef displacement As XYZ) As Boolean
        If Not (TypeOf rc Is Arc) Then Return False
        Try
            Dim rta As Arc = TryCast(rc, Arc)

            Dim csipt1 As XYZ = zenlelixArc.StartPoint
            Dim csipt2 As XYZ = zenlelixArc.EndPoint

            Dim pt1 As XYZ = rc.GetEndPoint(0)
            Dim pt2 As XYZ = rc.GetEndPoint(1)
            Dim sameDir As Boolean =
                SameDBXYZs(pt1, csipt1, 0.01) AndAlso SameDBXYZs(pt2, csipt2, 0.01)
            Dim revDir As Boolean =
                SameDBXYZs(pt2, csipt1, 0.01) AndAlso SameDBXYZs(pt1, csipt2, 0.01)

            ' Repeats the endpoint test of SameCurveLocation, so this can also be called directly
            ' with arc data.
            If Not sameDir AndAlso Not revDir Then
                Dim ptM As XYZ = MidPointXYZ(pt1, pt2)
                Dim csiptM As XYZ = MidPointXYZ(csipt1, csipt2)
                If Not SameDBXYZs(ptM, csiptM, 0.01) Then
                    displacement = csiptM - ptM
                Else
                    displacement = csipt1 - pt1
                End If
                Return False
            End If

            Dim rtaCenter As XYZ = rta.Center
            Dim zenlelixCenter As XYZ = zenlelixArc.CenterPoint
            ' Matching ends with a different center means a different arc through the same two
            ' points. displacement then moves the Revit center onto the other center.
            If Not SameDBXYZs(rtaCenter, zenlelixCenter, 0.01) Then
                displacement = zenlelixCenter - rtaCenter
                Return False
            End If

            Dim rtaNormal As XYZ = rta.Normal
            Dim zenlelixNormal As XYZ = zenlelixArc.NormalVector

            ' An arc with swapped ends and an opposite normal traces the same path, so a reversed
            ' match needs a negative dot product. When both ends coincide, sameDir and revDir are
            ' both True and sameDir decides.
            Dim sameOrientation As Boolean =
                If(sameDir, rtaNormal.DotProduct(zenlelixNormal) > 0.0, rtaNormal.DotProduct(zenlelixNormal) < 0.0)

            ' On an orientation mismatch the chord vector from start to end is returned as
            ' displacement.
            If Not sameOrientation Then displacement = pt2 - pt1
            Return sameOrientation

        Catch ex As Exception
            Return False
        End Try

    End Function
    Friend Function GetLowerLeftCorner(ByVal corners As SortedSet(Of XYZ)) As XYZ
        If corners Is Nothing OrElse corners.Count = 0 Then Return Nothing

        ' The Z of the result is the lowest Z among all corners, not the Z of the chosen corner.
        Dim zElev As Double = GetLowestZElevation(corners)

        ' Re-sorting with cPoint2dCompare orders by X and then Y and drops points within 1/120 in
        ' plan. First is then the smallest X, with the smallest Y among ties.
        Dim planeCorners = New SortedSet(Of XYZ)(New cPoint2dCompare)
        For Each pt In corners
            planeCorners.Add(pt)
        Next

        Return New XYZ(planeCorners.First.X, planeCorners.First.Y, zElev)
    End Function
    Friend Function GetUpperRightCorner(ByVal corners As SortedSet(Of XYZ)) As XYZ
        If corners Is Nothing OrElse corners.Count = 0 Then Return Nothing

        Dim zElev As Double = GetLowestZElevation(corners)

        Dim planeCorners = New SortedSet(Of XYZ)(New cPoint2dCompare)
        For Each pt In corners
            planeCorners.Add(pt)
        Next

        ' Last is the largest X, with the largest Y among ties. Z is again the lowest elevation of
        ' the set.
        Return New XYZ(planeCorners.Last.X, planeCorners.Last.Y, zElev)
    End Function
    Private Function GetLowestZElevation(ByVal corners As SortedSet(Of XYZ)) As Double
        If corners Is Nothing OrElse corners.Count = 0 Then Return 0.0

        ' A nullable holds the running minimum so the first point seeds it, with no sentinel value
        ' needed.
        Dim dRet As Double? = Nothing
        For Each pt In corners
            If Not dRet.HasValue Then
                dRet = pt.Z
            Else
                dRet = Math.Min(pt.Z, dRet.Value)
            End If
        Next
        Return If(dRet.HasValue, dRet.Value, 0)
    End Function
    ''' <summary>
    ''' Orders points by X, then Y, then Z. Coordinates within mTolerance count as equal, so a
    ''' SortedSet using this comparer keeps only one of the points that agree on all three axes.
    ''' Example with tolerance 0.01: (0,0,0) against (0.005,5,0) has equal X and a smaller Y, giving
    ''' -1.
    ''' </summary>
    Class DBXYZCompare
        Inherits Comparer(Of XYZ)

        Private mTolerance As Double

        Friend Sub New(ByVal d As Double)
            mTolerance = d
        End Sub
        Public Overrides Function Compare(ByVal pt1 As Autodesk.Revit.DB.XYZ,
                                          ByVal pt2 As Autodesk.Revit.DB.XYZ) As Integer
            If (pt1.X < pt2.X - mTolerance) Then
                Return -1
            ElseIf (pt1.X > pt2.X + mTolerance) Then
                Return 1
            ElseIf pt1.Y < pt2.Y - mTolerance Then
                Return -1
            ElseIf pt1.Y > pt2.Y + mTolerance Then
                Return 1
            ElseIf pt1.Z < pt2.Z - mTolerance Then
                Return -1
            ElseIf pt1.Z > pt2.Z + mTolerance Then
                Return 1
            Else
                Return 0
            End If
        End Function
    End Class
    Friend Function MidPointXYZ(ByVal pt1 As XYZ, ByVal pt2 As XYZ) As XYZ
        Return New XYZ(0.5 * (pt1.X + pt2.X), 0.5 * (pt1.Y + pt2.Y), 0.5 * (pt1.Z + pt2.Z))
    End Function
    ''' <summary>
    ''' True when pt1 is no farther than pt2 from the curve's start point, so a tie counts as
    ''' matching. Neither point is changed despite ByRef.
    ''' </summary>
    Friend Function PointsMatchCurveOrientation(ByRef pt1 As XYZ, ByRef pt2 As XYZ, ByVal lcv As Curve) As Boolean
        Dim pt0 As XYZ = lcv.GetEndPoint(0)
        Dim dist1 As Double = pt1.DistanceTo(pt0)
        Dim dist2 As Double = pt2.DistanceTo(pt0)
        Return dist1 <= dist2
    End Function
    ''' <summary>
    ''' BasisZ is the cross product of the two axes. It is a unit vector perpendicular to both only
    ''' when axis1 and axis2 are unit vectors and perpendicular.
    ''' </summary>
    Friend Function MakeMatrix3D(ByVal o As XYZ, ByVal axis1 As XYZ, ByVal axis2 As XYZ) As Transform
        Return New Transform(Transform.Identity) With {
            .BasisX = axis1,
            .BasisY = axis2,
            .BasisZ = axis1.CrossProduct(axis2),
            .Origin = o
        }
    End Function
    ''' <summary>
    ''' Plan-only ordering by X and then Y with a tolerance of 1/120. Z is ignored, so points
    ''' stacked vertically compare equal.
    ''' </summary>
    Class cPoint2dCompare
        Inherits Comparer(Of XYZ)

        Friend Shared ReadOnly mergeTolerance As Double = 1.0 / 120.0
        Friend Shared Function SharedCompare(ByVal pt1 As XYZ, ByVal pt2 As XYZ) As Integer
            If pt1.X < pt2.X - mergeTolerance Then
                Return -1
            ElseIf pt1.X > pt2.X + mergeTolerance Then
                Return 1
            ElseIf pt1.Y < pt2.Y - mergeTolerance Then
                Return -1
            ElseIf pt1.Y > pt2.Y + mergeTolerance Then
                Return 1
            Else
                Return 0
            End If
        End Function

        Public Overrides Function Compare(ByVal pt1 As XYZ, ByVal pt2 As XYZ) As Integer
            Return SharedCompare(pt1, pt2)
        End Function
    End Class
    ''' <summary>
    ''' Values within the fixed band of 210152.2204724409 of each other compare equal, so a sorted
    ''' set merges them into one entry.
    ''' </summary>
    Class cMaterialGradeCompare
        Inherits Comparer(Of Double)
        Public Overrides Function Compare(ByVal gr1 As Double, ByVal gr2 As Double) As Integer
            If gr1 < gr2 - 210152.2204724409 Then
                Return -1
            ElseIf gr1 > gr2 + 210152.2204724409 Then
                Return 1
            Else
                Return 0
            End If
        End Function
    End Class
    ''' <summary>
    ''' Same tolerance as cPoint2dCompare, applied to single elevations so levels closer than 1/120
    ''' merge.
    ''' </summary>
    Class cLevelElevCompare
        Inherits Comparer(Of Double)
        Friend Shared ReadOnly mergeTolerance As Double = 1.0 / 120.0
        Friend Shared Function SharedCompare(ByVal z1 As Double, ByVal z2 As Double) As Integer
            If z1 < z2 - mergeTolerance Then
                Return -1
            ElseIf z1 > z2 + mergeTolerance Then
                Return 1
            Else
                Return 0
            End If
        End Function

        Public Overrides Function Compare(ByVal z1 As Double, ByVal z2 As Double) As Integer
            Return SharedCompare(z1, z2)
        End Function
    End Class
    Structure DeckProfileParameters
        Friend Width As Double
        Friend Spacing As Double
        Friend Height As Double
        Friend Radius As Double
        Friend Sub New(ByVal w1 As Double, ByVal s1 As Double, ByVal h1 As Double, ByVal r1 As Double)
            Width = w1 : Spacing = s1 : Height = h1 : Radius = r1
        End Sub
        ''' <summary>
        ''' Equality is tolerant, within 0.001 on each of the four fields, as decided by
        ''' FourDoublesCompare.
        ''' </summary>
        Public Overloads Shared Operator =(ByVal f1 As DeckProfileParameters, ByVal f2 As DeckProfileParameters) As Boolean
            Return New FourDoublesCompare().Compare(f1, f2) = 0
        End Operator
        Public Overloads Shared Operator <>(ByVal f1 As DeckProfileParameters, ByVal f2 As DeckProfileParameters) As Boolean
            Return New FourDoublesCompare().Compare(f1, f2) <> 0
        End Operator
    End Structure
    Class FourDoublesCompare
        Inherits Comparer(Of DeckProfileParameters)
        Shared mergeTolerance As Double = 0.001
        ''' <summary>
        ''' Fields are compared in the order Width, Height, Spacing, Radius, which is not the
        ''' constructor order. The first field outside the tolerance decides the result.
        ''' </summary>
        Public Overrides Function Compare(ByVal pt1 As DeckProfileParameters,
                                          ByVal pt2 As DeckProfileParameters) As Integer
            If pt1.Width < pt2.Width - mergeTolerance Then
                Return -1
            ElseIf pt1.Width > pt2.Width + mergeTolerance Then
                Return 1
            ElseIf pt1.Height < pt2.Height - mergeTolerance Then
                Return -1
            ElseIf pt1.Height > pt2.Height + mergeTolerance Then
                Return 1
            ElseIf pt1.Spacing < pt2.Spacing - mergeTolerance Then
                Return -1
            ElseIf pt1.Spacing > pt2.Spacing + mergeTolerance Then
                Return 1
            ElseIf pt1.Radius < pt2.Radius - mergeTolerance Then
                Return -1
            ElseIf pt1.Radius > pt2.Radius + mergeTolerance Then
                Return 1
            Else
                Return 0
            End If
        End Function
    End Class
End Module
