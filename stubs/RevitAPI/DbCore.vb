' Stand-in for Revit 2019's Autodesk.Revit.DB core: ElementId, Element, Parameter, ParameterSet, Definition.
' An element lives in an in-memory Document (DbDocument.vb); its parameters carry storage types and values.

Namespace Autodesk.Revit.DB

    Public Class ElementId
        Public ReadOnly Property IntegerValue As Integer

        Public Sub New(id As Integer)
            IntegerValue = id
        End Sub

        Public Shared ReadOnly Property InvalidElementId As New ElementId(-1)

        Public Shared Operator =(a As ElementId, b As ElementId) As Boolean
            If a Is Nothing OrElse b Is Nothing Then Return a Is b
            Return a.IntegerValue = b.IntegerValue
        End Operator

        Public Shared Operator <>(a As ElementId, b As ElementId) As Boolean
            Return Not a = b
        End Operator

        Public Overrides Function Equals(obj As Object) As Boolean
            Dim o = TryCast(obj, ElementId)
            Return o IsNot Nothing AndAlso o.IntegerValue = IntegerValue
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return IntegerValue
        End Function

        Public Overrides Function ToString() As String
            Return IntegerValue.ToString()
        End Function
    End Class

    ''' <summary>A parameter's name, group and type.</summary>
    Public MustInherit Class Definition
        Public Overridable ReadOnly Property Name As String
        Public Overridable ReadOnly Property ParameterGroup As BuiltInParameterGroup = BuiltInParameterGroup.INVALID
        Public Overridable ReadOnly Property ParameterType As ParameterType = ParameterType.Invalid

        Protected Sub New(name As String)
            Me.Name = name
        End Sub

        Protected Sub New(name As String, group As BuiltInParameterGroup, type As ParameterType)
            Me.Name = name
            ParameterGroup = group
            ParameterType = type
        End Sub
    End Class

    Public Class InternalDefinition
        Inherits Definition

        Friend Sub New(name As String, group As BuiltInParameterGroup, type As ParameterType)
            MyBase.New(name, group, type)
        End Sub
    End Class

    Public Class Parameter
        Friend Element As Element
        Friend BuiltIn As BuiltInParameter
        Friend IsBuiltIn As Boolean
        ''' <summary>Double (internal units), Integer, String or ElementId; Nothing when unset.</summary>
        Friend Value As Object

        Public ReadOnly Property Definition As Definition
        Public ReadOnly Property StorageType As StorageType
        Public Property IsReadOnly As Boolean

        Friend Sub New(owner As Element, def As Definition, storage As StorageType)
            Element = owner
            Definition = def
            StorageType = storage
        End Sub

        Public ReadOnly Property HasValue As Boolean
            Get
                Return Value IsNot Nothing
            End Get
        End Property

        Public Function AsDouble() As Double
            Return If(StorageType = StorageType.Double AndAlso Value IsNot Nothing, CDbl(Value), 0.0)
        End Function

        Public Function AsInteger() As Integer
            Return If(StorageType = StorageType.Integer AndAlso Value IsNot Nothing, CInt(Value), 0)
        End Function

        Public Function AsString() As String
            Return If(StorageType = StorageType.String, CStr(Value), Nothing)
        End Function

        Public Function AsElementId() As ElementId
            Return If(TryCast(Value, ElementId), ElementId.InvalidElementId)
        End Function

        Public Function [Set](v As Double) As Boolean
            Return SetValue(StorageType.Double, v)
        End Function

        Public Function [Set](v As Integer) As Boolean
            Return SetValue(StorageType.Integer, v)
        End Function

        Public Function [Set](v As String) As Boolean
            Return SetValue(StorageType.String, v)
        End Function

        Public Function [Set](v As ElementId) As Boolean
            Return SetValue(StorageType.ElementId, v)
        End Function

        Private Function SetValue(storage As StorageType, v As Object) As Boolean
            If Element IsNot Nothing AndAlso Element.Document IsNot Nothing Then Element.Document.EnsureModifiable()
            If IsReadOnly OrElse storage <> StorageType Then Return False
            Value = v
            Return True
        End Function

        Friend Function Clone(owner As Element) As Parameter
            Dim p = DirectCast(MemberwiseClone(), Parameter)
            p.Element = owner
            Return p
        End Function
    End Class

    Public Class ParameterSet
        Implements IEnumerable

        Private ReadOnly mItems As List(Of Parameter)

        Friend Sub New(items As List(Of Parameter))
            mItems = items
        End Sub

        Public Function ForwardIterator() As ParameterSetIterator
            Return New ParameterSetIterator(mItems.ToArray())
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return mItems.ToArray().GetEnumerator()
        End Function
    End Class

    Public Class ParameterSetIterator
        Private ReadOnly mItems As Object()
        Private mPos As Integer = -1

        Friend Sub New(items As Object())
            mItems = items
        End Sub

        Public Function MoveNext() As Boolean
            mPos += 1
            Return mPos < mItems.Length
        End Function

        Public Sub Reset()
            mPos = -1
        End Sub

        Public ReadOnly Property Current As Object
            Get
                Return If(mPos >= 0 AndAlso mPos < mItems.Length, mItems(mPos), Nothing)
            End Get
        End Property
    End Class

    Partial Public Class Element
        Public ReadOnly Property Document As Document
            Get
                Return mDocument
            End Get
        End Property

        Friend mDocument As Document
        Friend mId As ElementId = ElementId.InvalidElementId
        Friend mUniqueId As String
        Friend mName As String = ""
        Friend CategoryId As Integer
        Friend TypeId As ElementId = ElementId.InvalidElementId
        Friend HostId As ElementId = ElementId.InvalidElementId
        Friend mLevelId As ElementId = ElementId.InvalidElementId
        Friend AnalyticalModelId As ElementId = ElementId.InvalidElementId
        Friend mLocation As Location
        Friend mPinned As Boolean
        Friend Params As New List(Of Parameter)
        Friend Entities As New Dictionary(Of Guid, ExtensibleStorage.Entity)

        Friend Sub New()
        End Sub

        Public ReadOnly Property Id As ElementId
            Get
                Return mId
            End Get
        End Property

        Public ReadOnly Property UniqueId As String
            Get
                Return mUniqueId
            End Get
        End Property

        Public Overridable Property Name As String
            Get
                Return mName
            End Get
            Set(value As String)
                Modify()
                If value <> mName AndAlso NameClashes(value) Then Throw New ArgumentException("The name '" & value & "' is already in use.")
                mName = value
            End Set
        End Property

        Public ReadOnly Property Category As Category
            Get
                If CategoryId = 0 OrElse mDocument Is Nothing Then Return Nothing
                Return mDocument.Settings.Categories.ById(CategoryId)
            End Get
        End Property

        Public Overridable ReadOnly Property LevelId As ElementId
            Get
                Return mLevelId
            End Get
        End Property

        Public ReadOnly Property Location As Location
            Get
                Return mLocation
            End Get
        End Property

        Public Property Pinned As Boolean
            Get
                Return mPinned
            End Get
            Set(value As Boolean)
                Modify()
                mPinned = value
            End Set
        End Property

        Public ReadOnly Property Parameters As ParameterSet
            Get
                Refresh()
                Return New ParameterSet(Params)
            End Get
        End Property

        ''' <summary>The built-in parameter, or Nothing when this element lacks it.</summary>
        Public Function Parameter(bip As BuiltInParameter) As Global.Autodesk.Revit.DB.Parameter
            Refresh()
            For Each p In Params
                If p.IsBuiltIn AndAlso p.BuiltIn = bip Then Return p
            Next
            Return Nothing
        End Function

        Public Function get_Parameter(bip As BuiltInParameter) As Global.Autodesk.Revit.DB.Parameter
            Return Parameter(bip)
        End Function

        Public Function LookupParameter(name As String) As Global.Autodesk.Revit.DB.Parameter
            Refresh()
            For Each p In Params
                If p.Definition.Name = name Then Return p
            Next
            Return Nothing
        End Function

        Public Function GetAnalyticalModel() As [Structure].AnalyticalModel
            If mDocument Is Nothing Then Return Nothing
            Return TryCast(mDocument.GetElement(AnalyticalModelId), [Structure].AnalyticalModel)
        End Function

        Public Function GetEntity(schema As ExtensibleStorage.Schema) As ExtensibleStorage.Entity
            Dim e As ExtensibleStorage.Entity = Nothing
            If schema IsNot Nothing AndAlso Entities.TryGetValue(schema.GUID, e) Then Return e
            Return Nothing
        End Function

        Public Sub SetEntity(entity As ExtensibleStorage.Entity)
            Modify()
            Entities(entity.Schema.GUID) = entity
        End Sub

        ''' <summary>Materials of this element: its material parameters and its (type's) compound structure layers.</summary>
        Public Function GetMaterialIds(returnPaintMaterials As Boolean) As ICollection(Of ElementId)
            Dim ids As New List(Of ElementId)
            Dim sources As New List(Of Element) From {Me}
            If mDocument IsNot Nothing AndAlso mDocument.GetElement(TypeId) IsNot Nothing Then sources.Add(mDocument.GetElement(TypeId))
            For Each src In sources
                For Each p In src.Params
                    Dim id = TryCast(p.Value, ElementId)
                    If id IsNot Nothing AndAlso TypeOf mDocument.GetElement(id) Is Material AndAlso Not ids.Contains(id) Then ids.Add(id)
                Next
                Dim hoa = TryCast(src, HostObjAttributes)
                If hoa IsNot Nothing AndAlso hoa.Compound IsNot Nothing Then
                    For Each l In hoa.Compound.Layers
                        If l.MaterialId.IntegerValue <> -1 AndAlso Not ids.Contains(l.MaterialId) Then ids.Add(l.MaterialId)
                    Next
                End If
            Next
            Return ids
        End Function

        ' ---- internals used by creation code, loaders and other parts of the stand-in ----

        ''' <summary>Throws unless the element's document has an open transaction.</summary>
        Friend Sub Modify()
            If mDocument IsNot Nothing Then mDocument.EnsureModifiable()
        End Sub

        ''' <summary>Adds (or updates) a built-in parameter; storage type from ParameterStorage.StorageOf.</summary>
        Friend Function AddParameter(bip As BuiltInParameter, Optional value As Object = Nothing, Optional isReadOnly As Boolean = False) As Parameter
            Dim p = Parameter(bip)
            If p Is Nothing Then
                Dim storage = ParameterStorage.StorageOf(bip)
                Dim name = BuiltInParameterName(bip)
                Dim isMaterial = storage = StorageType.ElementId AndAlso name.ToUpperInvariant().Contains("MATERIAL")
                Dim def As New InternalDefinition(name, If(isMaterial, BuiltInParameterGroup.PG_MATERIALS, BuiltInParameterGroup.INVALID),
                                                  If(isMaterial, ParameterType.Material, ParameterType.Invalid))
                p = New Parameter(Me, def, storage) With {.BuiltIn = bip, .IsBuiltIn = True, .IsReadOnly = isReadOnly}
                Params.Add(p)
            End If
            If value IsNot Nothing Then p.Value = value
            Return p
        End Function

        ''' <summary>Adds (or returns) a parameter known by name only (family, shared or analytical parameters).</summary>
        Friend Function AddParameter(def As Definition, storage As StorageType, Optional value As Object = Nothing) As Parameter
            Dim p = LookupParameter(def.Name)
            If p Is Nothing Then
                p = New Parameter(Me, def, storage)
                Params.Add(p)
            End If
            If value IsNot Nothing Then p.Value = value
            Return p
        End Function

        Friend Function AddParameter(name As String, storage As StorageType, Optional value As Object = Nothing) As Parameter
            Dim type = If(storage = StorageType.ElementId AndAlso name.ToUpperInvariant().Contains("MATERIAL"), ParameterType.Material, ParameterType.Invalid)
            Return AddParameter(New InternalDefinition(name, If(type = ParameterType.Material, BuiltInParameterGroup.PG_MATERIALS, BuiltInParameterGroup.INVALID), type), storage, value)
        End Function

        ''' <summary>Display names of the built-in parameters the add-in looks up by name; others show their enum name.</summary>
        Friend Shared Function BuiltInParameterName(bip As BuiltInParameter) As String
            Select Case bip
                Case BuiltInParameter.STRUCTURAL_MATERIAL_PARAM : Return "Structural Material"
                Case Else : Return bip.ToString()
            End Select
        End Function

        ''' <summary>Gives a new element the parameters its class carries (overridden per class).</summary>
        Friend Overridable Sub AddDefaultParameters()
            If Not TypeOf Me Is ElementType Then AddParameter(BuiltInParameter.ALL_MODEL_INSTANCE_COMMENTS)
        End Sub

        ''' <summary>Brings read-only parameters that mirror other state up to date before they are read.</summary>
        Friend Overridable Sub Refresh()
        End Sub

        ''' <summary>True when another element of this class with the given name would clash (names unique per scope).</summary>
        Friend Overridable Function NameClashes(name As String) As Boolean
            Return False
        End Function

        ''' <summary>True when this element cannot exist without the element with the given id.</summary>
        Friend Overridable Function DependsOn(id As ElementId) As Boolean
            Return TypeId = id OrElse HostId = id OrElse mLevelId = id
        End Function

        ''' <summary>A copy of this element's state for rollback (see Document.TakeSnapshot).</summary>
        Friend Function CopyState() As Element
            Dim c = DirectCast(MemberwiseClone(), Element)
            CopyFields(Me, c, c)
            Return c
        End Function

        ''' <summary>Writes a state taken by CopyState back into this element, keeping its identity.</summary>
        Friend Sub RestoreState(state As Element)
            CopyFields(state, Me, Me)
        End Sub

        Private Shared Sub CopyFields(src As Element, dst As Element, owner As Element)
            Dim t = src.GetType()
            While t IsNot Nothing AndAlso t IsNot GetType(Object)
                For Each f In t.GetFields(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.DeclaredOnly)
                    f.SetValue(dst, DeepCopy(f.GetValue(src), owner))
                Next
                t = t.BaseType
            End While
        End Sub

        Private Shared Function DeepCopy(v As Object, owner As Element) As Object
            If v Is Nothing Then Return Nothing
            If TypeOf v Is List(Of Parameter) Then Return DirectCast(v, List(Of Parameter)).Select(Function(p) p.Clone(owner)).ToList()
            If TypeOf v Is Location Then Return DirectCast(v, Location).Clone()
            If TypeOf v Is CompoundStructure Then Return DirectCast(v, CompoundStructure).Clone()
            Dim t = v.GetType()
            If t.IsGenericType AndAlso (t.GetGenericTypeDefinition() Is GetType(List(Of )) OrElse t.GetGenericTypeDefinition() Is GetType(Dictionary(Of ,))) Then
                Return Activator.CreateInstance(t, v)
            End If
            Return v
        End Function
    End Class

End Namespace
