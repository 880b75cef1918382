' Stand-in for Revit 2019's geometry in Autodesk.Revit.DB: XYZ, Transform, Curve, Line, Arc, CurveLoop and CurveArray.
' Real vector arithmetic in decimal feet and radians; curves are immutable.

Namespace Autodesk.Revit.DB

    ''' <summary>A point or vector.</summary>
    Public Class XYZ
        Private ReadOnly mX, mY, mZ As Double

        Public Sub New()
        End Sub

        Public Sub New(x As Double, y As Double, z As Double)
            mX = x : mY = y : mZ = z
        End Sub

        Public ReadOnly Property X As Double
            Get
                Return mX
            End Get
        End Property

        Public ReadOnly Property Y As Double
            Get
                Return mY
            End Get
        End Property

        Public ReadOnly Property Z As Double
            Get
                Return mZ
            End Get
        End Property

        ''' <summary>Coordinate 0 (X), 1 (Y) or 2 (Z).</summary>
        Default Public ReadOnly Property Item(index As Integer) As Double
            Get
                Select Case index
                    Case 0 : Return mX
                    Case 1 : Return mY
                    Case 2 : Return mZ
                End Select
                Throw New ArgumentOutOfRangeException(NameOf(index))
            End Get
        End Property

        Public Shared ReadOnly Property BasisX As XYZ
            Get
                Return New XYZ(1, 0, 0)
            End Get
        End Property

        Public Shared ReadOnly Property BasisY As XYZ
            Get
                Return New XYZ(0, 1, 0)
            End Get
        End Property

        Public Shared ReadOnly Property BasisZ As XYZ
            Get
                Return New XYZ(0, 0, 1)
            End Get
        End Property

        Public Function Add(source As XYZ) As XYZ
            Return Me + source
        End Function

        Public Function Multiply(value As Double) As XYZ
            Return value * Me
        End Function

        Public Function Negate() As XYZ
            Return -Me
        End Function

        Public Function GetLength() As Double
            Return Math.Sqrt(mX * mX + mY * mY + mZ * mZ)
        End Function

        ''' <summary>The unit vector in this direction; a zero vector stays zero.</summary>
        Public Function Normalize() As XYZ
            Dim len = GetLength()
            Return If(len = 0, New XYZ(), (1 / len) * Me)
        End Function

        Public Function DistanceTo(source As XYZ) As Double
            Return (Me - source).GetLength()
        End Function

        Public Function DotProduct(source As XYZ) As Double
            Return mX * source.X + mY * source.Y + mZ * source.Z
        End Function

        ''' <summary>Right-handed: BasisX × BasisY = BasisZ.</summary>
        Public Function CrossProduct(source As XYZ) As XYZ
            Return New XYZ(mY * source.Z - mZ * source.Y, mZ * source.X - mX * source.Z, mX * source.Y - mY * source.X)
        End Function

        ''' <summary>True when the two points are within 1e-9 of each other.</summary>
        Public Function IsAlmostEqualTo(source As XYZ) As Boolean
            Return IsAlmostEqualTo(source, 0.000000001)
        End Function

        Public Function IsAlmostEqualTo(source As XYZ, tolerance As Double) As Boolean
            Return DistanceTo(source) <= tolerance
        End Function

        Public Function IsZeroLength() As Boolean
            Return GetLength() <= 0.000000001
        End Function

        Public Shared Operator +(a As XYZ, b As XYZ) As XYZ
            Return New XYZ(a.X + b.X, a.Y + b.Y, a.Z + b.Z)
        End Operator

        Public Shared Operator -(a As XYZ, b As XYZ) As XYZ
            Return New XYZ(a.X - b.X, a.Y - b.Y, a.Z - b.Z)
        End Operator

        Public Shared Operator -(a As XYZ) As XYZ
            Return New XYZ(-a.X, -a.Y, -a.Z)
        End Operator

        Public Shared Operator *(value As Double, a As XYZ) As XYZ
            Return New XYZ(value * a.X, value * a.Y, value * a.Z)
        End Operator
    End Class

    ''' <summary>An affine frame: p → Origin + p.X·BasisX + p.Y·BasisY + p.Z·BasisZ.</summary>
    Public Class Transform
        Public Property BasisX As XYZ = XYZ.BasisX
        Public Property BasisY As XYZ = XYZ.BasisY
        Public Property BasisZ As XYZ = XYZ.BasisZ
        Public Property Origin As XYZ = New XYZ()

        Private Sub New()
        End Sub

        Public Sub New(source As Transform)
            BasisX = source.BasisX : BasisY = source.BasisY : BasisZ = source.BasisZ : Origin = source.Origin
        End Sub

        Public Shared ReadOnly Property Identity As Transform
            Get
                Return New Transform()
            End Get
        End Property

        Public Function OfPoint(point As XYZ) As XYZ
            Return Origin + point.X * BasisX + point.Y * BasisY + point.Z * BasisZ
        End Function

        ''' <summary>The inverse map (for a rigid frame its transpose); throws when the basis is singular.</summary>
        Public ReadOnly Property Inverse As Transform
            Get
                Dim det = BasisX.DotProduct(BasisY.CrossProduct(BasisZ))
                If Math.Abs(det) < 0.000000001 Then Throw New InvalidOperationException("The transform is not invertible.")
                ' Rows of the inverse matrix.
                Dim r0 = (1 / det) * BasisY.CrossProduct(BasisZ)
                Dim r1 = (1 / det) * BasisZ.CrossProduct(BasisX)
                Dim r2 = (1 / det) * BasisX.CrossProduct(BasisY)
                Return New Transform() With {
                    .BasisX = New XYZ(r0.X, r1.X, r2.X),
                    .BasisY = New XYZ(r0.Y, r1.Y, r2.Y),
                    .BasisZ = New XYZ(r0.Z, r1.Z, r2.Z),
                    .Origin = -New XYZ(r0.DotProduct(Origin), r1.DotProduct(Origin), r2.DotProduct(Origin))}
            End Get
        End Property
    End Class

    ''' <summary>A bound or unbound curve.</summary>
    Public MustInherit Class Curve
        Friend mBound As Boolean = True

        Public ReadOnly Property IsBound As Boolean
            Get
                Return mBound
            End Get
        End Property

        ''' <summary>Start (0) or end (1) of a bound curve.</summary>
        Public Function GetEndPoint(index As Integer) As XYZ
            If index <> 0 AndAlso index <> 1 Then Throw New ArgumentOutOfRangeException(NameOf(index))
            If Not mBound Then Throw New InvalidOperationException("An unbound curve has no end points.")
            Return EndPoint(index)
        End Function

        Friend MustOverride Function EndPoint(index As Integer) As XYZ

        Public MustOverride ReadOnly Property Length As Double

        ''' <summary>Points from start to end, both end points included.</summary>
        Public MustOverride Function Tessellate() As IList(Of XYZ)
    End Class

    Public Class Line
        Inherits Curve

        ''' <summary>Revit's short-curve tolerance in feet.</summary>
        Friend Const ShortCurveTolerance As Double = 1 / 256

        Private mOrigin, mEnd, mDirection As XYZ

        Private Sub New()
        End Sub

        ''' <summary>The start point (or the given origin of an unbound line).</summary>
        Public ReadOnly Property Origin As XYZ
            Get
                Return mOrigin
            End Get
        End Property

        ''' <summary>Unit vector from start to end.</summary>
        Public ReadOnly Property Direction As XYZ
            Get
                Return mDirection
            End Get
        End Property

        Public Shared Function CreateBound(endpoint1 As XYZ, endpoint2 As XYZ) As Line
            If endpoint1.DistanceTo(endpoint2) < ShortCurveTolerance Then
                Throw New ArgumentException("Curve length is too small for Revit's tolerance (as identified by Application.ShortCurveTolerance).")
            End If
            Return New Line() With {.mOrigin = endpoint1, .mEnd = endpoint2, .mDirection = (endpoint2 - endpoint1).Normalize()}
        End Function

        Public Shared Function CreateUnbound(origin As XYZ, direction As XYZ) As Line
            If direction.IsZeroLength() Then Throw New ArgumentException("The direction is a zero vector.")
            Return New Line() With {.mOrigin = origin, .mDirection = direction.Normalize(), .mBound = False}
        End Function

        Friend Overrides Function EndPoint(index As Integer) As XYZ
            Return If(index = 0, mOrigin, mEnd)
        End Function

        Public Overrides ReadOnly Property Length As Double
            Get
                Return If(mBound, mOrigin.DistanceTo(mEnd), Double.PositiveInfinity)
            End Get
        End Property

        Public Overrides Function Tessellate() As IList(Of XYZ)
            Return New List(Of XYZ) From {GetEndPoint(0), GetEndPoint(1)}
        End Function
    End Class

    ''' <summary>A circular arc, swept counterclockwise about Normal from Center + Radius·XDirection.</summary>
    Public Class Arc
        Inherits Curve

        ''' <summary>Largest angle one tessellation segment sweeps (15 degrees).</summary>
        Private Const TessellationStep As Double = Math.PI / 12

        Private mCenter, mNormal, mXDirection, mEnd0, mEnd1 As XYZ
        Private mRadius, mSweep As Double

        Private Sub New()
        End Sub

        ''' <summary>The arc from end0 to end1 through pointOnArc.</summary>
        Public Shared Function Create(end0 As XYZ, end1 As XYZ, pointOnArc As XYZ) As Arc
            Dim u = end1 - end0, v = pointOnArc - end0, w = u.CrossProduct(v)
            If u.GetLength() < Line.ShortCurveTolerance OrElse w.GetLength() < 0.000000001 * u.GetLength() * v.GetLength() Then
                Throw New ArgumentException("The points are coincident or collinear and define no arc.")
            End If
            Dim ww = w.DotProduct(w)
            Dim center = end0 + (0.5 / ww) * (u.DotProduct(u) * v - v.DotProduct(v) * u).CrossProduct(w)
            Dim a As New Arc() With {.mCenter = center, .mNormal = v.CrossProduct(u).Normalize(), .mXDirection = (end0 - center).Normalize(),
                                     .mRadius = end0.DistanceTo(center), .mEnd0 = end0, .mEnd1 = end1}
            a.mSweep = a.AngleOf(end1)
            Return a
        End Function

        Public ReadOnly Property Center As XYZ
            Get
                Return mCenter
            End Get
        End Property

        Public ReadOnly Property Radius As Double
            Get
                Return mRadius
            End Get
        End Property

        Public ReadOnly Property Normal As XYZ
            Get
                Return mNormal
            End Get
        End Property

        Public ReadOnly Property XDirection As XYZ
            Get
                Return mXDirection
            End Get
        End Property

        Private ReadOnly Property YDirection As XYZ
            Get
                Return mNormal.CrossProduct(mXDirection)
            End Get
        End Property

        ''' <summary>Angle of p about Normal from XDirection, in [0, 2π).</summary>
        Private Function AngleOf(p As XYZ) As Double
            Dim d = p - mCenter
            Dim t = Math.Atan2(d.DotProduct(YDirection), d.DotProduct(mXDirection))
            Return If(t < 0, t + 2 * Math.PI, t)
        End Function

        Private Function PointAt(angle As Double) As XYZ
            Return mCenter + (mRadius * Math.Cos(angle)) * mXDirection + (mRadius * Math.Sin(angle)) * YDirection
        End Function

        Friend Overrides Function EndPoint(index As Integer) As XYZ
            Return If(index = 0, mEnd0, mEnd1)
        End Function

        Public Overrides ReadOnly Property Length As Double
            Get
                Return mRadius * mSweep
            End Get
        End Property

        ''' <summary>At least 3 points, one segment per 15 degrees or less.</summary>
        Public Overrides Function Tessellate() As IList(Of XYZ)
            Dim n = Math.Max(2, CInt(Math.Ceiling(mSweep / TessellationStep - 0.000000001)))
            Dim pts As New List(Of XYZ) From {mEnd0}
            For i = 1 To n - 1
                pts.Add(PointAt(mSweep * i / n))
            Next
            pts.Add(mEnd1)
            Return pts
        End Function
    End Class

    ''' <summary>A chain of curves (area load boundaries).</summary>
    Public Class CurveLoop
        Implements IEnumerable(Of Curve)

        Private ReadOnly mCurves As New List(Of Curve)

        Public Sub Append(curve As Curve)
            mCurves.Add(curve)
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of Curve) Implements IEnumerable(Of Curve).GetEnumerator
            Return mCurves.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    ''' <summary>A list of curves (sketch profiles and boundaries).</summary>
    Public Class CurveArray
        Implements System.Collections.IEnumerable

        Private ReadOnly mCurves As New List(Of Curve)

        Public Sub Append(curve As Curve)
            mCurves.Add(curve)
        End Sub

        Default Public ReadOnly Property Item(index As Integer) As Curve
            Get
                Return mCurves(index)
            End Get
        End Property

        Public ReadOnly Property Size As Integer
            Get
                Return mCurves.Count
            End Get
        End Property

        Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
            Return mCurves.GetEnumerator()
        End Function
    End Class

End Namespace
