' Stand-in for Revit 2019's Autodesk.Revit.DB.Document and its transactions: an in-memory registry of elements
' with ids and unique ids, deletion with dependents, and Transaction/TransactionGroup that roll back by snapshot.

Namespace Autodesk.Revit.DB

    Partial Public Class Document
        Friend Elements As New List(Of Element)
        Private mById As New Dictionary(Of Integer, Element)
        Private mNextId As Integer = 1000
        Friend OpenTransaction As Transaction
        Friend ProjectBaseElevation As Double
        Friend Units As New Units()
        Friend Bindings As New List(Of KeyValuePair(Of Definition, List(Of Integer)))
        Private mSettings As Settings
        Private mCreate As Creation.Document
        Private mBindingMap As BindingMap

        Public Sub New()
            mSettings = New Settings(Me)
            mCreate = New Creation.Document(Me)
        End Sub

        Public Property PathName As String = ""

        Public ReadOnly Property Title As String
            Get
                Return If(PathName = "", "Project1", IO.Path.GetFileNameWithoutExtension(PathName))
            End Get
        End Property

        Public ReadOnly Property Settings As Settings
            Get
                Return mSettings
            End Get
        End Property

        Public ReadOnly Property Create As Creation.Document
            Get
                Return mCreate
            End Get
        End Property

        Public ReadOnly Property ParameterBindings As BindingMap
            Get
                If mBindingMap Is Nothing Then mBindingMap = New BindingMap(Me)
                Return mBindingMap
            End Get
        End Property

        Public Function GetUnits() As Units
            Return Units
        End Function

        Public Function GetElement(id As ElementId) As Element
            Dim e As Element = Nothing
            If id IsNot Nothing AndAlso mById.TryGetValue(id.IntegerValue, e) Then Return e
            Return Nothing
        End Function

        Public Function GetElement(uniqueId As String) As Element
            Return Elements.FirstOrDefault(Function(e) e.UniqueId = uniqueId)
        End Function

        ''' <summary>Deletes the elements and every element that depends on them; returns all deleted ids.</summary>
        Public Function Delete(ids As ICollection(Of ElementId)) As ICollection(Of ElementId)
            EnsureModifiable()
            Dim gone As New List(Of ElementId)
            Dim todo As New Queue(Of ElementId)(ids)
            While todo.Count > 0
                Dim e = GetElement(todo.Dequeue())
                If e Is Nothing Then Continue While
                RemoveElement(e)
                gone.Add(e.Id)
                For Each d In Elements.Where(Function(x) x.DependsOn(e.Id)).ToList()
                    todo.Enqueue(d.Id)
                Next
            End While
            Return gone
        End Function

        ''' <summary>Nothing to recompute: every derived value is computed when read.</summary>
        Public Sub Regenerate()
        End Sub

        ' ---- internals ----

        ''' <summary>Registers a new element: assigns document, id (next free or given) and a unique id; attaches bound shared parameters.</summary>
        Friend Function AddElement(Of T As Element)(e As T, Optional id As Integer = 0) As T
            If id = 0 Then id = mNextId
            If mById.ContainsKey(id) Then Throw New ArgumentException("Element id " & id & " is in use.")
            mNextId = Math.Max(mNextId, id + 1)
            e.mDocument = Me
            e.mId = New ElementId(id)
            If String.IsNullOrEmpty(e.mUniqueId) Then e.mUniqueId = Guid.NewGuid().ToString() & "-" & id.ToString("x8")
            Elements.Add(e)
            mById(id) = e
            e.AddDefaultParameters()
            For Each b In Bindings
                If b.Value.Contains(e.CategoryId) Then e.AddParameter(b.Key, SharedStorage(b.Key))
            Next
            Return e
        End Function

        Friend Sub RemoveElement(e As Element)
            Elements.Remove(e)
            mById.Remove(e.Id.IntegerValue)
        End Sub

        ''' <summary>A fresh id for objects that are not elements (subcategories).</summary>
        Friend Function NewId() As Integer
            mNextId += 1
            Return mNextId - 1
        End Function

        Friend Sub EnsureModifiable()
            If OpenTransaction Is Nothing Then Throw New InvalidOperationException("Attempt to modify the model outside of transaction.")
        End Sub

        ''' <summary>Binds a shared parameter to categories: every element of them, now and later, gets it. True if new.</summary>
        Friend Function BindParameter(def As Definition, categories As IEnumerable(Of Category)) As Boolean
            EnsureModifiable()
            If Bindings.Any(Function(b) b.Key.Name = def.Name) Then Return False
            Dim ids = categories.Select(Function(c) c.Id.IntegerValue).ToList()
            Bindings.Add(New KeyValuePair(Of Definition, List(Of Integer))(def, ids))
            For Each e In Elements.Where(Function(x) ids.Contains(x.CategoryId))
                e.AddParameter(def, SharedStorage(def))
            Next
            Return True
        End Function

        Private Shared Function SharedStorage(def As Definition) As StorageType
            Select Case def.ParameterType
                Case ParameterType.Text : Return StorageType.String
                Case ParameterType.Material : Return StorageType.ElementId
                Case Else : Return StorageType.Double
            End Select
        End Function

        Private Class Snapshot
            Public Elements As List(Of Element)
            Public States As List(Of Element)
            Public NextId As Integer
            Public Bindings As List(Of KeyValuePair(Of Definition, List(Of Integer)))
        End Class

        Friend Function TakeSnapshot() As Object
            Return New Snapshot With {.Elements = New List(Of Element)(Elements), .States = Elements.Select(Function(e) e.CopyState()).ToList(),
                                      .NextId = mNextId, .Bindings = New List(Of KeyValuePair(Of Definition, List(Of Integer)))(Bindings)}
        End Function

        ''' <summary>Puts the document back as it was at TakeSnapshot; elements keep their object identity.</summary>
        Friend Sub RestoreSnapshot(snap As Object)
            Dim s = DirectCast(snap, Snapshot)
            Elements = New List(Of Element)(s.Elements)
            mById = Elements.ToDictionary(Function(e) e.Id.IntegerValue)
            For i = 0 To s.Elements.Count - 1
                s.Elements(i).RestoreState(s.States(i))
            Next
            mNextId = s.NextId
            Bindings = New List(Of KeyValuePair(Of Definition, List(Of Integer)))(s.Bindings)
        End Sub
    End Class

    Public Class Transaction
        Implements IDisposable

        Private ReadOnly mDoc As Document
        Private ReadOnly mName As String
        Private mSnapshot As Object
        Private mStatus As TransactionStatus = TransactionStatus.Uninitialized

        Public Sub New(doc As Document, name As String)
            mDoc = doc
            mName = name
        End Sub

        Public Function Start() As TransactionStatus
            If mStatus = TransactionStatus.Started OrElse mDoc.OpenTransaction IsNot Nothing Then
                Throw New InvalidOperationException("A transaction is already open in this document.")
            End If
            mSnapshot = mDoc.TakeSnapshot()
            mDoc.OpenTransaction = Me
            mStatus = TransactionStatus.Started
            Return mStatus
        End Function

        Public Function Commit() As TransactionStatus
            If mStatus <> TransactionStatus.Started Then Throw New InvalidOperationException("The transaction has not been started.")
            mDoc.OpenTransaction = Nothing
            mSnapshot = Nothing
            mStatus = TransactionStatus.Committed
            Return mStatus
        End Function

        Public Function RollBack() As TransactionStatus
            If mStatus <> TransactionStatus.Started Then Throw New InvalidOperationException("The transaction has not been started.")
            mDoc.RestoreSnapshot(mSnapshot)
            mDoc.OpenTransaction = Nothing
            mSnapshot = Nothing
            mStatus = TransactionStatus.RolledBack
            Return mStatus
        End Function

        ''' <summary>A started transaction that was not committed is rolled back.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If mStatus = TransactionStatus.Started Then RollBack()
        End Sub
    End Class

    Public Class TransactionGroup
        Implements IDisposable

        Private ReadOnly mDoc As Document
        Private mSnapshot As Object
        Private mStatus As TransactionStatus = TransactionStatus.Uninitialized

        Public Sub New(doc As Document)
            mDoc = doc
        End Sub

        Public Function Start(name As String) As TransactionStatus
            If mStatus = TransactionStatus.Started OrElse mDoc.OpenTransaction IsNot Nothing Then
                Throw New InvalidOperationException("A group cannot start while a transaction is open.")
            End If
            mSnapshot = mDoc.TakeSnapshot()
            mStatus = TransactionStatus.Started
            Return mStatus
        End Function

        Public Function Commit() As TransactionStatus
            If mStatus <> TransactionStatus.Started Then Throw New InvalidOperationException("The group has not been started.")
            mSnapshot = Nothing
            mStatus = TransactionStatus.Committed
            Return mStatus
        End Function

        Public Function RollBack() As TransactionStatus
            If mStatus <> TransactionStatus.Started Then Throw New InvalidOperationException("The group has not been started.")
            If mDoc.OpenTransaction IsNot Nothing Then mDoc.OpenTransaction.RollBack()
            mDoc.RestoreSnapshot(mSnapshot)
            mSnapshot = Nothing
            mStatus = TransactionStatus.RolledBack
            Return mStatus
        End Function

        ''' <summary>A started group that was not committed rolls back everything done in it.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If mStatus = TransactionStatus.Started Then RollBack()
        End Sub
    End Class

    ''' <summary>The elements handed to a command (the add-in never reads it).</summary>
    Public Class ElementSet
        Implements IEnumerable

        Friend Items As New List(Of Element)

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Items.GetEnumerator()
        End Function
    End Class

    Public Class Units
        Friend Display As New Dictionary(Of UnitType, DisplayUnitType) From {{UnitType.UT_Force, DisplayUnitType.DUT_KIPS}}

        Public Function GetFormatOptions(unitType As UnitType) As FormatOptions
            Dim dut As DisplayUnitType = Nothing
            If Not Display.TryGetValue(unitType, dut) Then Return Nothing
            Return New FormatOptions(dut)
        End Function
    End Class

    Public Class FormatOptions
        Public ReadOnly Property DisplayUnits As DisplayUnitType

        Friend Sub New(dut As DisplayUnitType)
            DisplayUnits = dut
        End Sub
    End Class

    ''' <summary>Named only in an Imports alias.</summary>
    Public Class Color
    End Class

End Namespace
