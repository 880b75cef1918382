' Stand-in for Revit 2019's structural loads (Autodesk.Revit.DB.Structure): load natures, usages, cases and combinations,
' and point, line and area loads, as elements of the in-memory document.

Namespace Autodesk.Revit.DB.Structure

    ''' <summary>The built-in load case categories; each value is the id of its category.</summary>
    Public Enum LoadCaseCategory
        Dead = -2005211
        Live = -2005212
        Wind = -2005213
        Snow = -2005214
        RoofLive = -2005215
        Accidental = -2005216
        Temperature = -2005217
        Seismic = -2005218
    End Enum

    ''' <summary>Shared checks of the named load elements.</summary>
    Friend Module LoadElements
        ''' <summary>Registers a new named element after checking the transaction and that the name is new among its class.</summary>
        Friend Function AddNamed(Of T As Element)(doc As Document, e As T, name As String) As T
            doc.EnsureModifiable()
            CheckNewName(doc, GetType(T), name)
            e.mName = name
            Return doc.AddElement(e)
        End Function
    End Module

    Public Class LoadNature
        Inherits Element

        Friend Overrides Function NameClashes(name As String) As Boolean
            Return NameTakenInClass(name)
        End Function

        Friend Sub New()
        End Sub

        Public Shared Function Create(doc As Document, name As String) As LoadNature
            Return AddNamed(doc, New LoadNature(), name)
        End Function
    End Class

    Public Class LoadUsage
        Inherits Element

        Friend Overrides Function NameClashes(name As String) As Boolean
            Return NameTakenInClass(name)
        End Function

        Friend Sub New()
        End Sub

        Public Shared Function Create(doc As Document, name As String) As LoadUsage
            Return AddNamed(doc, New LoadUsage(), name)
        End Function
    End Class

    Public Class LoadCase
        Inherits Element

        Friend Overrides Function NameClashes(name As String) As Boolean
            Return NameTakenInClass(name)
        End Function

        Friend mNatureId As ElementId = ElementId.InvalidElementId
        Friend mSubcategoryId As ElementId = ElementId.InvalidElementId

        Friend Sub New()
            CategoryId = CInt(BuiltInCategory.OST_LoadCases)
        End Sub

        ''' <summary>A case in a built-in load case category.</summary>
        Public Shared Function Create(doc As Document, name As String, natureId As ElementId, category As LoadCaseCategory) As LoadCase
            Return CreateCase(doc, name, natureId, New ElementId(CInt(category)), False)
        End Function

        ''' <summary>A case in a subcategory of the load cases category.</summary>
        Public Shared Function Create(doc As Document, name As String, natureId As ElementId, subcategoryId As ElementId) As LoadCase
            Return CreateCase(doc, name, natureId, subcategoryId, True)
        End Function

        Private Shared Function CreateCase(doc As Document, name As String, natureId As ElementId, subcategoryId As ElementId, checkSubcategory As Boolean) As LoadCase
            If Not TypeOf doc.GetElement(natureId) Is LoadNature Then Throw New ArgumentException("natureId is not a load nature.")
            If checkSubcategory AndAlso (subcategoryId Is Nothing OrElse doc.Settings.Categories.ById(subcategoryId.IntegerValue) Is Nothing) Then
                Throw New ArgumentException("subcategoryId is not a load case category.")
            End If
            Return AddNamed(doc, New LoadCase With {.mNatureId = natureId, .mSubcategoryId = subcategoryId}, name)
        End Function

        Public Property NatureId As ElementId
            Get
                Return mNatureId
            End Get
            Set(value As ElementId)
                Modify()
                If Not TypeOf mDocument.GetElement(value) Is LoadNature Then Throw New ArgumentException("The id is not a load nature.")
                mNatureId = value
            End Set
        End Property

        Public Property SubcategoryId As ElementId
            Get
                Return mSubcategoryId
            End Get
            Set(value As ElementId)
                Modify()
                mSubcategoryId = value
            End Set
        End Property
    End Class

    ''' <summary>One case or combination of a combination, with its factor.</summary>
    Public Class LoadComponent
        Public Sub New(loadCaseOrCombinationId As ElementId, factor As Double)
            Me.LoadCaseOrCombinationId = loadCaseOrCombinationId
            Me.Factor = factor
        End Sub

        Public ReadOnly Property LoadCaseOrCombinationId As ElementId
        Public ReadOnly Property Factor As Double
    End Class

    Public Class LoadCombination
        Inherits Element

        Friend Overrides Function NameClashes(name As String) As Boolean
            Return NameTakenInClass(name)
        End Function

        Friend Components As New List(Of LoadComponent)
        Friend UsageIds As New List(Of ElementId)

        Friend Sub New()
        End Sub

        Public Shared Function Create(doc As Document, name As String) As LoadCombination
            Return AddNamed(doc, New LoadCombination(), name)
        End Function

        Public Function GetComponents() As IList(Of LoadComponent)
            Return New List(Of LoadComponent)(Components)
        End Function

        ''' <summary>Replaces the components; each must name a load case or another combination.</summary>
        Public Sub SetComponents(components As IList(Of LoadComponent))
            Modify()
            For Each c In components
                Dim e = mDocument.GetElement(c.LoadCaseOrCombinationId)
                If Not (TypeOf e Is LoadCase OrElse (TypeOf e Is LoadCombination AndAlso e IsNot Me)) Then
                    Throw New ArgumentException("A component is not a load case or another combination.")
                End If
            Next
            Me.Components = New List(Of LoadComponent)(components)
        End Sub

        Public Sub SetUsageIds(usageIds As IList(Of ElementId))
            Modify()
            If usageIds.Any(Function(id) Not TypeOf mDocument.GetElement(id) Is LoadUsage) Then Throw New ArgumentException("An id is not a load usage.")
            Me.UsageIds = New List(Of ElementId)(usageIds)
        End Sub
    End Class

    ''' <summary>What point, line and area loads share: the load case they belong to.</summary>
    Public MustInherit Class LoadBase
        Inherits Element

        Friend mLoadCaseId As ElementId = ElementId.InvalidElementId

        Public Property LoadCaseId As ElementId
            Get
                Return mLoadCaseId
            End Get
            Set(value As ElementId)
                Modify()
                If Not TypeOf mDocument.GetElement(value) Is LoadCase Then Throw New ArgumentException("The id is not a load case.")
                mLoadCaseId = value
            End Set
        End Property

        Public ReadOnly Property LoadCaseName As String
            Get
                Dim lc = mDocument?.GetElement(mLoadCaseId)
                Return If(lc Is Nothing, "", lc.Name)
            End Get
        End Property

        ''' <summary>Registers a new load in the document's first load case, as Revit does.</summary>
        Friend Shared Function AddLoad(Of T As LoadBase)(doc As Document, load As T) As T
            Dim firstCase = doc.Elements.OfType(Of LoadCase)().FirstOrDefault()
            If firstCase IsNot Nothing Then load.mLoadCaseId = firstCase.Id
            Return doc.AddElement(load)
        End Function

        Friend Overrides Sub AddDefaultParameters()
            MyBase.AddDefaultParameters()
            AddParameter(BuiltInParameter.LOAD_COMMENTS)
            If Parameter(BuiltInParameter.LOAD_USE_LOCAL_COORDINATE_SYSTEM) Is Nothing Then AddParameter(BuiltInParameter.LOAD_USE_LOCAL_COORDINATE_SYSTEM, 0)
            AddParameter(BuiltInParameter.IFC_EXPORT_ELEMENT_AS)
        End Sub
    End Class

    ''' <summary>A force and moment at a point. The vectors are its LOAD_FORCE_FX..LOAD_MOMENT_MZ parameters.</summary>
    Public Class PointLoad
        Inherits LoadBase

        Private Shared ReadOnly Components As BuiltInParameter() = {BuiltInParameter.LOAD_FORCE_FX, BuiltInParameter.LOAD_FORCE_FY, BuiltInParameter.LOAD_FORCE_FZ,
            BuiltInParameter.LOAD_MOMENT_MX, BuiltInParameter.LOAD_MOMENT_MY, BuiltInParameter.LOAD_MOMENT_MZ}

        Friend Sub New()
        End Sub

        Public Shared Function Create(doc As Document, point As XYZ, forceVector As XYZ, momentVector As XYZ, symbol As Object, plane As Object) As PointLoad
            doc.EnsureModifiable()
            Dim load As New PointLoad()
            load.SetLocation(New LocationPoint With {.mPoint = point})
            AddLoad(doc, load)
            load.SetVectors(forceVector, momentVector)
            Return load
        End Function

        Friend Overrides Sub AddDefaultParameters()
            MyBase.AddDefaultParameters()
            For Each bip In Components
                If Parameter(bip) Is Nothing Then AddParameter(bip, 0.0)
            Next
        End Sub

        Private Sub SetVectors(force As XYZ, moment As XYZ)
            For i = 0 To 2
                Parameter(Components(i)).Value = force(i)
                Parameter(Components(i + 3)).Value = moment(i)
            Next
        End Sub

        Private Function Vector(first As Integer) As XYZ
            Return New XYZ(Parameter(Components(first)).AsDouble(), Parameter(Components(first + 1)).AsDouble(), Parameter(Components(first + 2)).AsDouble())
        End Function

        Public ReadOnly Property Point As XYZ
            Get
                Return DirectCast(mLocation, LocationPoint).Point
            End Get
        End Property

        Public ReadOnly Property ForceVector As XYZ
            Get
                Return Vector(0)
            End Get
        End Property

        Public ReadOnly Property MomentVector As XYZ
            Get
                Return Vector(3)
            End Get
        End Property
    End Class

    ''' <summary>A load along a line, varying linearly from its start vectors to its end vectors.</summary>
    Public Class LineLoad
        Inherits LoadBase

        Friend mForce1, mForce2, mMoment1, mMoment2 As XYZ

        Friend Sub New()
        End Sub

        ''' <summary>A uniform load: the end vectors equal the start vectors.</summary>
        Public Shared Function Create(doc As Document, startPoint As XYZ, endPoint As XYZ, forceVector As XYZ, momentVector As XYZ, symbol As Object, plane As Object) As LineLoad
            doc.EnsureModifiable()
            Dim load As New LineLoad With {.mForce1 = forceVector, .mForce2 = forceVector, .mMoment1 = momentVector, .mMoment2 = momentVector}
            load.SetLocation(New LocationCurve With {.mCurve = Line.CreateBound(startPoint, endPoint)})
            Return AddLoad(doc, load)
        End Function

        Public ReadOnly Property StartPoint As XYZ
            Get
                Return DirectCast(mLocation, LocationCurve).Curve.GetEndPoint(0)
            End Get
        End Property

        Public ReadOnly Property EndPoint As XYZ
            Get
                Return DirectCast(mLocation, LocationCurve).Curve.GetEndPoint(1)
            End Get
        End Property

        Public Property ForceVector1 As XYZ
            Get
                Return mForce1
            End Get
            Set(value As XYZ)
                Modify()
                mForce1 = value
            End Set
        End Property

        Public Property ForceVector2 As XYZ
            Get
                Return mForce2
            End Get
            Set(value As XYZ)
                Modify()
                mForce2 = value
            End Set
        End Property

        Public Property MomentVector1 As XYZ
            Get
                Return mMoment1
            End Get
            Set(value As XYZ)
                Modify()
                mMoment1 = value
            End Set
        End Property

        Public Property MomentVector2 As XYZ
            Get
                Return mMoment2
            End Get
            Set(value As XYZ)
                Modify()
                mMoment2 = value
            End Set
        End Property
    End Class

    ''' <summary>A load over an area bounded by curve loops. A uniform load has one reference point; a varying one three,
    ''' with ForceVector1..3 acting at them.</summary>
    Public Class AreaLoad
        Inherits LoadBase

        Friend Loops As New List(Of CurveLoop)
        Friend RefPoints As New List(Of XYZ)
        Friend mForce1, mForce2, mForce3 As XYZ

        Friend Sub New()
        End Sub

        Public Shared Function Create(doc As Document, loops As IList(Of CurveLoop), forceVector As XYZ, symbol As Object) As AreaLoad
            doc.EnsureModifiable()
            If loops Is Nothing OrElse loops.Count = 0 OrElse loops(0).Count() = 0 Then Throw New ArgumentException("The area load needs a closed loop.")
            Dim load As New AreaLoad With {.mForce1 = forceVector, .mForce2 = forceVector, .mForce3 = forceVector}
            load.Loops = loops.Select(AddressOf CopyLoop).ToList()
            load.RefPoints.Add(loops(0).First().GetEndPoint(0))
            Return AddLoad(doc, load)
        End Function

        Private Shared Function CopyLoop(source As CurveLoop) As CurveLoop
            Dim c As New CurveLoop()
            For Each crv In source
                c.Append(crv)
            Next
            Return c
        End Function

        Friend Overrides Sub AddDefaultParameters()
            MyBase.AddDefaultParameters()
            AddParameter(BuiltInParameter.OMNICLASS_CODE)
        End Sub

        Public Function GetLoops() As IList(Of CurveLoop)
            Return Loops.Select(AddressOf CopyLoop).ToList()
        End Function

        Public ReadOnly Property NumRefPoints As Integer
            Get
                Return RefPoints.Count
            End Get
        End Property

        Public Function GetRefPoint(index As Integer) As XYZ
            Return RefPoints(index)
        End Function

        Public Property ForceVector1 As XYZ
            Get
                Return mForce1
            End Get
            Set(value As XYZ)
                Modify()
                mForce1 = value
            End Set
        End Property

        Public Property ForceVector2 As XYZ
            Get
                Return mForce2
            End Get
            Set(value As XYZ)
                Modify()
                mForce2 = value
            End Set
        End Property

        Public Property ForceVector3 As XYZ
            Get
                Return mForce3
            End Get
            Set(value As XYZ)
                Modify()
                mForce3 = value
            End Set
        End Property
    End Class
End Namespace
