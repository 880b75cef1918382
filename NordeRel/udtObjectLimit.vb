''' <summary>
''' Axis-aligned bounding box over Revit points. Call initialize first, so the sentinel extremes let
''' the first AddPoint set both the min and the max. Then grow the box with AddPoint, widen it with
''' OffsetSides if needed, and test points with isWithin.
''' </summary>
Friend Structure udtObjectLimit
    Dim xmin, ymin, zmin, xmax, ymax, zmax As Double
    Public Sub initialize()
        ' Without this call every field starts at zero, so the box would always include the
        ' origin.
        xmin = 1.0E+32
        ymin = 1.0E+32
        zmin = 1.0E+32
        xmax = -1.0E+32
        ymax = -1.0E+32
        zmax = -1.0E+32
    End Sub
    Friend Sub AddPoint(ByVal pt As Autodesk.Revit.DB.XYZ)
        xmin = Math.Min(pt.X, xmin)
        xmax = Math.Max(pt.X, xmax)
        ymin = Math.Min(pt.Y, ymin)
        ymax = Math.Max(pt.Y, ymax)
        zmin = Math.Min(pt.Z, zmin)
        zmax = Math.Max(pt.Z, zmax)
    End Sub
    Friend Sub OffsetSides(ByVal d As Double)
        xmin -= d
        xmax += d
        ymin -= d
        ymax += d
        zmin -= d
        zmax += d
    End Sub
    Friend Function isWithin(ByVal pt As Autodesk.Revit.DB.XYZ, ByVal tol As Double) As Boolean
        ' Every side is inclusive and tol widens each bound: with xmin 0, xmax 10 and tol 0.5, X
        ' from -0.5 to 10.5 passes.
        isWithin = pt.X >= xmin - tol AndAlso pt.X <= xmax + tol AndAlso
                    pt.Y >= ymin - tol AndAlso pt.Y <= ymax + tol AndAlso
                    pt.Z >= zmin - tol AndAlso pt.Z <= zmax + tol
    End Function
End Structure

''' <summary>
''' Pairs a Revit curve with a point that is passed in separately from the curve.
''' </summary>
Friend Structure CurveAndStartPoint
    Dim mCurve As Autodesk.Revit.DB.Curve
    Dim mstartPoint As Autodesk.Revit.DB.XYZ
    Friend Sub New(ByVal c As Autodesk.Revit.DB.Curve, ByVal p As Autodesk.Revit.DB.XYZ)
        mCurve = c
        mstartPoint = p
    End Sub
End Structure
