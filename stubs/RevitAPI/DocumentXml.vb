' Stand-in for Revit 2019's project file (.rvt): the in-memory Document saved as, and opened from, plain XML that can
' be written by hand. The host stand-in (stubs/RevitHost) opens it before a command and saves it after a successful one.
'   <RevitProject ProjectBaseElevation="0" ForceUnits="DUT_KIPS">
'     <Level Id="1" Name="Level 1" Elevation="0"/>                          one element per line, tag = its class
'     <FamilyInstance Id="30" TypeId="21" LevelId="1" StructuralType="Column" Location="0,0,0">
'       <P Name="FAMILY_TOP_LEVEL_PARAM" Value="2"/>                        built-in parameter by enum name
'       <P Name="d" Type="Double" Value="0.83"/>                           named parameter, with its storage type
'     </FamilyInstance>
'     <Subcategory Id="1005" Parent="OST_LoadCases" Name="Wind"/>
'   </RevitProject>
' Attributes are the element's own fields (Id, Name, UniqueId, TypeId, LevelId, HostId, Elevation, Structural, ...);
' Category is a BuiltInCategory name; Location is a point, or a curve "x,y,z x,y,z" (a line) / "x,y,z x,y,z x,y,z"
' (an arc: start, end, a point on it); lists are ";"-separated; objects (CompoundStructure layers, combination
' components, area-load loops) are child elements named after their field. Lengths are decimal feet, angles radians.
' Omitted attributes and parameters keep the values a new element of that class has; an instance without Category
' takes its type's. Structural instances, walls and floors without an analytical model get one.
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Runtime.Serialization
Imports System.Xml.Linq

