' Stand-in for Revit 2019's shared parameters (Autodesk.Revit.DB): the shared-parameter file, read and written as Revit's
' tab-separated text file, its groups and external definitions, and instance bindings of definitions to categories.
Imports System.IO

Namespace Autodesk.Revit.DB

    ''' <summary>A shared-parameter file. Every change is written back to the file at once.</summary>
    Public Class DefinitionFile
        Friend ReadOnly Filename As String

        Private Sub New(path As String)
            Filename = path
            Groups = New DefinitionGroups(Me)
        End Sub

        Public ReadOnly Property Groups As DefinitionGroups

        ''' <summary>Reads the file; an empty file gives a file with no groups.</summary>
        Friend Shared Function Load(path As String) As DefinitionFile
            Dim file As New DefinitionFile(path)
            Dim groupsById As New Dictionary(Of Integer, DefinitionGroup)
            For Each line In IO.File.ReadAllLines(path)
                Dim cells = line.Split(ControlChars.Tab)
                If cells(0) = "GROUP" AndAlso cells.Length >= 3 Then
                    Dim g As New DefinitionGroup(file, CInt(cells(1)), cells(2))
                    groupsById(g.Id) = g
                    file.Groups.Items.Add(g)
                ElseIf cells(0) = "PARAM" AndAlso cells.Length >= 9 Then
                    Dim g As DefinitionGroup = Nothing
                    Dim type As ParameterType
                    If Not groupsById.TryGetValue(CInt(cells(5)), g) OrElse Not [Enum].TryParse(cells(3), True, type) Then
                        Throw New InvalidDataException("Bad shared parameter line: " & line)
                    End If
                    g.Definitions.Items.Add(New ExternalDefinition(g, cells(2), type, New Guid(cells(1)), cells(6) = "1", cells(8) = "1", cells(7)))
                End If
            Next
            Return file
        End Function

        Friend Sub Save()
            Dim lines As New List(Of String) From {
                "# This is a Revit shared parameter file.",
                "# Do not edit manually.",
                "*META" & vbTab & "VERSION" & vbTab & "MINVERSION",
                "META" & vbTab & "2" & vbTab & "1",
                "*GROUP" & vbTab & "ID" & vbTab & "NAME"}
            For Each g In Groups.Items
                lines.Add("GROUP" & vbTab & g.Id & vbTab & g.Name)
            Next
            lines.Add(String.Join(vbTab, "*PARAM", "GUID", "NAME", "DATATYPE", "DATACATEGORY", "GROUP", "VISIBLE", "DESCRIPTION", "USERMODIFIABLE"))
            For Each g In Groups.Items
                For Each d In g.Definitions.Items
                    lines.Add(String.Join(vbTab, "PARAM", d.GUID.ToString(), d.Name, d.ParameterType.ToString().ToUpperInvariant(), "",
                                          g.Id.ToString(), If(d.Visible, "1", "0"), d.Description, If(d.UserModifiable, "1", "0")))
                Next
            Next
            IO.File.WriteAllLines(Filename, lines)
        End Sub

        Friend Function ContainsGuid(guid As Guid) As Boolean
            Return Groups.Items.Any(Function(g) g.Definitions.Items.Any(Function(d) d.GUID = guid))
        End Function
    End Class

    Public Class DefinitionGroups
        Implements IEnumerable(Of DefinitionGroup)

        Private ReadOnly m_file As DefinitionFile
        Friend ReadOnly Items As New List(Of DefinitionGroup)

        Friend Sub New(file As DefinitionFile)
            m_file = file
        End Sub

        ''' <summary>The group of that name, or Nothing.</summary>
        Default Public ReadOnly Property Item(name As String) As DefinitionGroup
            Get
                Return Items.FirstOrDefault(Function(g) g.Name = name)
            End Get
        End Property

        Public Function Create(name As String) As DefinitionGroup
            If String.IsNullOrEmpty(name) OrElse Item(name) IsNot Nothing Then Throw New ArgumentException("The group name is empty or already in use.")
            Dim g As New DefinitionGroup(m_file, If(Items.Count = 0, 1, Items.Max(Function(x) x.Id) + 1), name)
            Items.Add(g)
            m_file.Save()
            Return g
        End Function

        Public Function GetEnumerator() As IEnumerator(Of DefinitionGroup) Implements IEnumerable(Of DefinitionGroup).GetEnumerator
            Return Items.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class DefinitionGroup
        Friend ReadOnly File As DefinitionFile
        Friend ReadOnly Id As Integer

        Friend Sub New(file As DefinitionFile, id As Integer, name As String)
            Me.File = file
            Me.Id = id
            Me.Name = name
            Definitions = New Definitions(Me)
        End Sub

        Public ReadOnly Property Name As String
        Public ReadOnly Property Definitions As Definitions
    End Class

    Public Class Definitions
        Implements IEnumerable(Of Definition)

        Private ReadOnly m_group As DefinitionGroup
        Friend ReadOnly Items As New List(Of ExternalDefinition)

        Friend Sub New(group As DefinitionGroup)
            m_group = group
        End Sub

        ''' <summary>The definition of that name in this group, or Nothing.</summary>
        Default Public ReadOnly Property Item(name As String) As Definition
            Get
                Return Items.FirstOrDefault(Function(d) d.Name = name)
            End Get
        End Property

        ''' <summary>Adds a definition to the group and the file; the name must be new in the group and the GUID new in the file.</summary>
        Public Function Create(options As ExternalDefinitionCreationOptions) As Definition
            If String.IsNullOrEmpty(options.Name) OrElse Item(options.Name) IsNot Nothing Then Throw New ArgumentException("The parameter name is empty or already in use.")
            Dim id = If(options.GUID = Guid.Empty, Guid.NewGuid(), options.GUID)
            If m_group.File.ContainsGuid(id) Then Throw New ArgumentException("The GUID is already used in the shared parameter file.")
            Dim d As New ExternalDefinition(m_group, options.Name, options.Type, id, options.Visible, options.UserModifiable, "")
            Items.Add(d)
            m_group.File.Save()
            Return d
        End Function

        Public Function GetEnumerator() As IEnumerator(Of Definition) Implements IEnumerable(Of Definition).GetEnumerator
            Return Items.Cast(Of Definition)().GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    ''' <summary>A parameter definition from a shared-parameter file.</summary>
    Public Class ExternalDefinition
        Inherits Definition

        Friend Sub New(group As DefinitionGroup, name As String, type As ParameterType, guid As Guid, visible As Boolean, userModifiable As Boolean, description As String)
            MyBase.New(name, BuiltInParameterGroup.INVALID, type)
            OwnerGroup = group
            Me.GUID = guid
            Me.Visible = visible
            Me.UserModifiable = userModifiable
            Me.Description = description
        End Sub

        Public ReadOnly Property OwnerGroup As DefinitionGroup
        Public ReadOnly Property GUID As Guid
        Public ReadOnly Property Visible As Boolean
        Public ReadOnly Property UserModifiable As Boolean
        Friend ReadOnly Description As String
    End Class

    Public Class ExternalDefinitionCreationOptions
        Public Sub New(name As String, type As ParameterType)
            Me.Name = name
            Me.Type = type
        End Sub

        Public Property Name As String
        Public Property Type As ParameterType
        Public Property GUID As Guid
        Public Property Visible As Boolean = True
        Public Property UserModifiable As Boolean = True
    End Class

    ''' <summary>Binds a definition to the instances of a set of categories.</summary>
    Public Class InstanceBinding
        Public Sub New(categories As CategorySet)
            Me.Categories = categories
        End Sub

        Public Property Categories As CategorySet
    End Class

    ''' <summary>The document's parameter bindings (Document.ParameterBindings).</summary>
    Public Class BindingMap
        Private ReadOnly m_doc As Document

        Friend Sub New(doc As Document)
            m_doc = doc
        End Sub

        ''' <summary>Binds def to the binding's categories: their elements get a parameter of that name. False when def is bound already.</summary>
        Public Function Insert(def As Definition, binding As InstanceBinding) As Boolean
            m_doc.EnsureModifiable()
            If def Is Nothing OrElse binding Is Nothing OrElse binding.Categories Is Nothing Then Throw New ArgumentNullException()
            Return m_doc.BindParameter(def, binding.Categories.Items)
        End Function
    End Class
End Namespace
