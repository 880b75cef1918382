' Stand-in for Revit's REX content generator (REX.ContentGenerator.Converters/.Families, REX.Framework, REX.Common(.PRO),
' Autodesk.REX.Framework) and for the one enum the add-in takes from the analysis program's library
' (ZenleLix.DataModels.CMaterial.eMatType).
'
' RVTFamilyConverter.GetFamily reads a member's section from its family TYPE's own parameters. Rule: only Double
' parameters count, names compare ignoring case, values are feet (as Revit stores lengths) and come out in metres.
'   BF, TF and TW (with D)  -> SteelWF            b = BF, tf = TF, tw = TW, d = D, h = D - 2·TF (web between the flanges)
'   B, H and T              -> HollowBox          b = B, h = H, t = T
'   B and H                 -> Rectangular        b = B, h = H
'   T with D or B (no H)    -> RoundPipe          d = D (else B), t = T
'   B and D                 -> Rectangular        b = B, h = D
'   B alone or D alone      -> ConcreteRound      b = d = that value
'   anything else           -> Nothing (no section)
' These are the names the import writes (modExport.vb's *SectionParameters lists, set by ModifySectionFamilySymbolDimensions).
'
' ESectionType numbers are this stand-in's choice: the add-in exports the numbers 1, 2, 3, 4, 7, 8, 10, 12, 13, 18 and 20
' (modExport.Sections.vb IsExportableREXSectionShape), so those carry the shapes modExport.RigidLinksAndReleases.vb converts; Unsymmetrical_I_Section,
' for which it builds no parameter list, and the shapes it skips take the other numbers. 0 is "no section".

Namespace REX.ContentGenerator.Families

    Public Enum ESectionType
        Rectangular = 1
        ConcreteRound = 2
        SteelWF = 3
        ChannelC = 4
        Unsymmetrical_I_Section = 5
        TrapezoidalProfile = 6
        HollowBox = 7
        RoundPipe = 8
        ReinforcementBar = 9
        Built_upBox = 10
        ReinforcementMesh = 11
        SteelBoxBuilt_upBox = 12
        PrecastLUnit = 13
        Timber = 14
        Arbitrary = 15
        ExtrudedEncasement = 16
        Composite = 17
        RexPrecastSingleTee = 18
        Cold_FormedC = 19
        RebarRound = 20
        GenericSheetSteel = 21
    End Enum

    Public Enum ECategoryType
        StructuralFraming = 1
    End Enum

    ''' <summary>Section dimensions in metres.</summary>
    Public Class REXSectionParamDimensions
        Public b, b1, b2, d, h, t, tf, tf1, tf2, tw As Double
    End Class

    Public Class REXSectionParamDescription
        Public Property SectionType As ESectionType
        Public Property Dimensions As New REXSectionParamDimensions
    End Class

    Public MustInherit Class REXFamilyType
    End Class

    ''' <summary>A family described by a parametric section.</summary>
    Public Class REXFamilyType_ParamSection
        Inherits REXFamilyType

        Public Property Parameters As New REXSectionParamDescription
    End Class

End Namespace

Namespace REX.ContentGenerator.Converters

    ''' <summary>Describes Revit family instances as REX families.</summary>
    Public Class RVTFamilyConverter
        Private Const MetresPerFoot As Double = 0.3048

        Public Sub New(document As Autodesk.Revit.DB.Document, [option] As Boolean)
        End Sub

        ''' <summary>The section of the instance's type (see the rule at the top of this file), or Nothing.</summary>
        Public Function GetFamily(instance As Autodesk.Revit.DB.FamilyInstance, category As Families.ECategoryType) As Families.REXFamilyType
            Dim symbol = instance?.Symbol
            If symbol Is Nothing Then Return Nothing
            Dim values As New Dictionary(Of String, Double)(StringComparer.OrdinalIgnoreCase)
            For Each p As Autodesk.Revit.DB.Parameter In symbol.Parameters
                If p.StorageType = Autodesk.Revit.DB.StorageType.Double AndAlso p.HasValue Then values(p.Definition.Name) = p.AsDouble() * MetresPerFoot
            Next
            Dim has = Function(name As String) values.ContainsKey(name)
            Dim v = Function(name As String) If(values.ContainsKey(name), values(name), 0.0)

            Dim result As New Families.REXFamilyType_ParamSection
            Dim dims = result.Parameters.Dimensions
            Dim shape As Families.ESectionType
            If has("BF") AndAlso has("TF") AndAlso has("TW") Then
                shape = Families.ESectionType.SteelWF
                dims.b = v("BF") : dims.tf = v("TF") : dims.tw = v("TW") : dims.d = v("D") : dims.h = v("D") - 2 * v("TF")
            ElseIf has("B") AndAlso has("H") Then
                shape = If(has("T"), Families.ESectionType.HollowBox, Families.ESectionType.Rectangular)
                dims.b = v("B") : dims.h = v("H") : dims.t = v("T")
            ElseIf has("T") AndAlso (has("D") OrElse has("B")) Then
                shape = Families.ESectionType.RoundPipe
                dims.d = If(has("D"), v("D"), v("B")) : dims.t = v("T")
            ElseIf has("B") AndAlso has("D") Then
                shape = Families.ESectionType.Rectangular
                dims.b = v("B") : dims.h = v("D")
            ElseIf has("B") OrElse has("D") Then
                shape = Families.ESectionType.ConcreteRound
                dims.b = If(has("B"), v("B"), v("D")) : dims.d = dims.b
            Else
                Return Nothing
            End If
            result.Parameters.SectionType = shape
            Return result
        End Function
    End Class

End Namespace

Namespace Autodesk.REX.Framework

    Public Class REXAssemblies
        ''' <summary>Finds a REX assembly for the given release; there are none here, so the answer is Nothing.</summary>
        Public Shared Function Resolve(sender As Object, args As ResolveEventArgs, release As String, requester As System.Reflection.Assembly) As System.Reflection.Assembly
            Return Nothing
        End Function
    End Class

End Namespace

' Namespaces the add-in only imports.
Namespace REX.Framework
    Friend Module Placeholder
    End Module
End Namespace

Namespace REX.Common.PRO
    Friend Module Placeholder
    End Module
End Namespace

Namespace ZenleLix.DataModels

    Public Class CMaterial
        ''' <summary>Material kinds, numbered as the exported model's material codes (1 concrete, 2 steel).</summary>
        Public Enum eMatType
            Concrete = 1
            Steel = 2
        End Enum
    End Class

End Namespace
