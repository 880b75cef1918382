' Stand-in for Revit 2019's extensible storage (Autodesk.Revit.DB.ExtensibleStorage): schemas registered for the session
' by SchemaBuilder.Finish, and entities of field values that elements keep (Element.SetEntity/GetEntity).
Imports System.Xml.Linq

Namespace Autodesk.Revit.DB.ExtensibleStorage

    Public Enum AccessLevel
        [Public] = 1
        Vendor = 2
    End Enum

    ''' <summary>A registered schema: its GUID, name and fields. Schemas live for the session, outside any document.</summary>
    Public Class Schema
        Private Shared ReadOnly s_registry As New Dictionary(Of Guid, Schema)
        Friend ReadOnly Fields As New List(Of Field)

        Friend Sub New(guid As Guid, name As String)
            Me.GUID = guid
            SchemaName = name
        End Sub

        Public ReadOnly Property GUID As Guid
        Public ReadOnly Property SchemaName As String

        ''' <summary>The schema registered under guid, or Nothing.</summary>
        Public Shared Function Lookup(guid As Guid) As Schema
            Dim found As Schema = Nothing
            s_registry.TryGetValue(guid, found)
            Return found
        End Function

        Friend Shared Sub Register(schema As Schema)
            If s_registry.ContainsKey(schema.GUID) Then Throw New InvalidOperationException("A schema with this GUID already exists.")
            s_registry(schema.GUID) = schema
        End Sub

        ''' <summary>The field of that name, or Nothing.</summary>
        Public Function GetField(name As String) As Field
            Return Fields.FirstOrDefault(Function(f) f.FieldName = name)
        End Function
    End Class

    Public Class Field
        Friend Sub New(owner As Schema, name As String, valueType As Type, isArray As Boolean)
            Schema = owner
            FieldName = name
            Me.ValueType = valueType
            Me.IsArray = isArray
        End Sub

        Public ReadOnly Property Schema As Schema
        Public ReadOnly Property FieldName As String
        Public ReadOnly Property ValueType As Type
        Friend ReadOnly IsArray As Boolean
        Friend Property Documentation As String
    End Class

    Public Class FieldBuilder
        Private ReadOnly m_field As Field

        Friend Sub New(field As Field)
            m_field = field
        End Sub

        Public Function SetDocumentation(text As String) As FieldBuilder
            m_field.Documentation = text
            Return Me
        End Function
    End Class

    ''' <summary>Collects a schema's fields and settings; Finish registers it.</summary>
    Public Class SchemaBuilder
        Private ReadOnly m_schema As Schema
        Private m_finished As Boolean

        Public Sub New(guid As Guid)
            m_schema = New Schema(guid, "")
        End Sub

        Private ReadAccess As AccessLevel = AccessLevel.Public
        Private WriteAccess As AccessLevel = AccessLevel.Public
        Private VendorId As String = ""
        Private SchemaName As String = ""

        Public Function SetReadAccessLevel(level As AccessLevel) As SchemaBuilder
            ReadAccess = level
            Return Me
        End Function

        Public Function SetWriteAccessLevel(level As AccessLevel) As SchemaBuilder
            WriteAccess = level
            Return Me
        End Function

        Public Function SetVendorId(id As String) As SchemaBuilder
            VendorId = id
            Return Me
        End Function

        Public Function SetSchemaName(name As String) As SchemaBuilder
            SchemaName = name
            Return Me
        End Function

        Public Function AddSimpleField(name As String, valueType As Type) As FieldBuilder
            Return AddField(name, valueType, False)
        End Function

        Public Function AddArrayField(name As String, valueType As Type) As FieldBuilder
            Return AddField(name, valueType, True)
        End Function

        Private Function AddField(name As String, valueType As Type, isArray As Boolean) As FieldBuilder
            If m_finished Then Throw New InvalidOperationException("The schema is already finished.")
            If m_schema.GetField(name) IsNot Nothing Then Throw New ArgumentException("Field " & name & " already exists.")
            Dim f As New Field(m_schema, name, valueType, isArray)
            m_schema.Fields.Add(f)
            Return New FieldBuilder(f)
        End Function

        ''' <summary>Registers the schema; throws when one with the same GUID exists.</summary>
        Public Function Finish() As Schema
            If m_finished Then Throw New InvalidOperationException("The schema is already finished.")
            If String.IsNullOrEmpty(SchemaName) Then Throw New InvalidOperationException("The schema has no name.")
            Dim result As New Schema(m_schema.GUID, SchemaName)
            For Each f In m_schema.Fields
                result.Fields.Add(New Field(result, f.FieldName, f.ValueType, f.IsArray) With {.Documentation = f.Documentation})
            Next
            Schema.Register(result)
            m_finished = True
            Return result
        End Function
    End Class

    ''' <summary>Field values of one schema; Element.SetEntity stores it on an element.</summary>
    Public Class Entity
        Private ReadOnly m_values As New Dictionary(Of String, Object)

        Public Sub New(schema As Schema)
            If schema Is Nothing Then Throw New ArgumentNullException(NameOf(schema))
            Me.Schema = schema
        End Sub

        Public ReadOnly Property Schema As Schema

        Public Function [Get](Of T)(field As Field) As T
            CheckField(field)
            Dim value As Object = Nothing
            If m_values.TryGetValue(field.FieldName, value) Then
                If field.IsArray Then Return CType(CObj(New List(Of String)(CType(value, List(Of String)))), T)
                Return CType(value, T)
            End If
            If field.IsArray Then Return CType(CObj(New List(Of String)()), T)
            Return Nothing
        End Function

        Public Sub [Set](Of T)(field As Field, value As T)
            CheckField(field)
            If field.IsArray Then
                m_values(field.FieldName) = New List(Of String)(CType(CObj(value), IEnumerable(Of String)))
            Else
                m_values(field.FieldName) = value
            End If
        End Sub

        Private Sub CheckField(field As Field)
            If Schema Is Nothing OrElse field Is Nothing OrElse field.Schema IsNot Schema Then
                Throw New ArgumentException("The field does not belong to this entity's schema.")
            End If
        End Sub

        ''' <summary>The entity with its schema, for the project file.</summary>
        Public Function ToXml() As XElement
            Dim x As New XElement("Entity", New XAttribute("schema", Schema.GUID.ToString()), New XAttribute("schemaName", Schema.SchemaName))
            For Each f In Schema.Fields
                Dim fx As New XElement("Field", New XAttribute("name", f.FieldName), New XAttribute("array", f.IsArray))
                Dim value As Object = Nothing
                If m_values.TryGetValue(f.FieldName, value) Then
                    If f.IsArray Then
                        For Each s In CType(value, List(Of String))
                            fx.Add(New XElement("Item", s))
                        Next
                    Else
                        fx.Add(New XAttribute("value", CStr(value)))
                    End If
                End If
                x.Add(fx)
            Next
            Return x
        End Function

        ''' <summary>Reads an entity written by ToXml, registering its schema when the session lacks it.</summary>
        Public Shared Function FromXml(x As XElement) As Entity
            Dim guid As New Guid(CStr(x.Attribute("schema")))
            Dim schema As Schema = Schema.Lookup(guid)
            If schema Is Nothing Then
                schema = New Schema(guid, CStr(x.Attribute("schemaName")))
                For Each fx In x.Elements("Field")
                    schema.Fields.Add(New Field(schema, CStr(fx.Attribute("name")), GetType(String), CBool(fx.Attribute("array"))))
                Next
                Schema.Register(schema)
            End If
            Dim e As New Entity(schema)
            For Each fx In x.Elements("Field")
                Dim f As Field = schema.GetField(CStr(fx.Attribute("name")))
                If f Is Nothing Then Continue For
                If f.IsArray Then
                    e.m_values(f.FieldName) = fx.Elements("Item").Select(Function(i) i.Value).ToList()
                ElseIf fx.Attribute("value") IsNot Nothing Then
                    e.m_values(f.FieldName) = CStr(fx.Attribute("value"))
                End If
            Next
            Return e
        End Function
    End Class
End Namespace
