' Stand-in for Revit 2019's structural analysis elements (Autodesk.Revit.DB.Structure): AnalyticalModel (curves computed
' from its physical element when read), StructuralType, trusses and rebar, with the enum names the add-in uses.

Namespace Autodesk.Revit.DB.Structure

    Public Enum StructuralType
        NonStructural = 0
        Beam = 1
        Brace = 2
        Column = 3
        Footing = 4
    End Enum

    ''' <summary>Which curves of an analytical model to return (ActiveAdditionalCurves, Arc, RigidLink and SupportCurves as the add-in names them).</summary>
    Public Enum AnalyticalCurveType
        ActiveCurves = 0
        RigidLinkHead = 1
        RigidLinkTail = 2
        RigidLink = 3
        ActiveAdditionalCurves = 4
        Arc = 5
        SupportCurves = 6
    End Enum

    Public Enum AnalyticalElementSelector
        Start = 0
        [End] = 1
    End Enum

    ''' <summary>The analytical model of a structural element (its HostId). Curves follow the element's location, levels and
    ''' heights at the moment they are read, shifted by the end offsets. Release settings are parameters of the model.</summary>
    Public Class AnalyticalModel
        Inherits Element

        Friend Enabled As Boolean = True
        Friend StartOffset As New XYZ(0, 0, 0)
        Friend EndOffset As New XYZ(0, 0, 0)

        Friend Sub New()
        End Sub

        ''' <summary>Creates the model of a new structural element and links the element to it.</summary>
        Friend Shared Function Attach(host As Element) As AnalyticalModel
            Dim m = host.Document.AddElement(New AnalyticalModel With {.HostId = host.Id, .mName = host.Name})
            host.AnalyticalModelId = m.Id
            Return m
        End Function

        Private ReadOnly Property Host As Element
            Get
                Return mDocument?.GetElement(HostId)
            End Get
        End Property

        Friend Overrides Sub AddDefaultParameters()
            MyBase.AddDefaultParameters()
            Dim fi = TryCast(Host, FamilyInstance)
            If fi Is Nothing Then Return
            Dim names As New List(Of String)
            Dim dofs = {"FX", "FY", "FZ", "MX", "MY", "MZ"}
            If fi.StructuralType = StructuralType.Column Then
                For Each side In {"BOTTOM", "TOP"}
                    names.Add("MEMBER_" & side & "_RELEASES_PARAM")
                    For Each kind In {"DIRECTION", "ROTATION"}
                        names.AddRange({"X", "Y", "Z"}.Select(Function(a) "MEMBER_COLUMN_" & side & "_RELEASED_" & kind & "_" & a))
                    Next
                Next
                For Each side In {"BASE", "TOP"}
                    names.Add("COLUMN_" & side & "_RELEASE")
                    names.AddRange(dofs.Select(Function(d) "COLUMN_" & side & "_" & d))
                Next
            Else
                names.AddRange({"STRUCTURAL_BEHAVIOR_LEFTSIDE_RELEASED", "STRUCTURAL_BEHAVIOR_RIGHTSIDE_RELEASED", "STRUCTURAL_BEND_DIR_RELEASE", "STRUCTURAL_WARPING_RELEASE"})
                For Each side In {"START", "END"}
                    names.Add("STRUCTURAL_MEMBER_RELEASE_" & side)
                    For Each kind In {"TRANSLATION", "ROTATION"}
                        names.AddRange({"X", "Y", "Z"}.Select(Function(a) "STRUCTURAL_MEMBER_" & side & "_RELEASE_" & kind & "_" & a))
                    Next
                    names.AddRange(dofs.Select(Function(d) side & "_" & d))
                Next
            End If
            For Each n In names
                Dim bip = CType([Enum].Parse(GetType(BuiltInParameter), n), BuiltInParameter)
                If Parameter(bip) Is Nothing Then AddParameter(bip, 0)
            Next
            If LookupParameter("Analytical Material") Is Nothing Then
                ' The physical material: the instance's, else its type's.
                Dim material = ElementId.InvalidElementId
                For Each source In {fi, mDocument.GetElement(fi.TypeId)}
                    Dim p = source?.Parameter(BuiltInParameter.STRUCTURAL_MATERIAL_PARAM)
                    If material.IntegerValue = -1 AndAlso p?.AsElementId() IsNot Nothing Then material = p.AsElementId()
                Next
                AddParameter("Analytical Material", StorageType.ElementId, material)
            End If
        End Sub

        Public Function IsEnabled() As Boolean
            Return Enabled
        End Function

        Public Sub SetOffset(selector As AnalyticalElementSelector, offset As XYZ)
            Modify()
            If selector = AnalyticalElementSelector.Start Then StartOffset = offset Else EndOffset = offset
        End Sub

        ''' <summary>ActiveCurves: the member line, the wall's outline or the floor's boundary. Arc: the active curves that are
        ''' arcs. SupportCurves: the element's own location curve. The other kinds (rigid links, additional curves) are empty.</summary>
        Public Function GetCurves(curveType As AnalyticalCurveType) As IList(Of Curve)
            Select Case curveType
                Case AnalyticalCurveType.ActiveCurves
                    Return ActiveCurves()
                Case AnalyticalCurveType.Arc
                    Return ActiveCurves().Where(Function(c) TypeOf c Is Arc).ToList()
                Case AnalyticalCurveType.SupportCurves
                    Dim lc = TryCast(Host.Location, LocationCurve)
                    Return If(lc Is Nothing, New List(Of Curve), New List(Of Curve) From {lc.Curve})
                Case Else
                    Return New List(Of Curve)
            End Select
        End Function

        Public Function IsSingleCurve() As Boolean
            Return ActiveCurves().Count = 1
        End Function

        Public Function GetCurve() As Curve
            Dim curves = ActiveCurves()
            If curves.Count <> 1 Then Throw New InvalidOperationException("The analytical model is not a single curve.")
            Return curves(0)
        End Function

        ''' <summary>The point of a point-like model (an isolated foundation).</summary>
        Public Function GetPoint() As XYZ
            Dim lp = TryCast(Host.Location, LocationPoint)
            Dim fi = TryCast(Host, FamilyInstance)
            If lp Is Nothing OrElse (fi IsNot Nothing AndAlso fi.StructuralType = StructuralType.Column) Then
                Throw New InvalidOperationException("The analytical model is not a point.")
            End If
            Return lp.Point + StartOffset
        End Function

        Private Function ActiveCurves() As List(Of Curve)
            Dim h = Host
            Dim result As New List(Of Curve)
            If TypeOf h Is Wall Then
                Dim c = TryCast(h.Location, LocationCurve)?.Curve
                Dim zBottom = LevelZ(h.Parameter(BuiltInParameter.WALL_BASE_CONSTRAINT)) + ParamValue(h, BuiltInParameter.WALL_BASE_OFFSET)
                Dim topLevel = h.Parameter(BuiltInParameter.WALL_HEIGHT_TYPE)
                Dim zTop = If(TypeOf mDocument.GetElement(topLevel?.AsElementId()) Is Level,
                              LevelZ(topLevel) + ParamValue(h, BuiltInParameter.WALL_TOP_OFFSET),
                              zBottom + ParamValue(h, BuiltInParameter.WALL_USER_HEIGHT_PARAM))
                If c Is Nothing OrElse zTop - zBottom < 0.0001 Then Return result
                Dim bottom = AtZ(c, zBottom), top = AtZ(c, zTop)
                result.Add(bottom)
                result.Add(Line.CreateBound(bottom.GetEndPoint(1), top.GetEndPoint(1)))
                result.Add(Reversed(top))
                result.Add(Line.CreateBound(top.GetEndPoint(0), bottom.GetEndPoint(0)))
            ElseIf TypeOf h Is Floor Then
                result.AddRange(DirectCast(h, Floor).Profile)
            ElseIf TypeOf h.Location Is LocationCurve Then
                result.Add(Shifted(DirectCast(h.Location, LocationCurve).Curve))
            ElseIf TypeOf h.Location Is LocationPoint AndAlso TypeOf h Is FamilyInstance AndAlso DirectCast(h, FamilyInstance).StructuralType = StructuralType.Column Then
                Dim p = DirectCast(h.Location, LocationPoint).Point
                Dim zBase = LevelZ(h.Parameter(BuiltInParameter.FAMILY_BASE_LEVEL_PARAM)) + ParamValue(h, BuiltInParameter.FAMILY_BASE_LEVEL_OFFSET_PARAM)
                Dim zTop = LevelZ(h.Parameter(BuiltInParameter.FAMILY_TOP_LEVEL_PARAM)) + ParamValue(h, BuiltInParameter.FAMILY_TOP_LEVEL_OFFSET_PARAM)
                If Math.Abs(zTop - zBase) > 0.0001 Then result.Add(Shifted(Line.CreateBound(New XYZ(p.X, p.Y, zBase), New XYZ(p.X, p.Y, zTop))))
            End If
            Return result
        End Function

        Private Function LevelZ(levelParam As Parameter) As Double
            Dim lvl = If(levelParam Is Nothing, Nothing, TryCast(mDocument.GetElement(levelParam.AsElementId()), Level))
            Return If(lvl Is Nothing, 0.0, lvl.ProjectElevation)
        End Function

        Private Shared Function ParamValue(e As Element, bip As BuiltInParameter) As Double
            Dim p = e.Parameter(bip)
            Return If(p Is Nothing, 0.0, p.AsDouble())
        End Function

        Private Shared Function AtZ(c As Curve, z As Double) As Curve
            Return Location.MapCurve(c, Function(p) New XYZ(p.X, p.Y, z))
        End Function

        Private Shared Function Reversed(c As Curve) As Curve
            If TypeOf c Is Line Then Return Line.CreateBound(c.GetEndPoint(1), c.GetEndPoint(0))
            Dim pts = c.Tessellate()
            Return Arc.Create(c.GetEndPoint(1), c.GetEndPoint(0), pts(pts.Count \ 2))
        End Function

        ''' <summary>The curve with its start moved by the start offset and its end by the end offset.</summary>
        Private Function Shifted(c As Curve) As Curve
            If StartOffset.IsZeroLength() AndAlso EndOffset.IsZeroLength() Then Return c
            Dim p0 = c.GetEndPoint(0) + StartOffset, p1 = c.GetEndPoint(1) + EndOffset
            If TypeOf c Is Line Then Return Line.CreateBound(p0, p1)
            Dim pts = c.Tessellate()
            Return Arc.Create(p0, p1, pts(pts.Count \ 2) + 0.5 * (StartOffset + EndOffset))
        End Function
    End Class

    ''' <summary>What a truss says about one element: the truss it belongs to, or InvalidElementId.</summary>
    Public Class TrussMemberInfo
        Public hostTrussId As ElementId = ElementId.InvalidElementId
    End Class

    ''' <summary>A truss and the ids of its member elements.</summary>
    Public Class Truss
        Inherits Element

        Friend Members As New List(Of ElementId)

        Friend Sub New()
        End Sub

        Public Function GetTrussMemberInfo(elemId As ElementId) As TrussMemberInfo
            Return New TrussMemberInfo With {.hostTrussId = If(Members.Contains(elemId), Id, ElementId.InvalidElementId)}
        End Function
    End Class

    Public Class Rebar
        Inherits Element

        Friend Sub New()
        End Sub
    End Class
End Namespace