Namespace Autodesk.Revit.DB

    Partial Public Class Document
        ''' <summary>Opens a project file. A missing or empty file gives a new empty project; an unreadable one throws.</summary>
        Public Shared Function Open(path As String) As Document
            Dim doc As New Document() With {.PathName = path}
            If Directory.Exists(path) Then Throw New IOException("It is a folder.")
            If File.Exists(path) AndAlso File.ReadAllText(path).Trim() <> "" Then ProjectXml.Load(doc, XDocument.Load(path).Root)
            Return doc
        End Function

        ''' <summary>Writes the project file.</summary>
        Public Sub Save(path As String)
            ProjectXml.ToXml(Me).Save(path)
            PathName = path
        End Sub
    End Class

    Friend Module ProjectXml
        Private ReadOnly Invariant As CultureInfo = CultureInfo.InvariantCulture
        ' Element fields written under their own attribute or not at all.
        Private ReadOnly Special As String() = {"mDocument", "mId", "CategoryId", "mLocation", "Params", "Entities"}

        Friend Function ToXml(doc As Document) As XDocument
            Dim root As New XElement("RevitProject", New XAttribute("ProjectBaseElevation", ToText(doc.ProjectBaseElevation)))
            Dim force = doc.Units.GetFormatOptions(UnitType.UT_Force)
            If force IsNot Nothing Then root.Add(New XAttribute("ForceUnits", force.DisplayUnits.ToString()))
            For Each e In doc.Elements
                root.Add(ElementXml(e))
            Next
            For Each c In doc.Settings.Categories(BuiltInCategory.OST_LoadCases).Children.Values.Where(Function(x) x.Id.IntegerValue > 0)
                root.Add(New XElement("Subcategory", New XAttribute("Id", c.Id.IntegerValue), New XAttribute("Parent", "OST_LoadCases"), New XAttribute("Name", c.Name)))
            Next
            Return New XDocument(root)
        End Function

        Private Function ElementXml(e As Element) As XElement
            Dim x As New XElement(e.GetType().Name, New XAttribute("Id", e.Id.IntegerValue))
            Dim fresh = DirectCast(NewObject(e.GetType()), Element)
            If e.CategoryId <> fresh.CategoryId Then
                x.Add(New XAttribute("Category", If([Enum].IsDefined(GetType(BuiltInCategory), e.CategoryId), CType(e.CategoryId, BuiltInCategory).ToString(), e.CategoryId.ToString())))
            End If
            WriteFields(x, e, fresh)
            Dim lp = TryCast(e.mLocation, LocationPoint)
            If lp IsNot Nothing Then
                x.Add(New XAttribute("Location", ToText(lp.mPoint)))
                If lp.mRotation <> 0 Then x.Add(New XAttribute("Rotation", ToText(lp.mRotation)))
            ElseIf TypeOf e.mLocation Is LocationCurve Then
                x.Add(New XAttribute("Location", ToText(DirectCast(e.mLocation, LocationCurve).mCurve)))
            End If
            Dim uid = x.Attribute("UniqueId")
            uid?.Remove()
            x.Add(uid)
            ' Parameters that still hold the value a new element of the class starts with are left out.
            Dim defaults = DefaultParameters(e)
            For Each p In e.Params
                If p.IsReadOnly OrElse p.Value Is Nothing Then Continue For
                Dim d = defaults.FirstOrDefault(Function(q) q.IsBuiltIn = p.IsBuiltIn AndAlso q.BuiltIn = p.BuiltIn AndAlso q.Definition.Name = p.Definition.Name)
                If d IsNot Nothing AndAlso Equals(d.Value, p.Value) Then Continue For
                Dim px As New XElement("P", New XAttribute("Name", If(p.IsBuiltIn, p.BuiltIn.ToString(), p.Definition.Name)))
                If Not p.IsBuiltIn Then
                    px.Add(New XAttribute("Type", p.StorageType.ToString()))
                    If p.Definition.ParameterType <> ParameterType.Invalid Then px.Add(New XAttribute("ParameterType", p.Definition.ParameterType.ToString()))
                    If p.Definition.ParameterGroup <> BuiltInParameterGroup.INVALID Then px.Add(New XAttribute("Group", p.Definition.ParameterGroup.ToString()))
                End If
                px.Add(New XAttribute("Value", ToText(p.Value)))
                x.Add(px)
            Next
            For Each entity In e.Entities.Values
                x.Add(entity.ToXml())
            Next
            Return x
        End Function

        ''' <summary>The parameters a new element of the same class and state is given.</summary>
        Private Function DefaultParameters(e As Element) As List(Of Parameter)
            Try
                Dim probe = e.CopyState()
                probe.Params = New List(Of Parameter)
                probe.AddDefaultParameters()
                Return probe.Params
            Catch ex As Exception
                Return New List(Of Parameter)
            End Try
        End Function

        ''' <summary>Writes each field whose value differs from the fresh object's: as an attribute, or as child elements.</summary>
        Private Sub WriteFields(x As XElement, o As Object, fresh As Object)
            For Each kv In FieldMap(o.GetType())
                Dim v = kv.Value.GetValue(o)
                If v Is Nothing Then Continue For
                Dim t = kv.Value.FieldType
                If IsText(t) Then
                    Dim s = ToText(v)
                    If fresh Is Nothing OrElse s <> ToText(kv.Value.GetValue(fresh)) Then x.Add(New XAttribute(kv.Key, s))
                ElseIf ItemType(t) IsNot Nothing Then
                    For Each item In DirectCast(v, IEnumerable)
                        x.Add(If(IsText(ItemType(t)), New XElement(kv.Key, ToText(item)), ObjectXml(kv.Key, item)))
                    Next
                Else
                    x.Add(ObjectXml(kv.Key, v))
                End If
            Next
        End Sub

        Private Function ObjectXml(name As String, o As Object) As XElement
            Dim x As New XElement(name)
            WriteFields(x, o, NewObject(o.GetType()))
            Return x
        End Function

        ' ---- reading ----

        Friend Sub Load(doc As Document, root As XElement)
            If root.Name.LocalName <> "RevitProject" Then Throw New InvalidDataException("The root element is <" & root.Name.LocalName & ">, not <RevitProject>.")
            doc.ProjectBaseElevation = CDbl(FromText(GetType(Double), If(CStr(root.Attribute("ProjectBaseElevation")), "0")))
            If root.Attribute("ForceUnits") IsNot Nothing Then doc.Units.Display(UnitType.UT_Force) = CType(FromText(GetType(DisplayUnitType), CStr(root.Attribute("ForceUnits"))), DisplayUnitType)
            Dim classes = GetType(Element).Assembly.GetTypes().Where(Function(t) GetType(Element).IsAssignableFrom(t) AndAlso Not t.IsAbstract) _
                .GroupBy(Function(t) t.Name).ToDictionary(Function(g) g.Key, Function(g) g.First())
            Dim subIds As New List(Of Integer)
            For Each x In root.Elements()
                Dim tag = x.Name.LocalName
                If tag = "Subcategory" Then Continue For
                If Not classes.ContainsKey(tag) Then Throw New InvalidDataException("Unknown element <" & tag & ">.")
                LoadElement(doc, x, classes(tag))
            Next
            For Each x In root.Elements("Subcategory")
                Dim parent = doc.Settings.Categories(CType(FromText(GetType(BuiltInCategory), CStr(x.Attribute("Parent"))), BuiltInCategory))
                subIds.Add(CInt(x.Attribute("Id")))
                doc.Settings.Categories.AddSubcategory(parent, CStr(x.Attribute("Name")), subIds.Last())
            Next
            ' Subcategory ids come from the element id counter: move it past them.
            While subIds.Count > 0 AndAlso doc.NewId() < subIds.Max()
            End While
            For Each e In doc.Elements.ToList()
                Dim fi = TryCast(e, FamilyInstance), w = TryCast(e, Wall), f = TryCast(e, Floor)
                If e.AnalyticalModelId.IntegerValue = -1 AndAlso ((fi IsNot Nothing AndAlso fi.mStructuralType <> [Structure].StructuralType.NonStructural) OrElse
                        (w IsNot Nothing AndAlso w.Structural) OrElse (f IsNot Nothing AndAlso f.Structural)) Then
                    [Structure].AnalyticalModel.Attach(e)
                End If
            Next
        End Sub

        Private Sub LoadElement(doc As Document, x As XElement, type As Type)
            Dim e = DirectCast(NewObject(type), Element)
            ReadFields(x, e, {"Id", "Category", "Location", "Rotation", "P", "Entity"})
            Dim category = CStr(x.Attribute("Category"))
            If category IsNot Nothing Then
                e.CategoryId = CInt(FromText(GetType(BuiltInCategory), category))
            ElseIf e.CategoryId = 0 Then
                Dim source = doc.GetElement(If(TypeOf e Is FamilySymbol, DirectCast(e, FamilySymbol).FamilyId, e.TypeId))
                If source IsNot Nothing Then e.CategoryId = source.CategoryId
            End If
            Dim location = CStr(x.Attribute("Location"))
            If location IsNot Nothing Then
                If location.Trim().Split({" "c}, StringSplitOptions.RemoveEmptyEntries).Length = 1 Then
                    e.SetLocation(New LocationPoint With {.mPoint = ParsePoint(location), .mRotation = CDbl(FromText(GetType(Double), If(CStr(x.Attribute("Rotation")), "0")))})
                Else
                    e.SetLocation(New LocationCurve With {.mCurve = ParseCurve(location)})
                End If
            End If
            Dim id = CStr(x.Attribute("Id"))
            doc.AddElement(e, If(id Is Nothing, 0, CInt(id)))
            For Each px In x.Elements("P")
                Dim name = CStr(px.Attribute("Name"))
                Dim p As Parameter
                If px.Attribute("Type") Is Nothing Then
                    Dim bip As BuiltInParameter
                    If Not [Enum].TryParse(name, bip) Then Throw New InvalidDataException("Unknown built-in parameter '" & name & "'.")
                    p = If(e.Parameter(bip), e.AddParameter(bip))
                Else
                    Dim group = CType(FromText(GetType(BuiltInParameterGroup), If(CStr(px.Attribute("Group")), "INVALID")), BuiltInParameterGroup)
                    Dim ptype = CType(FromText(GetType(ParameterType), If(CStr(px.Attribute("ParameterType")), "Invalid")), ParameterType)
                    p = e.AddParameter(New InternalDefinition(name, group, ptype), CType(FromText(GetType(StorageType), CStr(px.Attribute("Type"))), StorageType))
                End If
                Dim valueType = If(p.StorageType = StorageType.Double, GetType(Double), If(p.StorageType = StorageType.Integer, GetType(Integer),
                                   If(p.StorageType = StorageType.ElementId, GetType(ElementId), GetType(String))))
                p.Value = FromText(valueType, If(CStr(px.Attribute("Value")), ""))
            Next
            For Each ex In x.Elements("Entity")
                Dim entity = ExtensibleStorage.Entity.FromXml(ex)
                e.Entities(entity.Schema.GUID) = entity
            Next
        End Sub

        ''' <summary>Sets the object's fields from the attributes and child elements of x (names in skip excepted).</summary>
        Private Sub ReadFields(x As XElement, o As Object, skip As String())
            Dim fields = FieldMap(o.GetType())
            For Each a In x.Attributes().Where(Function(at) Not skip.Contains(at.Name.LocalName))
                If Not fields.ContainsKey(a.Name.LocalName) Then Throw New InvalidDataException("Unknown attribute '" & a.Name.LocalName & "' on <" & x.Name.LocalName & ">.")
                Dim f = fields(a.Name.LocalName)
                f.SetValue(o, FromText(f.FieldType, a.Value))
            Next
            Dim started As New HashSet(Of String)
            For Each c In x.Elements().Where(Function(el) Not skip.Contains(el.Name.LocalName))
                Dim name = c.Name.LocalName
                If Not fields.ContainsKey(name) Then Throw New InvalidDataException("Unknown element <" & name & "> in <" & x.Name.LocalName & ">.")
                Dim f = fields(name)
                Dim item = ItemType(f.FieldType)
                If item Is Nothing Then
                    f.SetValue(o, ReadObject(f.FieldType, c))
                Else
                    If started.Add(name) Then f.SetValue(o, Activator.CreateInstance(f.FieldType))
                    DirectCast(f.GetValue(o), IList).Add(If(IsText(item), FromText(item, c.Value), ReadObject(item, c)))
                End If
            Next
        End Sub

        Private Function ReadObject(t As Type, x As XElement) As Object
            Dim o = NewObject(t)
            ReadFields(x, o, {})
            Return o
        End Function

        ' ---- fields and values ----

        ''' <summary>The fields persisted for a class, base class first, by their attribute name: "mName" and VB's "_Name" give "Name".</summary>
        Private Function FieldMap(t As Type) As Dictionary(Of String, FieldInfo)
            Dim map As New Dictionary(Of String, FieldInfo)
            Dim chain As New Stack(Of Type)
            While t IsNot Nothing AndAlso t IsNot GetType(Object)
                chain.Push(t)
                t = t.BaseType
            End While
            For Each c In chain
                For Each f In c.GetFields(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.DeclaredOnly)
                    If (c Is GetType(Element) AndAlso Special.Contains(f.Name)) OrElse Not Persisted(f.FieldType) Then Continue For
                    Dim n = f.Name
                    If n.StartsWith("_") Then
                        n = n.Substring(1)
                    ElseIf n.Length > 1 AndAlso n(0) = "m"c AndAlso Char.IsUpper(n(1)) Then
                        n = n.Substring(1)
                    End If
                    map(n) = f
                Next
            Next
            Return map
        End Function

        ''' <summary>Values, lists and plain data classes of this library; not elements, documents or anything holding one.</summary>
        Private Function Persisted(t As Type) As Boolean
            If IsText(t) Then Return True
            Dim item = ItemType(t)
            If item IsNot Nothing Then Return Persisted(item)
            Return t.IsClass AndAlso t.Assembly Is GetType(Element).Assembly AndAlso Not GetType(Element).IsAssignableFrom(t) AndAlso
                Not GetType(Location).IsAssignableFrom(t) AndAlso
                Not t.GetFields(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic).Any(Function(f) f.FieldType Is GetType(Document) OrElse f.FieldType Is t)
        End Function

        Private Function IsScalar(t As Type) As Boolean
            Return t.IsPrimitive OrElse t.IsEnum OrElse t Is GetType(String) OrElse t Is GetType(Guid) OrElse t Is GetType(ElementId) OrElse
                t Is GetType(XYZ) OrElse GetType(Curve).IsAssignableFrom(t)
        End Function

        ''' <summary>Types written as one attribute: scalars, curve loops and lists of scalars (";"-separated).</summary>
        Private Function IsText(t As Type) As Boolean
            Return IsScalar(t) OrElse t Is GetType(CurveLoop) OrElse (ItemType(t) IsNot Nothing AndAlso IsScalar(ItemType(t)))
        End Function

        ''' <summary>The item type of a List(Of T), else Nothing.</summary>
        Private Function ItemType(t As Type) As Type
            If t.IsGenericType AndAlso t.GetGenericTypeDefinition() Is GetType(List(Of )) Then Return t.GetGenericArguments()(0)
            Return Nothing
        End Function

        Private Function NewObject(t As Type) As Object
            If t.GetConstructor(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic, Nothing, Type.EmptyTypes, Nothing) IsNot Nothing Then
                Return Activator.CreateInstance(t, True)
            End If
            Return FormatterServices.GetUninitializedObject(t)
        End Function

        Private Function ToText(v As Object) As String
            If v Is Nothing Then Return ""
            If TypeOf v Is ElementId Then Return DirectCast(v, ElementId).IntegerValue.ToString(Invariant)
            If TypeOf v Is Double Then Return DirectCast(v, Double).ToString("R", Invariant)
            If TypeOf v Is XYZ Then
                Dim p = DirectCast(v, XYZ)
                Return ToText(p.X) & "," & ToText(p.Y) & "," & ToText(p.Z)
            End If
            If TypeOf v Is Arc Then
                Dim c = DirectCast(v, Curve), pts = c.Tessellate()
                Return ToText(c.GetEndPoint(0)) & " " & ToText(c.GetEndPoint(1)) & " " & ToText(pts(pts.Count \ 2))
            End If
            If TypeOf v Is Curve Then Return ToText(DirectCast(v, Curve).GetEndPoint(0)) & " " & ToText(DirectCast(v, Curve).GetEndPoint(1))
            If TypeOf v Is String Then Return DirectCast(v, String)
            If TypeOf v Is IEnumerable Then Return String.Join(";", DirectCast(v, IEnumerable).Cast(Of Object)().Select(AddressOf ToText))
            Return Convert.ToString(v, Invariant)
        End Function

        Private Function FromText(t As Type, s As String) As Object
            If t Is GetType(String) Then Return s
            If t.IsEnum Then Return [Enum].Parse(t, s.Trim(), True)
            If t Is GetType(Guid) Then Return New Guid(s)
            If t Is GetType(ElementId) Then Return New ElementId(Integer.Parse(s.Trim(), Invariant))
            If t Is GetType(XYZ) Then Return ParsePoint(s)
            If GetType(Curve).IsAssignableFrom(t) Then Return ParseCurve(s)
            Dim items = s.Split({";"c}, StringSplitOptions.RemoveEmptyEntries).Where(Function(i) i.Trim() <> "")
            If t Is GetType(CurveLoop) Then
                Dim cl As New CurveLoop()
                For Each i In items
                    cl.Append(ParseCurve(i))
                Next
                Return cl
            End If
            If ItemType(t) IsNot Nothing Then
                Dim list = DirectCast(Activator.CreateInstance(t), IList)
                For Each i In items
                    list.Add(FromText(ItemType(t), i))
                Next
                Return list
            End If
            Return Convert.ChangeType(s.Trim(), t, Invariant)
        End Function

        Private Function ParsePoint(s As String) As XYZ
            Dim c = s.Split(","c).Select(Function(v) Double.Parse(v.Trim(), NumberStyles.Float, Invariant)).ToArray()
            If c.Length <> 3 Then Throw New InvalidDataException("'" & s & "' is not a point x,y,z.")
            Return New XYZ(c(0), c(1), c(2))
        End Function

        ''' <summary>"x,y,z x,y,z" is a line; "x,y,z x,y,z x,y,z" an arc through its start, its end and a point on it.</summary>
        Private Function ParseCurve(s As String) As Curve
            Dim pts = s.Trim().Split({" "c}, StringSplitOptions.RemoveEmptyEntries).Select(AddressOf ParsePoint).ToArray()
            If pts.Length = 2 Then Return Line.CreateBound(pts(0), pts(1))
            If pts.Length = 3 Then Return Arc.Create(pts(0), pts(1), pts(2))
            Throw New InvalidDataException("'" & s & "' is not a curve of 2 or 3 points.")
        End Function
    End Module

End Namespace
