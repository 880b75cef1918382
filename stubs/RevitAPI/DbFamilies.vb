' Stand-in for Revit 2019's families in Autodesk.Revit.DB: Family, FamilySymbol, Instance/FamilyInstance,
' IFamilyLoadOptions and Document.LoadFamily/LoadFamilySymbol, which read a content library of placeholder files:
'   <name>.rfa  text; line 1 = the family's BuiltInCategory name (blank: columns if the path says "Column", else framing);
'               further lines = type names the family defines itself.
'   <name>.txt  optional type catalog, CSV: header ",b##LENGTH##INCHES,d##LENGTH##INCHES,..." then one row per type
'               "W12X26,6.49,12.2"; numbers become Double parameters in feet (FEET, INCHES, MILLIMETERS, CENTIMETERS,
'               METERS), other cells String parameters, each named as in the header before "##".

Namespace Autodesk.Revit.DB

    Public Interface IFamilyLoadOptions
        Function OnFamilyFound(familyInUse As Boolean, ByRef overwriteParameterValues As Boolean) As Boolean
        Function OnSharedFamilyFound(sharedFamily As Family, familyInUse As Boolean, ByRef source As FamilySource, ByRef overwriteParameterValues As Boolean) As Boolean
    End Interface

    Public Class Family
        Inherits Element

        Friend Sub New()
        End Sub

        Public ReadOnly Property FamilyCategory As Category
            Get
                Return Category
            End Get
        End Property

        Public Function GetFamilySymbolIds() As ISet(Of ElementId)
            Return New HashSet(Of ElementId)(mDocument.Elements.OfType(Of FamilySymbol)().Where(Function(s) s.FamilyId = Id).Select(Function(s) s.Id))
        End Function
    End Class

    Public Class FamilySymbol
        Inherits ElementType

        Friend FamilyId As ElementId = ElementId.InvalidElementId
        Friend mIsActive As Boolean

        Friend Sub New()
        End Sub

        Public ReadOnly Property Family As Family
            Get
                Return TryCast(mDocument.GetElement(FamilyId), Family)
            End Get
        End Property

        Public Overrides ReadOnly Property FamilyName As String
            Get
                Dim f = Family
                Return If(f Is Nothing, "", f.Name)
            End Get
        End Property

        Public ReadOnly Property IsActive As Boolean
            Get
                Return mIsActive
            End Get
        End Property

        Public Sub Activate()
            Modify()
            mIsActive = True
        End Sub

        Friend Overrides Function DependsOn(id As ElementId) As Boolean
            Return FamilyId = id OrElse MyBase.DependsOn(id)
        End Function
    End Class

    Public Class Instance
        Inherits Element

        Friend Sub New()
        End Sub
    End Class

    Public Class FamilyInstance
        Inherits Instance

        Friend mStructuralType As [Structure].StructuralType

        Friend Sub New()
        End Sub

        Public ReadOnly Property StructuralType As [Structure].StructuralType
            Get
                Return mStructuralType
            End Get
        End Property

        Public Property Symbol As FamilySymbol
            Get
                Return TryCast(mDocument.GetElement(TypeId), FamilySymbol)
            End Get
            Set(value As FamilySymbol)
                Modify()
                TypeId = value.Id
                mName = value.Name
            End Set
        End Property

        ' Parameters by enum-name prefix: what a column and what a beam or brace carries.
        Private Shared ReadOnly CommonPrefixes As String() = {"STRUCTURAL_MATERIAL_PARAM", "STRUCTURAL_ANALYSIS_CARDINAL_POINT", "STRUCTURAL_ROTATION_ANGLE"}
        Private Shared ReadOnly ColumnPrefixes As String() = {"FAMILY_", "SCHEDULE_BASE_LEVEL_OFFSET", "SCHEDULE_TOP_LEVEL_OFFSET", "COLUMN_", "MEMBER_",
            "SLANTED_COLUMN", "STRUCTURAL_COLUMN_"}
        Private Shared ReadOnly FramingPrefixes As String() = {"SCHEDULE_LEVEL_PARAM", "INSTANCE_REFERENCE_LEVEL", "FAMILY_TOP_LEVEL_PARAM",
            "START_", "END_", "STRUCTURAL_MEMBER_", "STRUCTURAL_BEAM_", "STRUCTURAL_BEND_", "STRUCTURAL_BEHAVIOR_", "STRUCTURAL_WARPING",
            "STRUCTURAL_CONNECTION", "STRUCTURAL_CAMBER", "STRUCTURAL_NUMBER_OF_STUDS", "Y_JUSTIFICATION", "Z_JUSTIFICATION"}

        Friend Overrides Sub AddDefaultParameters()
            MyBase.AddDefaultParameters()
            If mStructuralType = [Structure].StructuralType.NonStructural Then Return
            Dim prefixes = CommonPrefixes.Concat(If(mStructuralType = [Structure].StructuralType.Column, ColumnPrefixes, FramingPrefixes))
            For Each bip As BuiltInParameter In [Enum].GetValues(GetType(BuiltInParameter))
                Dim n = bip.ToString()
                If prefixes.Any(Function(p) n.StartsWith(p, StringComparison.Ordinal)) AndAlso Parameter(bip) Is Nothing Then
                    Dim p = AddParameter(bip)
                    If p.StorageType = StorageType.Double Then p.Value = 0.0
                    If p.StorageType = StorageType.Integer Then p.Value = 0
                    ' An ElementId parameter the type also has (its structural material) starts with the type's value.
                    If p.StorageType = StorageType.ElementId Then p.Value = If(mDocument?.GetElement(TypeId)?.Parameter(bip)?.Value, ElementId.InvalidElementId)
                End If
            Next
        End Sub
    End Class

    Partial Public Class Document
        ''' <summary>Loads a family and all its types. False when it is already loaded or the file is missing.</summary>
        Public Function LoadFamily(filename As String, ByRef family As Family) As Boolean
            family = Nothing
            EnsureModifiable()
            If Not IO.File.Exists(filename) Then Return False
            Dim name = IO.Path.GetFileNameWithoutExtension(filename)
            family = FindFamily(name)
            If family IsNot Nothing Then Return False
            family = NewFamily(filename, name)
            For Each t In ReadFamilyTypes(filename)
                AddSymbol(family, t.Key, t.Value)
            Next
            Return True
        End Function

        ''' <summary>Loads one type of a family (and the family if needed). False when the type exists or the file lacks it.</summary>
        Public Function LoadFamilySymbol(filename As String, name As String, familyLoadOptions As IFamilyLoadOptions, ByRef symbol As FamilySymbol) As Boolean
            symbol = Nothing
            EnsureModifiable()
            If Not IO.File.Exists(filename) Then Return False
            Dim famName = IO.Path.GetFileNameWithoutExtension(filename)
            Dim family = FindFamily(famName)
            If family IsNot Nothing Then
                Dim overwrite As Boolean = False
                If familyLoadOptions IsNot Nothing AndAlso Not familyLoadOptions.OnFamilyFound(True, overwrite) Then Return False
                If family.GetFamilySymbolIds().Any(Function(id) String.Equals(GetElement(id).Name, name, StringComparison.OrdinalIgnoreCase)) Then Return False
            End If
            Dim types = ReadFamilyTypes(filename)
            Dim key = types.Keys.FirstOrDefault(Function(k) String.Equals(k, name, StringComparison.OrdinalIgnoreCase))
            If key Is Nothing Then Return False
            If family Is Nothing Then family = NewFamily(filename, famName)
            symbol = AddSymbol(family, key, types(key))
            Return True
        End Function

        Private Function FindFamily(name As String) As Family
            Return Elements.OfType(Of Family)().FirstOrDefault(Function(f) String.Equals(f.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function

        Private Function NewFamily(filename As String, name As String) As Family
            Dim first = If(IO.File.ReadLines(filename).FirstOrDefault(), "").Trim()
            Dim bic As BuiltInCategory
            If Not [Enum].TryParse(first, bic) Then
                bic = If(filename.IndexOf("Column", StringComparison.OrdinalIgnoreCase) >= 0, BuiltInCategory.OST_StructuralColumns, BuiltInCategory.OST_StructuralFraming)
            End If
            Return AddElement(New Family With {.mName = name, .CategoryId = bic})
        End Function

        Private Function AddSymbol(family As Family, name As String, values As Dictionary(Of String, Object)) As FamilySymbol
            Dim s = AddElement(New FamilySymbol With {.mName = name, .FamilyId = family.Id, .CategoryId = family.CategoryId})
            For Each v In values
                s.AddParameter(v.Key, If(TypeOf v.Value Is Double, StorageType.Double, StorageType.String), v.Value)
            Next
            Return s
        End Function

        ''' <summary>Type name -> parameter values, from the .rfa's own type lines and the .txt catalog beside it.</summary>
        Private Shared Function ReadFamilyTypes(filename As String) As Dictionary(Of String, Dictionary(Of String, Object))
            Dim types As New Dictionary(Of String, Dictionary(Of String, Object))(StringComparer.OrdinalIgnoreCase)
            For Each line In IO.File.ReadLines(filename).Skip(1)
                If line.Trim() <> "" Then types(line.Trim()) = New Dictionary(Of String, Object)
            Next
            Dim catalog = IO.Path.ChangeExtension(filename, ".txt")
            If Not IO.File.Exists(catalog) Then Return types
            Dim lines = IO.File.ReadAllLines(catalog)
            If lines.Length = 0 Then Return types
            Dim header = lines(0).Split(","c)
            For Each row In lines.Skip(1)
                Dim cells = row.Split(","c)
                If cells(0).Trim() = "" Then Continue For
                Dim values As New Dictionary(Of String, Object)
                For i = 1 To Math.Min(cells.Length, header.Length) - 1
                    Dim parts = header(i).Split({"##"}, StringSplitOptions.None)
                    Dim d As Double
                    If Double.TryParse(cells(i), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, d) Then
                        values(parts(0).Trim()) = d / FeetPer(If(parts.Length > 2, parts(2), ""))
                    Else
                        values(parts(0).Trim()) = cells(i).Trim()
                    End If
                Next
                types(cells(0).Trim()) = values
            Next
            Return types
        End Function

        Private Shared Function FeetPer(unit As String) As Double
            Select Case unit.Trim().ToUpperInvariant()
                Case "INCHES" : Return 12.0
                Case "MILLIMETERS" : Return 304.8
                Case "CENTIMETERS" : Return 30.48
                Case "METERS" : Return 0.3048
                Case Else : Return 1.0
            End Select
        End Function
    End Class

End Namespace
