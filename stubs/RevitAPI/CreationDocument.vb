' Stand-in for Revit 2019's Autodesk.Revit.Creation.Document (Document.Create): places family instances, floors,
' slabs and openings as elements of the in-memory document.

Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Structure

Namespace Autodesk.Revit.Creation

    Public Class Document
        Private ReadOnly mDoc As DB.Document

        Friend Sub New(doc As DB.Document)
            mDoc = doc
        End Sub

        ''' <summary>A member along a curve (beam, brace, slanted column).</summary>
        Public Function NewFamilyInstance(curve As Curve, symbol As FamilySymbol, level As Level, structuralType As StructuralType) As FamilyInstance
            Return Place(New LocationCurve With {.mCurve = curve}, symbol, level, structuralType)
        End Function

        ''' <summary>An instance at a point (a vertical column from the level to the next level up).</summary>
        Public Function NewFamilyInstance(location As XYZ, symbol As FamilySymbol, level As Level, structuralType As StructuralType) As FamilyInstance
            Return Place(New LocationPoint With {.mPoint = location}, symbol, level, structuralType)
        End Function

        Private Function Place(loc As Location, symbol As FamilySymbol, level As Level, structuralType As StructuralType) As FamilyInstance
            mDoc.EnsureModifiable()
            If symbol Is Nothing OrElse Not symbol.IsActive Then Throw New InvalidOperationException("The symbol is not active.")
            Dim fi As New FamilyInstance With {.mStructuralType = structuralType, .TypeId = symbol.Id, .mName = symbol.Name,
                                               .CategoryId = symbol.CategoryId, .mLevelId = If(level Is Nothing, ElementId.InvalidElementId, level.Id)}
            fi.SetLocation(loc)
            mDoc.AddElement(fi)
            If level IsNot Nothing Then
                If structuralType = StructuralType.Column Then
                    Dim above = mDoc.Elements.OfType(Of Level)().Where(Function(l) l.ProjectElevation > level.ProjectElevation + 0.0001).OrderBy(Function(l) l.ProjectElevation).FirstOrDefault()
                    fi.AddParameter(BuiltInParameter.FAMILY_BASE_LEVEL_PARAM, level.Id)
                    fi.AddParameter(BuiltInParameter.FAMILY_TOP_LEVEL_PARAM, If(above, level).Id)
                    If above Is Nothing Then fi.AddParameter(BuiltInParameter.FAMILY_TOP_LEVEL_OFFSET_PARAM, 10.0)
                ElseIf structuralType <> StructuralType.NonStructural Then
                    fi.AddParameter(BuiltInParameter.SCHEDULE_LEVEL_PARAM, level.Id)
                    fi.AddParameter(BuiltInParameter.INSTANCE_REFERENCE_LEVEL_PARAM, level.Id)
                End If
            End If
            If structuralType <> StructuralType.NonStructural Then AnalyticalModel.Attach(fi)
            Return fi
        End Function

        Public Function NewFloor(profile As CurveArray, floorType As FloorType, level As Level, structural As Boolean, normal As XYZ) As Floor
            Return MakeFloor(profile, floorType, level, structural, Nothing, 0.0)
        End Function

        ''' <summary>A floor of the document's first floor type, sloped along slopedArrow by slope (rise/run) when given.</summary>
        Public Function NewSlab(profile As CurveArray, level As Level, slopedArrow As Line, slope As Double, isStructural As Boolean) As Floor
            Return MakeFloor(profile, mDoc.Elements.OfType(Of FloorType)().FirstOrDefault(), level, isStructural, slopedArrow, slope)
        End Function

        Private Function MakeFloor(profile As CurveArray, floorType As FloorType, level As Level, structural As Boolean, slopedArrow As Line, slope As Double) As Floor
            mDoc.EnsureModifiable()
            If floorType Is Nothing Then Throw New InvalidOperationException("The document has no floor type.")
            If level Is Nothing Then Throw New ArgumentNullException(NameOf(level))
            Dim f As New Floor With {.TypeId = floorType.Id, .mLevelId = level.Id, .Structural = structural, .mName = floorType.Name}
            For Each c As Curve In profile
                f.Profile.Add(c)
            Next
            If f.Profile.Count < 3 AndAlso Not (f.Profile.Count > 0 AndAlso TypeOf f.Profile(0) Is Arc AndAlso Not f.Profile(0).IsBound) Then
                Throw New ArgumentException("The profile is not a closed loop.")
            End If
            mDoc.AddElement(f)
            If slopedArrow IsNot Nothing Then f.AddParameter(BuiltInParameter.ROOF_SLOPE, slope)
            If structural Then AnalyticalModel.Attach(f)
            Return f
        End Function

        ''' <summary>A rectangular opening in a wall between two opposite corners.</summary>
        Public Function NewOpening(wall As Wall, pntStart As XYZ, pntEnd As XYZ) As Opening
            mDoc.EnsureModifiable()
            Dim o As New Opening With {.HostId = wall.Id, .mLevelId = wall.LevelId, .CategoryId = BuiltInCategory.OST_SWallRectOpening,
                                       .Rect = New List(Of XYZ) From {pntStart, pntEnd}, .mName = "Rectangular Opening"}
            Return mDoc.AddElement(o)
        End Function

        ''' <summary>An opening cut in a host (floor) by a closed profile.</summary>
        Public Function NewOpening(famInstElement As Element, profile As CurveArray, pierceOnly As Boolean) As Opening
            mDoc.EnsureModifiable()
            Dim o As New Opening With {.HostId = famInstElement.Id, .mLevelId = famInstElement.LevelId, .CategoryId = BuiltInCategory.OST_FloorOpening,
                                       .Curves = New List(Of Curve), .mName = "Opening Cut"}
            For Each c As Curve In profile
                o.Curves.Add(c)
            Next
            Return mDoc.AddElement(o)
        End Function
    End Class

End Namespace
