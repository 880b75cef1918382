' Stand-in for Revit 2019's FilteredElementCollector and element filters: they filter the document's elements
' for real, and OfClass/WherePasses narrow the collector in place.

Namespace Autodesk.Revit.DB

    Public MustInherit Class ElementFilter
        Friend MustOverride Function Passes(e As Element) As Boolean
    End Class

    ''' <summary>Elements whose class is exactly the given type.</summary>
    Public Class ElementClassFilter
        Inherits ElementFilter

        Private ReadOnly mType As Type

        Public Sub New(type As Type)
            mType = type
        End Sub

        Friend Overrides Function Passes(e As Element) As Boolean
            Return e.GetType() Is mType
        End Function
    End Class

    Public Class ElementCategoryFilter
        Inherits ElementFilter

        Private ReadOnly mCategory As Integer

        Public Sub New(category As BuiltInCategory)
            mCategory = category
        End Sub

        Friend Overrides Function Passes(e As Element) As Boolean
            Return e.CategoryId = mCategory
        End Function
    End Class

    Public Class LogicalAndFilter
        Inherits ElementFilter

        Private ReadOnly mA, mB As ElementFilter

        Public Sub New(a As ElementFilter, b As ElementFilter)
            mA = a
            mB = b
        End Sub

        Friend Overrides Function Passes(e As Element) As Boolean
            Return mA.Passes(e) AndAlso mB.Passes(e)
        End Function
    End Class

    Public Class FilteredElementCollector
        Private mElements As List(Of Element)

        Public Sub New(doc As Document)
            mElements = New List(Of Element)(doc.Elements)
        End Sub

        ''' <summary>Searches only the given elements (e.g. the selection).</summary>
        Public Sub New(doc As Document, ids As ICollection(Of ElementId))
            If ids.Count = 0 Then Throw New ArgumentException("The input collection of element ids is empty.")
            mElements = ids.Select(Function(id) doc.GetElement(id)).Where(Function(e) e IsNot Nothing).ToList()
        End Sub

        Public Function OfClass(type As Type) As FilteredElementCollector
            Return WherePasses(New ElementClassFilter(type))
        End Function

        Public Function WherePasses(filter As ElementFilter) As FilteredElementCollector
            mElements = mElements.Where(Function(e) filter.Passes(e)).ToList()
            Return Me
        End Function

        Public Function WhereElementIsNotElementType() As FilteredElementCollector
            mElements = mElements.Where(Function(e) Not TypeOf e Is ElementType).ToList()
            Return Me
        End Function

        Public Function ToElementIds() As ICollection(Of ElementId)
            Return mElements.Select(Function(e) e.Id).ToList()
        End Function
    End Class

End Namespace
