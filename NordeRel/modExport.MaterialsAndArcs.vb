' Resolves a structural material for a family instance or floor and records it once in a 1-based
' material list, then records arcs and full circles in a 1-based arc list. Both lists are
' module-level arrays with a live count (NumberRevitProjectMaterials, NumberRevitProjectArcs) and
' a capacity (MaxRevitMaterials, MaxRevitArcs), grown in steps with ReDim Preserve. A material is
' looked up by its element id before a new slot is added, and a bound arc is matched against
' stored arcs before being appended. Index 0 is never filled, so a returned 0 means nothing was
' exported.
Option Strict Off
Option Explicit On
Imports Microsoft.VisualBasic
Imports System
Imports Autodesk.Revit
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Structure
Imports System.Windows.Forms
Imports System.Collections.Generic

Partial Module modExport

    ''' <summary>
    ''' Returns the material's list index, or 0 when no usable material is found or an error is
    ''' caught. On a new material, materialType goes to the export call; on a known one, it is
    ''' overwritten from the stored type.
    ''' </summary>
    Private Function ExportOneMaterialFromFamilyInstanceAndModel(ByVal famInstance As FamilyInstance, ByVal model As AnalyticalModel,
                                                                 ByRef materialType As StructuralAssetClass) As Integer
        Dim i As Integer
        Dim materialId As ElementId

        ExportOneMaterialFromFamilyInstanceAndModel = 0

        Try
            'get material type
            materialId = GetFamilyInstanceAndModelMaterialParamater(famInstance, model)

            If materialId = ElementId.InvalidElementId Then Return 0

            'check for material
            i = GetMaterialNumber(materialId.IntegerValue)
            If i = -1 Then
                'add a new material
                MemoryPreserveMaterial(1)
                ' MemoryPreserveMaterial must run before the count goes up, so the new index
                ' already fits inside the array.
                NumberRevitProjectMaterials = NumberRevitProjectMaterials + 1
                i = NumberRevitProjectMaterials
                Call ExportOneMaterialFromRevitMaterial(materialId, RevitProjectMaterials(NumberRevitProjectMaterials), materialType)
            Else
                ' Only Concrete and Steel map back. Any other stored type leaves the caller's
                ' materialType as it came in.
                Select Case RevitProjectMaterials(i).MaterialType
                    Case ZenleLix.DataModels.CMaterial.eMatType.Concrete
                        materialType = StructuralAssetClass.Concrete
                    Case ZenleLix.DataModels.CMaterial.eMatType.Steel
                        materialType = StructuralAssetClass.Metal
                End Select
            End If

        Catch ex As Exception
            ' The error goes to the warning list under the instance's id and the export carries on
            ' with no material.
            AddWarning(ex.Message, famInstance.Id.IntegerValue, " retrieve material properties")
            Return 0
        End Try

        Return i
    End Function
    ''' <summary>
    ''' Tries sources in a fixed order and returns the first hit: the analytical model's "Analytical
    ''' Material", the instance's "Structural Material", any material-typed parameter in the
    ''' materials group, a parameter named "Column Material" or "Beam Material", the category
    ''' material, then the symbol's material ids. Returns InvalidElementId when all of them fail.
    ''' </summary>
    Private Function GetFamilyInstanceAndModelMaterialParamater(ByVal famInstance As FamilyInstance, ByVal model As AnalyticalModel) As ElementId
        Dim p As Parameter

        If model IsNot Nothing Then
            p = model.LookupParameter("Analytical Material")
            If p IsNot Nothing Then
                If CheckValidMaterialElementId(p.AsElementId()) Then
                    Return p.AsElementId()
                End If
            End If
        End If

        'type parameter
        p = famInstance.LookupParameter("Structural Material")
        If p IsNot Nothing Then
            If CheckValidMaterialElementId(p.AsElementId()) Then
                Return p.AsElementId()
            End If
        End If

        'look for any material type parameters
        Dim parameterId As ElementId = ElementId.InvalidElementId
        Dim paramName As String
        Dim paramDef As Definition


        For Each p In famInstance.Parameters
            If p IsNot Nothing Then
                paramDef = p.Definition
                paramName = paramDef.Name

                If p.StorageType = StorageType.ElementId AndAlso
                    paramDef.ParameterGroup = BuiltInParameterGroup.PG_MATERIALS AndAlso
                    paramDef.ParameterType = ParameterType.Material AndAlso
                    CheckValidMaterialElementId(p.AsElementId()) Then

                    Return p.AsElementId()

                ElseIf paramName = "Column Material" Or paramName = "Beam Material" Then
                    If paramDef.ParameterType = ParameterType.Material Then
                        Return p.AsElementId()
                    End If
                End If
            End If
        Next p

        'Category Material
        If famInstance.Category.Material IsNot Nothing Then
            If CheckValidMaterialElementId(famInstance.Category.Material.Id) Then
                Return famInstance.Category.Material.Id
            End If
        End If

        'look at structural mateials in family symbol
        If famInstance.Symbol Is Nothing Then Return ElementId.InvalidElementId

        ' GetMaterialIds(False) leaves out paint materials. The first valid id in the collection's
        ' order wins.
        Dim mids As ICollection(Of ElementId) = famInstance.Symbol.GetMaterialIds(False)

        If mids IsNot Nothing Then
            For Each mid As ElementId In mids
                If CheckValidMaterialElementId(mid) Then Return mid
            Next mid
        End If

        Return ElementId.InvalidElementId

    End Function
    ''' <summary>
    ''' Rejects an invalid id, an id with no element in the active document, and a material named
    ''' "Default" in any letter case. Because of this, a "Default" material makes the lookup fall
    ''' through to the next source.
    ''' </summary>
    Private Function CheckValidMaterialElementId(ByVal materialId As ElementId) As Boolean
        Dim material As Material
        If materialId = ElementId.InvalidElementId Then Return False
        material = pApplication.ActiveUIDocument.Document.GetElement(materialId)

        If material Is Nothing Then Return False
        If String.Compare(material.Name, "Default", True) = 0 Then Return False

        Return True
    End Function
    ''' <summary>
    ''' Shares the material list with the family-instance path, so a floor and a beam with the same
    ''' material get the same index.
    ''' </summary>
    Private Function ExportOneMaterialFromFloor(ByVal amaterialId As ElementId) As Integer
        Dim i As Integer
        Dim imat As Integer
        Dim materialtype As StructuralAssetClass
        Dim material As Material

        ExportOneMaterialFromFloor = 0
        If amaterialId = ElementId.InvalidElementId Then Return 0

        'check for material
        imat = GetMaterialNumber(amaterialId.IntegerValue)
        If imat <> -1 Then Return imat

        material = TryCast(pApplication.ActiveUIDocument.Document.GetElement(amaterialId), Material)
        If material Is Nothing Then Return 0

        Try
            'add a new material
            MemoryPreserveMaterial(1)
            NumberRevitProjectMaterials = NumberRevitProjectMaterials + 1
            i = NumberRevitProjectMaterials

            ' Floors have no caller-supplied class, so Generic is the starting value passed to the
            ' export call.
            materialtype = StructuralAssetClass.Generic

            Call ExportOneMaterialFromRevitMaterial(amaterialId, RevitProjectMaterials(NumberRevitProjectMaterials), materialtype)
            ExportOneMaterialFromFloor = NumberRevitProjectMaterials

        Catch ex As Exception
            AddWarning(ex.Message, material.Id.IntegerValue, " retrieve material properties")
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Linear search over slots 1 to the count, comparing the stored ID with the element id's
    ''' integer value. Returns -1 when nothing matches; callers treat this as "add new", not as an
    ''' index.
    ''' </summary>
    Private Function GetMaterialNumber(ByVal id As Integer) As Integer
        For i = 1 To NumberRevitProjectMaterials
            If RevitProjectMaterials(i).ID = id Then Return i
        Next i

        Return -1
    End Function
    ''' <summary>
    ''' Grows the array only when count + Increment exceeds capacity. Example: count 100, capacity
    ''' 100, Increment 1 gives 101 &gt; 100, so capacity becomes 201 and the upper bound is 201.
    ''' </summary>
    Private Sub MemoryPreserveMaterial(ByVal Increment As Integer)
        Dim num As Integer
        Dim icount As Integer

        num = NumberRevitProjectMaterials + Increment

        If (num > MaxRevitMaterials) Then
            icount = NumberRevitProjectMaterials + Increment
            MaxRevitMaterials = icount + 100
            ReDim Preserve RevitProjectMaterials(MaxRevitMaterials)
        End If
    End Sub
    ''' <summary>
    ''' Handles only unbound arcs, that is, full circles; a bound arc returns 0. The circle is
    ''' always appended and is never matched against stored arcs.
    ''' </summary>
    Private Function ExportOneCircle(ByVal arc As Autodesk.Revit.DB.Arc) As Integer
        Dim radius As Double
        Dim centerx As Double
        Dim centery As Double
        Dim centerz As Double
        Dim startPtX As Double
        Dim startPtY As Double
        Dim startPtZ As Double
        Dim endPtX As Double
        Dim endPtY As Double
        Dim endPtZ As Double
        Dim WallIDNo As Integer
        Dim normalx As Double
        Dim normaly As Double
        Dim normalz As Double

        ExportOneCircle = 0
        If arc Is Nothing OrElse arc.IsBound Then Return 0

        With arc
            centerx = .Center.X
            centery = .Center.Y
            centerz = .Center.Z
            ' Start and end are the same point, one radius along XDirection. Example: center
            ' (0,0,0), radius 2, XDirection (1,0,0) gives start = end = (2,0,0).
            startPtX = .Center.X + .Radius * .XDirection.X
            startPtY = .Center.Y + .Radius * .XDirection.Y
            startPtZ = .Center.Z + .Radius * .XDirection.Z
            endPtX = startPtX
            endPtY = startPtY
            endPtZ = startPtZ
            radius = .Radius
            normalx = .Normal.X
            normaly = .Normal.Y
            normalz = .Normal.Z
        End With

        WallIDNo = 0
        Call AddOneRevitArc(radius, centerx, centery, centerz, startPtX, startPtY, startPtZ,
                        endPtX, endPtY, endPtZ, WallIDNo, normalx, normaly, normalz)

        ' AddOneRevitArc has just incremented the count, so the count is the new arc's index.
        ExportOneCircle = NumberRevitProjectArcs
    End Function
    ''' <summary>
    ''' Returns the index of a stored arc with the same geometry, or appends a new arc and returns
    ''' its index.
    ''' </summary>
    Private Function ExportOneArc(ByVal arc As Autodesk.Revit.DB.Arc) As Integer
        Dim radius As Double
        Dim centerx As Double
        Dim centery As Double
        Dim centerz As Double
        Dim startPtX As Double
        Dim startPtY As Double
        Dim startPtZ As Double
        Dim endPtX As Double
        Dim endPtY As Double
        Dim endPtZ As Double
        Dim normalx As Double
        Dim normaly As Double
        Dim normalz As Double
        Dim Iloop As Integer


        ExportOneArc = 0

        If arc Is Nothing Then Return 0

        With arc
            centerx = .Center.X
            centery = .Center.Y
            centerz = .Center.Z
            startPtX = .GetEndPoint(0).X
            startPtY = .GetEndPoint(0).Y
            startPtZ = .GetEndPoint(0).Z
            endPtX = .GetEndPoint(1).X
            endPtY = .GetEndPoint(1).Y
            endPtZ = .GetEndPoint(1).Z
            radius = .Radius
            normalx = .Normal.X
            normaly = .Normal.Y
            normalz = .Normal.Z
        End With

        'find wall using arc name and or arc location
        For Iloop = 1 To NumberRevitProjectArcs
            ' Radius is compared exactly, not within a tolerance. A radius that differs only by
            ' rounding is stored again as a new arc.
            If radius <> RevitProjectArcs(Iloop).radius Then Continue For

            ' Center, start and end must all match through CydeRenGeom.SamePoints. Then each
            ' normal component must be within 0.00001, so the same arc with a reversed normal is
            ' stored separately.
            If CydeRenGeom.SamePoints(RevitProjectArcs(Iloop).centerX, RevitProjectArcs(Iloop).centerY, RevitProjectArcs(Iloop).centerZ,
                          centerx, centery, centerz) Then

                If CydeRenGeom.SamePoints(RevitProjectArcs(Iloop).startPtX, RevitProjectArcs(Iloop).startPtY, RevitProjectArcs(Iloop).startPtZ,
                              startPtX, startPtY, startPtZ) Then

                    If CydeRenGeom.SamePoints(RevitProjectArcs(Iloop).endPtX, RevitProjectArcs(Iloop).endPtY, RevitProjectArcs(Iloop).endPtZ,
                                  endPtX, endPtY, endPtZ) Then

                        If Not (Math.Abs(RevitProjectArcs(Iloop).normalX - normalx) < 0.00001) Then Continue For
                        If Not (Math.Abs(RevitProjectArcs(Iloop).normalY - normaly) < 0.00001) Then Continue For
                        If Not (Math.Abs(RevitProjectArcs(Iloop).normalZ - normalz) < 0.00001) Then Continue For

                        Return Iloop
                    End If
                End If
            End If
        Next Iloop

        'add an arc
        Dim WallIDNo As Integer

        WallIDNo = 0
        Call AddOneRevitArc(radius, centerx, centery, centerz, startPtX, startPtY, startPtZ,
                            endPtX, endPtY, endPtZ, WallIDNo, normalx, normaly, normalz)
        ExportOneArc = NumberRevitProjectArcs
    End Function
    ''' <summary>
    ''' The parameters are ByRef but are only read, and the caller's variables are not changed. ID
    ''' is reset to 0 and Name to empty, so these entries have no element identity.
    ''' </summary>
    Private Sub AddOneRevitArc(ByRef radius As Double, ByRef centerX As Double, ByRef centerY As Double, ByRef centerZ As Double,
                              ByRef startPtX As Double, ByRef startPtY As Double, ByRef startPtZ As Double,
                              ByRef endPtX As Double, ByRef endPtY As Double, ByRef endPtZ As Double,
                              ByRef WallIDNo As Integer, ByRef normalX As Double, ByRef normalY As Double, ByRef normalZ As Double)
        Dim maxArcs As Integer

        NumberRevitProjectArcs = NumberRevitProjectArcs + 1

        'preserve array - every 100 entries
        If NumberRevitProjectArcs > MaxRevitArcs Then
            maxArcs = NumberRevitProjectArcs + 100
            MaxRevitArcs = maxArcs
            ReDim Preserve RevitProjectArcs(MaxRevitArcs)
        End If

        'add arc
        With RevitProjectArcs(NumberRevitProjectArcs)
            .ID = 0
            .Name = ""
            .radius = radius

            .centerX = centerX
            .centerY = centerY
            .centerZ = centerZ

            .startPtX = startPtX
            .startPtY = startPtY
            .startPtZ = startPtZ

            .endPtX = endPtX
            .endPtY = endPtY
            .endPtZ = endPtZ

            .WallIDNo = WallIDNo

            .normalX = normalX
            .normalY = normalY
            .normalZ = normalZ

            ' Direction comes from the sign of the normal's Z. A normal of (0,0,1) gives ClockWise
            ' False; (0,0,-1), or any normal lying in the XY plane with Z = 0, gives True.
            If .normalZ > 0 Then
                .ClockWise = False
            Else
                .ClockWise = True
            End If
        End With
    End Sub
End Module
