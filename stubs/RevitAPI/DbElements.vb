' Stand-in for Revit 2019's model elements in Autodesk.Revit.DB: Location(Point/Curve), Level, DatumPlane/Grid,
' HostObject/Wall/Floor, Opening, ElementType/HostObjAttributes/WallType/FloorType and CompoundStructure(Layer).
' Geometry is kept in decimal feet; moves and rotations really change the stored points and curves.

Namespace Autodesk.Revit.DB

    Public MustInherit Class Location
        Friend Owner As Element

        Public Function Move(translation As XYZ) As Boolean
            Return Apply(Function(p) p + translation, 0.0)
        End Function

        ''' <summary>Rotates by angle (radians) about the axis line's direction through its origin.</summary>
        Public Function Rotate(axis As Line, angle As Double) As Boolean
            Dim o = axis.Origin
            Dim d = axis.Direction.Normalize()
            Return Apply(Function(p) RotateAbout(p, o, d, angle), If(Math.Abs(d.Z) > 0.999999, angle * Math.Sign(d.Z), 0.0))
        End Function

        ''' <summary>A pinned element does not move.</summary>
        Private Function Apply(f As Func(Of XYZ, XYZ), planAngle As Double) As Boolean
            If Owner IsNot Nothing Then
                Owner.Modify()
                If Owner.Pinned Then Return False
            End If
            Transform(f, planAngle)
            Return True
        End Function

        Friend MustOverride Sub Transform(f As Func(Of XYZ, XYZ), planAngle As Double)

        Friend Function Clone() As Location
            Return DirectCast(MemberwiseClone(), Location)
        End Function

        Friend Shared Function RotateAbout(p As XYZ, o As XYZ, d As XYZ, a As Double) As XYZ
            Dim v = p - o
            Return o + Math.Cos(a) * v + Math.Sin(a) * d.CrossProduct(v) + (d.DotProduct(v) * (1 - Math.Cos(a))) * d
        End Function

        ''' <summary>The curve with every point mapped by f (lines by their ends, arcs through a middle point).</summary>
        Friend Shared Function MapCurve(c As Curve, f As Func(Of XYZ, XYZ)) As Curve
            If TypeOf c Is Line Then Return Line.CreateBound(f(c.GetEndPoint(0)), f(c.GetEndPoint(1)))
            Dim pts = c.Tessellate()
            Return Arc.Create(f(c.GetEndPoint(0)), f(c.GetEndPoint(1)), f(pts(pts.Count \ 2)))
        End Function
    End Class

    Public Class LocationPoint
        Inherits Location

        Friend mPoint As XYZ
        Friend mRotation As Double

        Public Property Point As XYZ
            Get
                Return mPoint
            End Get
            Set(value As XYZ)
                If Owner IsNot Nothing Then Owner.Modify()
                mPoint = value
            End Set
        End Property

        ''' <summary>Rotation in the plan, radians.</summary>
        Public ReadOnly Property Rotation As Double
            Get
                Return mRotation
            End Get
        End Property

        Friend Overrides Sub Transform(f As Func(Of XYZ, XYZ), planAngle As Double)
            mPoint = f(mPoint)
            mRotation += planAngle
        End Sub
    End Class

    Public Class LocationCurve
        Inherits Location

        Friend mCurve As Curve

        Public Property Curve As Curve
            Get
                Return mCurve
            End Get
            Set(value As Curve)
                If Owner IsNot Nothing Then Owner.Modify()
                mCurve = value
            End Set
        End Property

        Friend Overrides Sub Transform(f As Func(Of XYZ, XYZ), planAngle As Double)
            mCurve = MapCurve(mCurve, f)
        End Sub
    End Class

    Partial Public Class Element
        Friend Sub SetLocation(loc As Location)
            loc.Owner = Me
            mLocation = loc
        End Sub

        ''' <summary>True when another element of the same class in the document already has this name.</summary>
        Friend Function NameTakenInClass(name As String) As Boolean
            Return mDocument IsNot Nothing AndAlso mDocument.Elements.Any(Function(e) e IsNot Me AndAlso e.GetType() Is Me.GetType() AndAlso String.Equals(e.mName, name, StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>The first free "prefix n" name among elements of type T, n counting from 1.</summary>
        Friend Shared Function NextName(Of T As Element)(doc As Document, prefix As String) As String
            Dim n = doc.Elements.OfType(Of T)().Count() + 1
            While doc.Elements.OfType(Of T)().Any(Function(e) String.Equals(e.mName, prefix & n, StringComparison.OrdinalIgnoreCase))
                n += 1
            End While
            Return prefix & n
        End Function
    End Class

    Public Class Level
        Inherits Element

        Friend mElevation As Double

        Friend Sub New()
            CategoryId = BuiltInCategory.OST_Levels
        End Sub

        Public Property Elevation As Double
            Get
                Return mElevation
            End Get
            Set(value As Double)
                Modify()
                mElevation = value
            End Set
        End Property

        ''' <summary>Elevation above the project base point (the document's base offset added).</summary>
        Public ReadOnly Property ProjectElevation As Double
            Get
                Return mElevation + If(mDocument Is Nothing, 0.0, mDocument.ProjectBaseElevation)
            End Get
        End Property

        Public Shared Function Create(doc As Document, elevation As Double) As Level
            doc.EnsureModifiable()
            Return doc.AddElement(New Level With {.mElevation = elevation, .mName = NextName(Of Level)(doc, "Level ")})
        End Function

        Friend Overrides Function NameClashes(name As String) As Boolean
            Return NameTakenInClass(name)
        End Function
    End Class

    Public Class DatumPlane
        Inherits Element

        Friend Sub New()
        End Sub

        ''' <summary>Extents are not modelled; this only requires an open transaction.</summary>
        Public Sub Maximize3DExtents()
            Modify()
        End Sub
    End Class

    Public Class Grid
        Inherits DatumPlane

        Friend mCurve As Curve

        Friend Sub New()
            CategoryId = BuiltInCategory.OST_Grids
            SetLocation(New GridLocation())
        End Sub

        ''' <summary>A grid's location: moving or rotating it moves its curve.</summary>
        Private Class GridLocation
            Inherits Location

            Friend Overrides Sub Transform(f As Func(Of XYZ, XYZ), planAngle As Double)
                Dim g = DirectCast(Owner, Grid)
                g.mCurve = MapCurve(g.mCurve, f)
            End Sub
        End Class

        Public ReadOnly Property Curve As Curve
            Get
                Return mCurve
            End Get
        End Property

        Public ReadOnly Property IsCurved As Boolean
            Get
                Return TypeOf mCurve Is Arc
            End Get
        End Property

        Public Shared Function Create(doc As Document, line As Line) As Grid
            Return Make(doc, line)
        End Function

        Public Shared Function Create(doc As Document, arc As Arc) As Grid
            Return Make(doc, arc)
        End Function

        Private Shared Function Make(doc As Document, c As Curve) As Grid
            doc.EnsureModifiable()
            Return doc.AddElement(New Grid With {.mCurve = c, .mName = NextName(Of Grid)(doc, "")})
        End Function

        Friend Overrides Function NameClashes(name As String) As Boolean
            Return NameTakenInClass(name)
        End Function
    End Class

    Public Class HostObject
        Inherits Element

        Friend Sub New()
        End Sub
    End Class

    Public Class Wall
        Inherits HostObject

        Friend Structural As Boolean

        Friend Sub New()
            CategoryId = BuiltInCategory.OST_Walls
        End Sub

        Public Property WallType As WallType
            Get
                Return TryCast(mDocument.GetElement(TypeId), WallType)
            End Get
            Set(value As WallType)
                Modify()
                TypeId = value.Id
            End Set
        End Property

        ''' <summary>The type's total layer width.</summary>
        Public ReadOnly Property Width As Double
            Get
                Dim t = WallType
                Return If(t Is Nothing, 0.0, t.Thickness)
            End Get
        End Property

        ''' <summary>A wall on the level along the curve, of the document's first wall type, 10 ft high and unconnected at the top.</summary>
        Public Shared Function Create(doc As Document, curve As Curve, levelId As ElementId, structural As Boolean) As Wall
            doc.EnsureModifiable()
            Dim type = doc.Elements.OfType(Of WallType)().FirstOrDefault()
            If type Is Nothing Then Throw New InvalidOperationException("The document has no wall type.")
            If Not TypeOf doc.GetElement(levelId) Is Level Then Throw New ArgumentException("levelId is not a level.")
            Dim w As New Wall With {.TypeId = type.Id, .mLevelId = levelId, .Structural = structural, .mName = type.Name}
            w.SetLocation(New LocationCurve With {.mCurve = curve})
            doc.AddElement(w)
            w.AddParameter(BuiltInParameter.WALL_BASE_CONSTRAINT, levelId)
            w.AddParameter(BuiltInParameter.WALL_USER_HEIGHT_PARAM, 10.0)
            If structural Then [Structure].AnalyticalModel.Attach(w)
            Return w
        End Function

        ''' <summary>A wall from a closed vertical profile: its base is the profile's lowest edge, its height the profile's.</summary>
        Public Shared Function Create(doc As Document, profile As IList(Of Curve), structural As Boolean) As Wall
            Dim pts = profile.SelectMany(Function(c) c.Tessellate()).ToList()
            Dim zMin = pts.Min(Function(p) p.Z), zMax = pts.Max(Function(p) p.Z)
            If profile.Count < 3 OrElse zMax - zMin < 0.0001 Then Throw New ArgumentException("The profile is not a closed vertical loop.")
            ' Base line: between the two points of the bottom that lie farthest apart in plan.
            Dim bottom = pts.Where(Function(p) Math.Abs(p.Z - zMin) < 0.0001).ToList()
            Dim a = bottom.First(), b = bottom.OrderByDescending(Function(p) New XYZ(p.X - a.X, p.Y - a.Y, 0).GetLength()).First()
            Dim levels = doc.Elements.OfType(Of Level)().OrderBy(Function(l) l.ProjectElevation).ToList()
            Dim lvl = If(levels.LastOrDefault(Function(l) l.ProjectElevation <= zMin + 0.0001), levels.FirstOrDefault())
            If lvl Is Nothing Then Throw New InvalidOperationException("The document has no level.")
            Dim w = Create(doc, Line.CreateBound(a, b), lvl.Id, structural)
            w.Parameter(BuiltInParameter.WALL_BASE_OFFSET).Value = zMin - lvl.ProjectElevation
            w.Parameter(BuiltInParameter.WALL_USER_HEIGHT_PARAM).Value = zMax - zMin
            Return w
        End Function

        Friend Overrides Sub AddDefaultParameters()
            MyBase.AddDefaultParameters()
            AddParameter(BuiltInParameter.WALL_BASE_CONSTRAINT, ElementId.InvalidElementId)
            AddParameter(BuiltInParameter.WALL_BASE_OFFSET, 0.0)
            AddParameter(BuiltInParameter.WALL_HEIGHT_TYPE, ElementId.InvalidElementId)
            AddParameter(BuiltInParameter.WALL_TOP_OFFSET, 0.0)
            AddParameter(BuiltInParameter.WALL_USER_HEIGHT_PARAM, 0.0)
        End Sub
    End Class

    Public Class Floor
        Inherits HostObject

        Friend Profile As New List(Of Curve)
        Friend Structural As Boolean

        Friend Sub New()
            CategoryId = BuiltInCategory.OST_Floors
        End Sub

        Public Property FloorType As FloorType
            Get
                Return TryCast(mDocument.GetElement(TypeId), FloorType)
            End Get
            Set(value As FloorType)
                Modify()
                TypeId = value.Id
            End Set
        End Property

        Friend Overrides Sub AddDefaultParameters()
            MyBase.AddDefaultParameters()
            AddParameter(BuiltInParameter.FLOOR_ATTR_THICKNESS_PARAM, 0.0, True)
            AddParameter(BuiltInParameter.FLOOR_PARAM_SPAN_DIRECTION, 0.0)
            AddParameter(BuiltInParameter.STRUCTURAL_DECK_CONCRETE_THICKNESS, 0.0)
        End Sub

        ''' <summary>The thickness parameter mirrors the type's layers.</summary>
        Friend Overrides Sub Refresh()
            Dim t = If(mDocument Is Nothing, Nothing, FloorType)
            Dim p = Params.FirstOrDefault(Function(x) x.IsBuiltIn AndAlso x.BuiltIn = BuiltInParameter.FLOOR_ATTR_THICKNESS_PARAM)
            If t IsNot Nothing AndAlso p IsNot Nothing Then p.Value = t.Thickness
        End Sub
    End Class

    Public Class Opening
        Inherits Element

        Friend Curves As List(Of Curve)
        Friend Rect As List(Of XYZ)

        Friend Sub New()
        End Sub

        ''' <summary>The sketched boundary, or Nothing for a rectangular wall opening.</summary>
        Public ReadOnly Property BoundaryCurves As CurveArray
            Get
                If Curves Is Nothing Then Return Nothing
                Dim arr As New CurveArray()
                For Each c In Curves
                    arr.Append(c)
                Next
                Return arr
            End Get
        End Property

        ''' <summary>Two opposite corners of a rectangular wall opening, else Nothing.</summary>
        Public ReadOnly Property BoundaryRect As IList(Of XYZ)
            Get
                Return If(Rect Is Nothing, Nothing, New List(Of XYZ)(Rect))
            End Get
        End Property
    End Class

    ' ---- types ----

    Public Class ElementType
        Inherits Element

        Friend Sub New()
        End Sub

        Public Overridable ReadOnly Property FamilyName As String
            Get
                Return ""
            End Get
        End Property

        ''' <summary>A copy of this type under a new name, of the same class; throws if the name is taken.</summary>
        Public Function Duplicate(name As String) As ElementType
            Modify()
            If NameClashes(name) Then Throw New ArgumentException("The name '" & name & "' is already in use.")
            Dim copy = DirectCast(CopyState(), ElementType)
            copy.mDocument = Nothing
            copy.mUniqueId = Nothing
            copy.mName = name
            copy.Entities.Clear()
            Return mDocument.AddElement(copy)
        End Function

        ''' <summary>Type names are unique among types of the same class and family.</summary>
        Friend Overrides Function NameClashes(name As String) As Boolean
            Return mDocument IsNot Nothing AndAlso mDocument.Elements.OfType(Of ElementType)().Any(
                Function(e) e IsNot Me AndAlso e.GetType() Is Me.GetType() AndAlso e.FamilyName = FamilyName AndAlso String.Equals(e.mName, name, StringComparison.OrdinalIgnoreCase))
        End Function
    End Class

    Public Class HostObjAttributes
        Inherits ElementType

        ''' <summary>The layers; Nothing for a type without a compound structure.</summary>
        Friend Compound As CompoundStructure

        Friend Sub New()
        End Sub

        Public Function GetCompoundStructure() As CompoundStructure
            Return If(Compound Is Nothing, Nothing, Compound.Clone())
        End Function

        Public Sub SetCompoundStructure(cs As CompoundStructure)
            Modify()
            Compound = If(cs Is Nothing, Nothing, cs.Clone())
        End Sub

        Friend ReadOnly Property Thickness As Double
            Get
                Return If(Compound Is Nothing, 0.0, Compound.Layers.Sum(Function(l) l.Width))
            End Get
        End Property
    End Class

    Public Class WallType
        Inherits HostObjAttributes

        Friend Sub New()
            CategoryId = BuiltInCategory.OST_Walls
        End Sub

        Public Overrides ReadOnly Property FamilyName As String
            Get
                Return "Basic Wall"
            End Get
        End Property
    End Class

    Public Class FloorType
        Inherits HostObjAttributes

        Friend mIsFoundationSlab As Boolean

        Friend Sub New()
            CategoryId = BuiltInCategory.OST_Floors
        End Sub

        Public Overrides ReadOnly Property FamilyName As String
            Get
                Return "Floor"
            End Get
        End Property

        Public ReadOnly Property IsFoundationSlab As Boolean
            Get
                Return mIsFoundationSlab
            End Get
        End Property
    End Class

    Public Class CompoundStructure
        Friend Layers As New List(Of CompoundStructureLayer)

        ''' <summary>Copies of the layers, in order from exterior to interior.</summary>
        Public Function GetLayers() As IList(Of CompoundStructureLayer)
            Return Layers.Select(Function(l) l.Clone()).ToList()
        End Function

        Public Sub SetLayers(layers As IList(Of CompoundStructureLayer))
            Me.Layers = layers.Select(Function(l) l.Clone()).ToList()
        End Sub

        Public Function IsLayerValid(layerIdx As Integer, layer As CompoundStructureLayer) As Boolean
            Return layerIdx >= 0 AndAlso layerIdx < Layers.Count AndAlso LayerError(layer, Nothing) = 0
        End Function

        ''' <summary>Checks every layer: zero width (14), unknown material (15), deck profile that is no family type (18).</summary>
        Public Function IsValid(doc As Document, ByRef errMap As IDictionary(Of Integer, CompoundStructureError), ByRef twoLayerErrorsMap As IDictionary(Of Integer, Integer)) As Boolean
            errMap = New Dictionary(Of Integer, CompoundStructureError)
            twoLayerErrorsMap = New Dictionary(Of Integer, Integer)
            For i = 0 To Layers.Count - 1
                Dim e = LayerError(Layers(i), doc)
                If e <> 0 Then errMap(i) = CType(e, CompoundStructureError)
            Next
            Return errMap.Count = 0
        End Function

        Private Shared Function LayerError(l As CompoundStructureLayer, doc As Document) As Integer
            If l.Width <= 0 AndAlso l.Function <> MaterialFunctionAssignment.StructuralDeck Then Return 14
            If doc Is Nothing Then Return 0
            If l.MaterialId.IntegerValue <> -1 AndAlso Not TypeOf doc.GetElement(l.MaterialId) Is Material Then Return 15
            If l.Function = MaterialFunctionAssignment.StructuralDeck AndAlso Not TypeOf doc.GetElement(l.DeckProfileId) Is FamilySymbol Then Return 18
            Return 0
        End Function

        Friend Function Clone() As CompoundStructure
            Return New CompoundStructure With {.Layers = Layers.Select(Function(l) l.Clone()).ToList()}
        End Function
    End Class

    Public Class CompoundStructureLayer
        Public Property Width As Double
        Public Property [Function] As MaterialFunctionAssignment
        Public Property MaterialId As ElementId = ElementId.InvalidElementId
        Public Property DeckProfileId As ElementId = ElementId.InvalidElementId
        Public Property DeckEmbeddingType As StructDeckEmbeddingType

        Public Sub New()
        End Sub

        Public Sub New(width As Double, [function] As MaterialFunctionAssignment, materialId As ElementId)
            Me.Width = width
            Me.Function = [function]
            Me.MaterialId = materialId
        End Sub

        Friend Function Clone() As CompoundStructureLayer
            Return DirectCast(MemberwiseClone(), CompoundStructureLayer)
        End Function
    End Class

End Namespace
