' Stand-in for Revit 2019's materials (Autodesk.Revit.DB): Material, PropertySetElement (a material's structural
' property set, its values held as PROPERTY_SET_* parameters), StructuralAsset and their enums.

Namespace Autodesk.Revit.DB

    Public Enum StructuralAssetClass
        Undefined = 0
        Generic = 2
        Metal = 3
        Concrete = 4
        Wood = 5
    End Enum

    Public Enum StructuralBehavior
        Isotropic = 0
        Orthotropic = 1
        TransverseIsotropic = 2
    End Enum

    Public Enum MaterialAspect
        Structural = 1
    End Enum

    Public Enum MaterialFunctionAssignment
        None = 0
        [Structure] = 1
        StructuralDeck = 200
    End Enum

    ''' <summary>Structural values of a material (a detached copy; PropertySetElement holds the stored ones).</summary>
    Public Class StructuralAsset
        Public Sub New(name As String, assetClass As StructuralAssetClass)
            Me.Name = name
            StructuralAssetClass = assetClass
        End Sub

        Public ReadOnly Property Name As String
        Public ReadOnly Property StructuralAssetClass As StructuralAssetClass
        Public Property Behavior As StructuralBehavior = StructuralBehavior.Isotropic
        Public Property YoungModulus As New XYZ(0, 0, 0)
        Public Property PoissonRatio As New XYZ(0, 0, 0)
        Public Property ShearModulus As New XYZ(0, 0, 0)
        Public Property ThermalExpansionCoefficient As New XYZ(0, 0, 0)
        Public Property Density As Double
        Public Property DampingRatio As Double
        Public Property MinimumYieldStress As Double
        Public Property MinimumTensileStrength As Double
        Public Property ConcreteCompression As Double
        Public Property ConcreteShearStrengthReduction As Double
        Public Property ConcreteBendingReinforcement As Double
        Public Property ConcreteShearReinforcement As Double
        Public Property Lightweight As Boolean
        Public Property MetalReductionFactor As Double
        Public Property MetalResistanceCalculationStrength As Double

        ''' <summary>Sets the isotropic value (all three directions).</summary>
        Public Sub SetYoungModulus(value As Double)
            YoungModulus = New XYZ(value, value, value)
        End Sub

        Public Sub SetPoissonRatio(value As Double)
            PoissonRatio = New XYZ(value, value, value)
        End Sub

        Public Sub SetShearModulus(value As Double)
            ShearModulus = New XYZ(value, value, value)
        End Sub

        Public Sub SetThermalExpansionCoefficient(value As Double)
            ThermalExpansionCoefficient = New XYZ(value, value, value)
        End Sub
    End Class

    ''' <summary>A material's structural property set. Its values are parameters: the isotropic ones count when the behavior
    ''' parameter is Isotropic, the directional ones otherwise.</summary>
    Public Class PropertySetElement
        Inherits Element

        ' Isotropic, then X, Y, Z parameters of the four vector values.
        Private Shared ReadOnly Vectors As BuiltInParameter()() = {
            New BuiltInParameter() {BuiltInParameter.PROPERTY_SET_ISOTROPIC_ELASTIC_MODULUS, BuiltInParameter.PROPERTY_SET_XDIRECTION_ELASTIC_MODULUS,
                                    BuiltInParameter.PROPERTY_SET_YDIRECTION_ELASTIC_MODULUS, BuiltInParameter.PROPERTY_SET_ZDIRECTION_ELASTIC_MODULUS},
            New BuiltInParameter() {BuiltInParameter.PROPERTY_SET_ISOTROPIC_POISSON_RATIO, BuiltInParameter.PROPERTY_SET_NU12,
                                    BuiltInParameter.PROPERTY_SET_NU13, BuiltInParameter.PROPERTY_SET_NU23},
            New BuiltInParameter() {BuiltInParameter.PROPERTY_SET_ISOTROPIC_SHEAR_MODULUS, BuiltInParameter.PROPERTY_SET_XYDIRECTION_SHEAR_MODULUS,
                                    BuiltInParameter.PROPERTY_SET_XZDIRECTION_SHEAR_MODULUS, BuiltInParameter.PROPERTY_SET_YZDIRECTION_SHEAR_MODULUS},
            New BuiltInParameter() {BuiltInParameter.PROPERTY_SET_ISOTROPIC_THERMAL_EXPANSION_COEFF, BuiltInParameter.PROPERTY_SET_XDIRECTION_THERMAL_EXPANSION_COEFF,
                                    BuiltInParameter.PROPERTY_SET_YDIRECTION_THERMAL_EXPANSION_COEFF, BuiltInParameter.PROPERTY_SET_ZDIRECTION_THERMAL_EXPANSION_COEFF}}
        Private Shared ReadOnly NamedValues As String() = {"Damping Ratio", "Concrete Bending Reinforcement", "Concrete Shear Reinforcement",
                                                           "Metal Reduction Factor", "Metal Resistance Calculation Strength"}

        Friend Sub New()
        End Sub

        Public Shared Function Create(doc As Document, asset As StructuralAsset) As PropertySetElement
            doc.EnsureModifiable()
            CheckNewName(doc, GetType(PropertySetElement), asset.Name)
            Dim pse = doc.AddElement(New PropertySetElement With {.mName = asset.Name})
            pse.Store(asset)
            Return pse
        End Function

        ''' <summary>A copy of this property set under a new name, in doc.</summary>
        Public Function Duplicate(doc As Document, name As String) As PropertySetElement
            doc.EnsureModifiable()
            CheckNewName(doc, GetType(PropertySetElement), name)
            Return NamedElements.CopyElement(Me, name)
        End Function

        ' PROPERTY_SET_MASS_DENSITY (a name only the add-in uses) holds the unit weight, as its caller writes it: the
        ' asset's density (kg/ft³) times g in ft/s².
        Private Const Gravity As Double = 32.174

        Public Function GetStructuralAsset() As StructuralAsset
            Dim a As New StructuralAsset(Name, CType(Parameter(BuiltInParameter.PROPERTY_SET_ASSET_CLASS).AsInteger(), StructuralAssetClass)) With {
                .Behavior = CType(Parameter(BuiltInParameter.PROPERTY_SET_MATERIAL_BEHAVIOR).AsInteger(), StructuralBehavior),
                .YoungModulus = ReadVector(0), .PoissonRatio = ReadVector(1), .ShearModulus = ReadVector(2), .ThermalExpansionCoefficient = ReadVector(3),
                .Density = Parameter(BuiltInParameter.PROPERTY_SET_MASS_DENSITY).AsDouble() / Gravity,
                .ConcreteCompression = Parameter(BuiltInParameter.PROPERTY_SET_CONCRETE_COMPRESSION).AsDouble(),
                .Lightweight = Parameter(BuiltInParameter.PROPERTY_SET_LIGHTWEIGHT).AsInteger() <> 0,
                .ConcreteShearStrengthReduction = Parameter(BuiltInParameter.PROPERTY_SET_SHEAR_STRENGTH_REDUCTION).AsDouble(),
                .MinimumYieldStress = Parameter(BuiltInParameter.PROPERTY_SET_STRUCTURAL_YIELD_STRENGTH).AsDouble(),
                .MinimumTensileStrength = Parameter(BuiltInParameter.PROPERTY_SET_STRUCTURAL_ULTIMATE_STRENGTH).AsDouble(),
                .DampingRatio = LookupParameter(NamedValues(0)).AsDouble(),
                .ConcreteBendingReinforcement = LookupParameter(NamedValues(1)).AsDouble(),
                .ConcreteShearReinforcement = LookupParameter(NamedValues(2)).AsDouble(),
                .MetalReductionFactor = LookupParameter(NamedValues(3)).AsDouble(),
                .MetalResistanceCalculationStrength = LookupParameter(NamedValues(4)).AsDouble()}
            Return a
        End Function

        Private Function ReadVector(i As Integer) As XYZ
            Dim p = Vectors(i)
            If Parameter(BuiltInParameter.PROPERTY_SET_MATERIAL_BEHAVIOR).AsInteger() = StructuralBehavior.Isotropic Then
                Dim v = Parameter(p(0)).AsDouble()
                Return New XYZ(v, v, v)
            End If
            Return New XYZ(Parameter(p(1)).AsDouble(), Parameter(p(2)).AsDouble(), Parameter(p(3)).AsDouble())
        End Function

        Private Sub Store(a As StructuralAsset)
            Parameter(BuiltInParameter.PROPERTY_SET_ASSET_CLASS).Value = CInt(a.StructuralAssetClass)
            Parameter(BuiltInParameter.PROPERTY_SET_MATERIAL_BEHAVIOR).Value = CInt(a.Behavior)
            Dim values = {a.YoungModulus, a.PoissonRatio, a.ShearModulus, a.ThermalExpansionCoefficient}
            For i = 0 To 3
                Parameter(Vectors(i)(0)).Value = values(i).X
                For k = 0 To 2
                    Parameter(Vectors(i)(k + 1)).Value = values(i)(k)
                Next
            Next
            Parameter(BuiltInParameter.PROPERTY_SET_MASS_DENSITY).Value = a.Density * Gravity
            Parameter(BuiltInParameter.PROPERTY_SET_CONCRETE_COMPRESSION).Value = a.ConcreteCompression
            Parameter(BuiltInParameter.PROPERTY_SET_LIGHTWEIGHT).Value = If(a.Lightweight, 1, 0)
            Parameter(BuiltInParameter.PROPERTY_SET_SHEAR_STRENGTH_REDUCTION).Value = a.ConcreteShearStrengthReduction
            Parameter(BuiltInParameter.PROPERTY_SET_STRUCTURAL_YIELD_STRENGTH).Value = a.MinimumYieldStress
            Parameter(BuiltInParameter.PROPERTY_SET_STRUCTURAL_ULTIMATE_STRENGTH).Value = a.MinimumTensileStrength
            Dim named = {a.DampingRatio, a.ConcreteBendingReinforcement, a.ConcreteShearReinforcement, a.MetalReductionFactor, a.MetalResistanceCalculationStrength}
            For i = 0 To NamedValues.Length - 1
                LookupParameter(NamedValues(i)).Value = named(i)
            Next
        End Sub

        Friend Overrides Sub AddDefaultParameters()
            MyBase.AddDefaultParameters()
            For Each bip In {BuiltInParameter.PROPERTY_SET_ASSET_CLASS, BuiltInParameter.PROPERTY_SET_MATERIAL_BEHAVIOR, BuiltInParameter.PROPERTY_SET_LIGHTWEIGHT}
                If Parameter(bip) Is Nothing Then AddParameter(bip, 0)
            Next
            For Each bip In Vectors.SelectMany(Function(v) v).Concat({BuiltInParameter.PROPERTY_SET_MASS_DENSITY, BuiltInParameter.PROPERTY_SET_CONCRETE_COMPRESSION,
                    BuiltInParameter.PROPERTY_SET_SHEAR_STRENGTH_REDUCTION, BuiltInParameter.PROPERTY_SET_STRUCTURAL_YIELD_STRENGTH,
                    BuiltInParameter.PROPERTY_SET_STRUCTURAL_ULTIMATE_STRENGTH})
                If Parameter(bip) Is Nothing Then AddParameter(bip, 0.0)
            Next
            For Each n In NamedValues
                If LookupParameter(n) Is Nothing Then AddParameter(n, StorageType.Double, 0.0)
            Next
        End Sub

        Friend Overrides Function NameClashes(name As String) As Boolean
            Return NameTakenInClass(name)
        End Function
    End Class

    Public Class Material
        Inherits Element

        Friend mStructuralAssetId As ElementId = ElementId.InvalidElementId

        Friend Sub New()
        End Sub

        ''' <summary>The PropertySetElement holding this material's structural values, or InvalidElementId.</summary>
        Public ReadOnly Property StructuralAssetId As ElementId
            Get
                Return mStructuralAssetId
            End Get
        End Property

        Public Sub SetMaterialAspectByPropertySet(aspect As MaterialAspect, propertySetId As ElementId)
            Modify()
            If Not TypeOf mDocument.GetElement(propertySetId) Is PropertySetElement Then Throw New ArgumentException("The id is not a property set element.")
            mStructuralAssetId = propertySetId
        End Sub

        ''' <summary>A copy of this material under a new name; it shares the property set until one is assigned.</summary>
        Public Function Duplicate(name As String) As Material
            Modify()
            CheckNewName(mDocument, GetType(Material), name)
            Return NamedElements.CopyElement(Me, name)
        End Function
    End Class

    ''' <summary>Helpers for elements whose names are unique within their class.</summary>
    Friend Module NamedElements
        Friend Sub CheckNewName(doc As Document, type As Type, name As String)
            If String.IsNullOrEmpty(name) OrElse doc.Elements.Any(Function(e) e.GetType() Is type AndAlso String.Equals(e.Name, name, StringComparison.OrdinalIgnoreCase)) Then
                Throw New ArgumentException("The name '" & name & "' is empty or already in use.")
            End If
        End Sub

        ''' <summary>A new element of the same class with the same state (parameters included) under a new id and name.</summary>
        Friend Function CopyElement(Of T As Element)(source As T, name As String) As T
            Dim c = DirectCast(source.CopyState(), T)
            c.mId = ElementId.InvalidElementId
            c.mUniqueId = Nothing
            c.mName = name
            c.Entities = New Dictionary(Of Guid, ExtensibleStorage.Entity)
            Return source.Document.AddElement(c)
        End Function
    End Module
End Namespace
