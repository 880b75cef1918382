' Stand-in for Revit 2019's document settings and categories (Autodesk.Revit.DB Settings, Categories, Category,
' CategoryNameMap(Iterator), CategorySet). A built-in category's id is its BuiltInCategory value.

Namespace Autodesk.Revit.DB

    Public Class Settings
        Public ReadOnly Property Categories As Categories

        Friend Sub New(doc As Document)
            Categories = New Categories(doc)
        End Sub
    End Class

    Public Class Categories
        Private ReadOnly mDoc As Document
        Private ReadOnly mById As New Dictionary(Of Integer, Category)

        Friend Sub New(doc As Document)
            mDoc = doc
        End Sub

        Default Public ReadOnly Property Item(bic As BuiltInCategory) As Category
            Get
                Return ById(CInt(bic))
            End Get
        End Property

        Public Function NewSubcategory(parent As Category, name As String) As Category
            mDoc.EnsureModifiable()
            Return AddSubcategory(parent, name, mDoc.NewId())
        End Function

        ''' <summary>A built-in category (made on first use) or a subcategory; Nothing for unknown ids.</summary>
        Friend Function ById(id As Integer) As Category
            Dim c As Category = Nothing
            If mById.TryGetValue(id, c) Then Return c
            If [Enum].IsDefined(GetType([Structure].LoadCaseCategory), id) Then Return ById(BuiltInCategory.OST_LoadCases).Children.Values.First(Function(x) x.Id.IntegerValue = id)
            If Not [Enum].IsDefined(GetType(BuiltInCategory), id) Then Return Nothing
            ' OST_StructuralColumns -> "Structural Columns"
            Dim name = Text.RegularExpressions.Regex.Replace(CType(id, BuiltInCategory).ToString().Substring(4), "(?<=[a-z])(?=[A-Z])", " ")
            c = New Category(mDoc, New ElementId(id), name, Nothing)
            mById(id) = c
            ' The built-in load case categories (Dead Loads, ...) are subcategories of Structural Load Cases.
            If id = BuiltInCategory.OST_LoadCases Then
                For Each lcc As [Structure].LoadCaseCategory In [Enum].GetValues(GetType([Structure].LoadCaseCategory))
                    AddSubcategory(c, If(lcc = [Structure].LoadCaseCategory.RoofLive, "Roof Live", lcc.ToString()) & " Loads", lcc)
                Next
            End If
            Return c
        End Function

        ''' <summary>Adds a subcategory with a given id (the XML loader passes the saved one).</summary>
        Friend Function AddSubcategory(parent As Category, name As String, id As Integer) As Category
            If parent.Children.ContainsKey(name) Then Throw New ArgumentException("The name '" & name & "' is already in use.")
            Dim c As New Category(mDoc, New ElementId(id), name, parent)
            parent.Children(name) = c
            mById(id) = c
            Return c
        End Function
    End Class

    Public Class Category
        Private ReadOnly mDoc As Document
        Friend ReadOnly Parent As Category
        Friend ReadOnly Children As New SortedDictionary(Of String, Category)(StringComparer.OrdinalIgnoreCase)
        Friend MaterialId As ElementId = ElementId.InvalidElementId

        Friend Sub New(doc As Document, id As ElementId, name As String, parent As Category)
            mDoc = doc
            Me.Id = id
            Me.Name = name
            Me.Parent = parent
        End Sub

        Public ReadOnly Property Id As ElementId
        Public ReadOnly Property Name As String

        Public ReadOnly Property Material As Material
            Get
                Return TryCast(mDoc.GetElement(MaterialId), Material)
            End Get
        End Property

        Public ReadOnly Property SubCategories As CategoryNameMap
            Get
                Return New CategoryNameMap(Children.Values.ToArray())
            End Get
        End Property
    End Class

    Public Class CategoryNameMap
        Private ReadOnly mItems As Category()

        Friend Sub New(items As Category())
            mItems = items
        End Sub

        Public Function ForwardIterator() As CategoryNameMapIterator
            Return New CategoryNameMapIterator(mItems)
        End Function
    End Class

    Public Class CategoryNameMapIterator
        Inherits ParameterSetIterator

        Friend Sub New(items As Object())
            MyBase.New(items)
        End Sub
    End Class

    Public Class CategorySet
        Implements IEnumerable

        Friend Items As New List(Of Category)

        Public Function Insert(category As Category) As Boolean
            If category Is Nothing OrElse Items.Contains(category) Then Return False
            Items.Add(category)
            Return True
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Items.GetEnumerator()
        End Function
    End Class

End Namespace
