Option Strict Off
Option Explicit On
Imports Autodesk.Revit.DB
Imports REX.ContentGenerator.Families

Partial Module modExport

#Region "Check Elements"

    ''' <summary>Retrieve section dimensions from REX section parameters and assign them to the section of the current line.</summary>
    ''' <param name="rexparameters">An REXSectionParamDescription object containing the section parameters.</param>
    ''' <param name="famName">The family name of a family read in, or that will be written to, a PMX file</param>
    ''' <param name="symbolName">The name of a family symbol (type) that represents a beam or column section.</param>
    ''' <param name="strtype">The revit family structural type (beam, column, or other)</param>
    ''' <param name="rLine">The current revit line</param>
    ''' <remarks>This function is called by ExportFamilySectionParameters when a converter exists between a Revit parametric family
    ''' and REX.ContentGenerator.Families parameters.</remarks>
    Private Sub ExportFamilySectionParametersWithRexConverter(ByVal rexparameters As REXSectionParamDescription,
                                                            ByVal famName As String, ByVal symbolName As String,
                                                            ByVal strtype As Autodesk.Revit.DB.Structure.StructuralType,
                                                            ByRef rLine As rvtLines)

        Dim enumSecType As REX.ContentGenerator.Families.ESectionType
        Dim dimensions As REX.ContentGenerator.Families.REXSectionParamDimensions

        enumSecType = rexparameters.SectionType
        dimensions = rexparameters.Dimensions

        'REX dimensions are in meters; they are converted to decimal feet
        Dim revitDValues As New List(Of Double)()
        Dim parameterNames As List(Of String) = Nothing
        ' This is 1 / 0.3048, since one foot is exactly 0.3048 m. For example, 0.3 m * 3.2808 =
        ' 0.984 ft.
        Dim fromMetersToFeet As Double = 3.280839895013123
        Dim FamilyType As String = ""

        Select Case enumSecType
            Case ESectionType.ChannelC
                revitDValues.Add(dimensions.b * fromMetersToFeet)
                ' The total depth is taken as h plus both flange thicknesses. For example, h =
                ' 0.30 m and tf = 0.01 m give 0.32 m, which is 1.050 ft.
                revitDValues.Add((dimensions.h + 2 * dimensions.tf) * fromMetersToFeet)
                revitDValues.Add(dimensions.tf * fromMetersToFeet)
                revitDValues.Add(dimensions.tw * fromMetersToFeet)
                parameterNames = SteelISectionParameters
                FamilyType = If(strtype = Autodesk.Revit.DB.Structure.StructuralType.Column, "C-CHANNEL-COLUMN", "C-CHANNEL")

            Case ESectionType.RebarRound
                ' The larger of b and d is used as the diameter, so the section still gets a size
                ' when REX fills only one of the two and leaves the other at zero.
                revitDValues.Add(Math.Max(dimensions.b * fromMetersToFeet, dimensions.d * fromMetersToFeet))
                parameterNames = RoundBarSectionParameters
                FamilyType = "ROUND BAR"

            Case ESectionType.ConcreteRound
                revitDValues.Add(Math.Max(dimensions.b * fromMetersToFeet, dimensions.d * fromMetersToFeet))
                parameterNames = SquareOrRoundSectionParameters
                FamilyType = "CONCRETE-ROUND-COLUMN"

            Case ESectionType.Built_upBox, ESectionType.SteelBoxBuilt_upBox
                revitDValues.Add(dimensions.b * fromMetersToFeet)
                revitDValues.Add((dimensions.h + 2 * dimensions.tf) * fromMetersToFeet)
                revitDValues.Add(dimensions.tf * fromMetersToFeet)
                revitDValues.Add(dimensions.tw * fromMetersToFeet)
                parameterNames = SteelISectionParameters
                FamilyType = "BUILT-UP-BOX"

            Case ESectionType.SteelWF
                revitDValues.Add(dimensions.b * fromMetersToFeet)
                revitDValues.Add((dimensions.h + 2 * dimensions.tf) * fromMetersToFeet)
                revitDValues.Add(dimensions.tf * fromMetersToFeet)
                revitDValues.Add(dimensions.tw * fromMetersToFeet)
                parameterNames = SteelISectionParameters
                FamilyType = If(strtype = Autodesk.Revit.DB.Structure.StructuralType.Column, "W-WIDE FLANGE-COLUMN", "W-WIDE FLANGE")

            Case ESectionType.Unsymmetrical_I_Section
                revitDValues.Add(dimensions.b1 * fromMetersToFeet)
                revitDValues.Add(dimensions.b2 * fromMetersToFeet)
                revitDValues.Add((dimensions.h + dimensions.tf1 + dimensions.tf2) * fromMetersToFeet)
                revitDValues.Add(dimensions.tf1 * fromMetersToFeet)
                revitDValues.Add(dimensions.tf2 * fromMetersToFeet)
                revitDValues.Add(dimensions.tw * fromMetersToFeet)

            Case ESectionType.PrecastLUnit
                revitDValues.Add(dimensions.b * fromMetersToFeet)
                revitDValues.Add(dimensions.h * fromMetersToFeet)
                ' The third value is b minus tw and the fourth is h minus tf. For example, b = 0.5
                ' m and tw = 0.3 m give 0.2 m, which is 0.656 ft.
                revitDValues.Add((dimensions.b - dimensions.tw) * fromMetersToFeet)
                revitDValues.Add((dimensions.h - dimensions.tf) * fromMetersToFeet)
                parameterNames = PrecastLShapedTeeOrInvertedTeeParameters
                FamilyType = "PRECAST-L SHAPED BEAM"

            Case ESectionType.Rectangular
                revitDValues.Add(dimensions.b * fromMetersToFeet)
                revitDValues.Add(dimensions.h * fromMetersToFeet)
                parameterNames = RectangularSectionParameters
                FamilyType = If(strtype = Autodesk.Revit.DB.Structure.StructuralType.Column, "CONCRETE-RECTANGULAR-COLUMN", "CONCRETE-RECTANGULAR BEAM")

            Case ESectionType.HollowBox
                revitDValues.Add(dimensions.b * fromMetersToFeet)
                revitDValues.Add(dimensions.h * fromMetersToFeet)
                revitDValues.Add(dimensions.t * fromMetersToFeet)
                parameterNames = RectangularTubeSectionParameters
                FamilyType = If(strtype = Autodesk.Revit.DB.Structure.StructuralType.Column, "HSS-HOLLOW STRUCTURAL SECTION-COLUMN", "HSS-HOLLOW STRUCTURAL SECTION")

            Case ESectionType.RexPrecastSingleTee
                revitDValues.Add(dimensions.b * fromMetersToFeet)
                revitDValues.Add((dimensions.h + dimensions.tf) * fromMetersToFeet)
                revitDValues.Add(dimensions.tw * fromMetersToFeet)
                revitDValues.Add(dimensions.tf * fromMetersToFeet)
                revitDValues.Add(dimensions.tw * fromMetersToFeet)
                parameterNames = RexPrecastSingleTeeParameters
                FamilyType = "PRECAST-SINGLE TEE"

            Case ESectionType.RoundPipe
                revitDValues.Add(dimensions.d * fromMetersToFeet)
                revitDValues.Add(dimensions.t * fromMetersToFeet)
                parameterNames = RoundTubeSectionParameters
                FamilyType = If(strtype = Autodesk.Revit.DB.Structure.StructuralType.Column, "HSS-ROUND HOLLOW STRUCTURAL SECTION-COLUMN", "HSS-ROUND STRUCTURAL TUBING")

            'Skip the following cases. The section is either not handled by the Revit converter or not fully defined by REX
            Case ESectionType.TrapezoidalProfile,
                    ESectionType.ReinforcementBar, ESectionType.ReinforcementMesh, ESectionType.Timber,
                    ESectionType.Arbitrary, ESectionType.ExtrudedEncasement, ESectionType.Composite,
                    ESectionType.Cold_FormedC, ESectionType.GenericSheetSteel
                ' Returning here leaves rLine exactly as the caller passed it.
                Return

            Case Else
                Return
        End Select

        'Make sure we have the correct number of parameters. Otherwise, there is a design error
        If parameterNames IsNot Nothing AndAlso revitDValues.Count = parameterNames.Count AndAlso Not String.IsNullOrEmpty(FamilyType) Then

            ' Each array gets a single slot, index 0, and any previous contents are discarded.
            ReDim rLine.AutoSectionNames(0)
            ReDim rLine.AutoSections(0)
            rLine.NumberAutoSections = 0

            rLine.AutoSectionNames(0) = famName     'Name of the section definition as seen in SAP2000

            With rLine.Section
                .Name = symbolName

                .Type = RevitDBUtils.ImperialFamilyOrParameterName(FamilyType)

                .NumberParameters = parameterNames.Count
                ' ReDim with N gives indices 0..N, so there are N + 1 slots. Index 0 is left
                ' unused and parameters are stored 1-based.
                ReDim .Parameters(.NumberParameters)

                For i = 0 To parameterNames.Count - 1
                    .Parameters(i + 1).Name = parameterNames(i)
                    .Parameters(i + 1).DValue = revitDValues(i)
                Next
            End With
        End If

    End Sub

    ''' <summary>Export the start rigid link.</summary>
    ''' <param name="revitLine">The current revit line.</param>
    ''' <param name="rigidLink">The start rigid link.</param>
    ''' <returns>True if there is a start rigid link.</returns>
    ''' <remarks>Decided to keep the start rigid link even if it is close to the column's location line.
    ''' This should give a more consistent export file.</remarks>
    Private Function ExportStartRigidLink(ByRef revitLine As rvtLines, ByVal rigidLink As Curve) As Boolean
        ' Revit coordinates are in decimal feet, so 1/120 ft * 12 in/ft = 0.1 in.
        Const DistanceTolerance As Double = 1 / 120 'One-tenth of an inch

        If rigidLink Is Nothing Then
            Return False
        Else
            'identify the two end points of the rigid link and set nodes accordingly. Clean up the rigid link data
            'subsequently.
            Dim RLI1 As XYZ = rigidLink.GetEndPoint(0)
            Dim RLI2 As XYZ = rigidLink.GetEndPoint(1)
            Dim DistanceToRLI1 = revitLine.NodePoint1.DistanceTo(RLI1)
            Dim DistanceToRLI2 = revitLine.NodePoint1.DistanceTo(RLI2)

            ' The link is dropped only when both of its end points are within tolerance of node 1.
            ' A link with just one end at the node is still exported.
            If DistanceToRLI1 < DistanceTolerance And DistanceToRLI2 < DistanceTolerance Then Return False 'Skip if both RLI1 and RLI2 are the same as (or close to) the node No. 1

            ' alive is set only after the tolerance check, so a True return always means
            ' RigidLinkI is populated.
            revitLine.RigidLinkI.alive = True

            ' The link's second point is node 1 as it was when this function was entered. The
            ' member start (x1..z1) is then moved to the far end of the link.
            Dim P As XYZ = revitLine.NodePoint1 'save node 1 XYZ for later

            ' The end point farther from node 1 becomes the new member start. When both distances
            ' are equal, RLI1 is used.
            If DistanceToRLI1 < DistanceToRLI2 Then
                revitLine.x1 = RLI2.X
                revitLine.y1 = RLI2.Y
                revitLine.z1 = RLI2.Z
                revitLine.RigidLinkI.x1 = RLI2.X
                revitLine.RigidLinkI.y1 = RLI2.Y
                revitLine.RigidLinkI.z1 = RLI2.Z
                revitLine.RigidLinkI.x2 = P.X
                revitLine.RigidLinkI.y2 = P.Y
                revitLine.RigidLinkI.z2 = P.Z
            Else
                revitLine.x1 = RLI1.X
                revitLine.y1 = RLI1.Y
                revitLine.z1 = RLI1.Z
                revitLine.RigidLinkI.x1 = RLI1.X
                revitLine.RigidLinkI.y1 = RLI1.Y
                revitLine.RigidLinkI.z1 = RLI1.Z
                revitLine.RigidLinkI.x2 = P.X
                revitLine.RigidLinkI.y2 = P.Y
                revitLine.RigidLinkI.z2 = P.Z
            End If
            Return True
        End If
    End Function

    ''' <summary>Export the end rigid link.</summary>
    ''' <param name="revitLine">The current revit line.</param>
    ''' <param name="rigidLink">The end rigid link.</param>
    ''' <returns>True if there is an end rigid link.</returns>
    ''' <remarks>Decided to keep the end rigid link even if it is close to the column/framing's location line.
    ''' This should give a more consistent export file.</remarks>
    Private Function ExportEndRigidLink(ByRef revitLine As rvtLines, ByVal rigidLink As Curve) As Boolean

        ' Revit coordinates are in decimal feet, so 1/120 ft * 12 in/ft = 0.1 in.
        Const DistanceTolerance As Double = 1 / 120 'One-tenth of an inch

        If rigidLink Is Nothing Then
            Return False
        Else
            'identify the two end points of the rigid link and set nodes accordingly. Clean up the rigid link data
            'subsequently.
            Dim RLJ1 As XYZ = rigidLink.GetEndPoint(0)
            Dim RLJ2 As XYZ = rigidLink.GetEndPoint(1)
            Dim DistanceToRLJ1 = revitLine.NodePoint2.DistanceTo(RLJ1)
            Dim DistanceToRLJ2 = revitLine.NodePoint2.DistanceTo(RLJ2)

            ' The link is dropped only when both of its end points are within tolerance of node 2.
            If DistanceToRLJ1 < DistanceTolerance And DistanceToRLJ2 < DistanceTolerance Then Return False 'Skip if both RLJ1 and RLJ2 are the same as (or close to) the node No. 2

            'Keep the END rigid link even if it is close to the column/framing's location line.
            revitLine.RigidLinkJ.alive = True

            ' The link's second point is node 2 as it was when this function was entered. The
            ' member end (x2, NodeY2, z2) is then moved to the far end of the link.
            Dim P As XYZ = revitLine.NodePoint2 'save node 2 XYZ for later

            ' When both distances are equal, RLJ1 becomes the new member end.
            If DistanceToRLJ1 < DistanceToRLJ2 Then
                'make RLJ2 the node (end joint) and RLJ1 the end of the rigid link if RLJ1 is closer to node 2
                revitLine.x2 = RLJ2.X
                revitLine.NodeY2 = RLJ2.Y
                revitLine.z2 = RLJ2.Z
                revitLine.RigidLinkJ.x1 = RLJ2.X
                revitLine.RigidLinkJ.y1 = RLJ2.Y
                revitLine.RigidLinkJ.z1 = RLJ2.Z
                revitLine.RigidLinkJ.x2 = P.X
                revitLine.RigidLinkJ.y2 = P.Y
                revitLine.RigidLinkJ.z2 = P.Z
            Else
                'make RLJ1 the node (end joint) and RLJ2 the end of the rigid link if RLJ2 is closer to node 2
                revitLine.x2 = RLJ1.X
                revitLine.NodeY2 = RLJ1.Y
                revitLine.z2 = RLJ1.Z
                revitLine.RigidLinkJ.x1 = RLJ1.X
                revitLine.RigidLinkJ.y1 = RLJ1.Y
                revitLine.RigidLinkJ.z1 = RLJ1.Z
                revitLine.RigidLinkJ.x2 = P.X
                revitLine.RigidLinkJ.y2 = P.Y
                revitLine.RigidLinkJ.z2 = P.Z
            End If
            Return True
        End If
    End Function

    ''' <summary>Get column bottom end releases.</summary>
    ''' <param name="elem">The revit column.</param>
    ''' <returns>The release list.</returns>
    ''' <remarks>This function is used by GetColumnBottomReleases()</remarks>
    Friend Function GetColumnBottomReleasesList(ByVal elem As Element) As List(Of Integer)
        ' These Static lists are created once and the same instances are returned on every call.
        ' Callers must treat the returned list as read-only, or every later column with the same
        ' code would get the changed values.
        Static CachedIndexList1 As New List(Of Integer)(New Integer() {0, 0, 0, 0, 0, 0})
        Static CachedIndexList2 As New List(Of Integer)(New Integer() {0, 0, 0, 1, 1, 1})
        Static CachedIndexList3 As New List(Of Integer)(New Integer() {0, 0, 0, 0, 1, 1})

        Try
            ' Element.Parameter returns Nothing when the element lacks the parameter. The
            ' resulting exception is caught below, and the column gets a warning and no releases.
            Select Case (elem.Parameter(BuiltInParameter.COLUMN_BASE_RELEASE).AsInteger)
                ' Entries are in the order FX, FY, FZ, MX, MY, MZ, with 0 fixed and 1 released.
                ' Code 0 fixes all six, code 1 releases MX, MY and MZ, and code 2 releases MY and
                ' MZ.
                Case 0
                    Return CachedIndexList1
                Case 1
                    Return CachedIndexList2
                Case 2
                    Return CachedIndexList3
                ' If any of the six manual parameters is missing, the exception discards the whole
                ' list rather than returning a partial one.
                Case 3
                    'Get the manual fixity parameters. We use the same parameters used in the ZenleLix export
                    Return New List(Of Integer)(6) From
                     {elem.Parameter(BuiltInParameter.COLUMN_BASE_FX).AsInteger,
                      elem.Parameter(BuiltInParameter.COLUMN_BASE_FY).AsInteger,
                      elem.Parameter(BuiltInParameter.COLUMN_BASE_FZ).AsInteger,
                      elem.Parameter(BuiltInParameter.COLUMN_BASE_MX).AsInteger,
                      elem.Parameter(BuiltInParameter.COLUMN_BASE_MY).AsInteger,
                      elem.Parameter(BuiltInParameter.COLUMN_BASE_MZ).AsInteger}
                Case Else
                    AddWarning("release code out of range", elem.Id.IntegerValue, "retrieve Revit column releases")
                    ' Callers must handle Nothing. The Get...Releases subs then leave IR
                    ' unchanged.
                    Return Nothing
            End Select

        Catch ex As Exception
            AddWarning(ex.Message, elem.Id.IntegerValue, "retrieve Revit column releases")
            Return Nothing
        End Try
    End Function

    ''' <summary>Get column bottom end releases.</summary>
    ''' <param name="elem">The revit column.</param>
    ''' <param name="IR">The release codes, one per direction.</param>
    ''' <remarks>Bit 0 of each code is the bottom release.</remarks>
    Private Sub GetColumnBottomReleases(ByVal elem As Element, ByRef IR() As Integer)
        ' IR is indexed 1 to 6, so it needs at least 7 elements.
        Dim ReleaseList As List(Of Integer) = GetColumnBottomReleasesList(elem)

        'bit == 0 is fixed, 1 is released
        If ReleaseList IsNot Nothing Then
            For i = 1 To 6
                ' The value is added rather than assigned, so IR must start at zero. For example,
                ' bottom released (1) plus top released (2 * 1) gives 3. Calling this twice for
                ' the same element would double-count.
                IR(i) += ReleaseList(i - 1)
            Next
        End If
    End Sub

    ''' <summary>Get column top end releases.</summary>
    ''' <param name="elem">The revit column.</param>
    ''' <returns>The release list.</returns>
    ''' <remarks>This function is used by GetColumnTopReleases()</remarks>
    Friend Function GetColumnTopReleasesList(ByVal elem As Element) As List(Of Integer)
        ' These are shared instances, the same as the bottom lists. Returned lists must not be
        ' modified.
        Static CachedIndexList4 As New List(Of Integer)(New Integer() {0, 0, 0, 0, 0, 0})
        Static CachedIndexList5 As New List(Of Integer)(New Integer() {0, 0, 0, 1, 1, 1})
        Static CachedIndexList6 As New List(Of Integer)(New Integer() {0, 0, 0, 0, 1, 1})

        Try
            ' This uses the same 0-3 code mapping and FX..MZ order as the bottom releases.
            Select Case (elem.Parameter(BuiltInParameter.COLUMN_TOP_RELEASE).AsInteger)
                Case 0
                    Return CachedIndexList4
                Case 1
                    Return CachedIndexList5
                Case 2
                    Return CachedIndexList6
                Case 3
                    'Get the manual fixity parameters. We use the same parameters used in the ZenleLix export
                    Return New List(Of Integer)(6) From
                     {elem.Parameter(BuiltInParameter.COLUMN_TOP_FX).AsInteger,
                      elem.Parameter(BuiltInParameter.COLUMN_TOP_FY).AsInteger,
                      elem.Parameter(BuiltInParameter.COLUMN_TOP_FZ).AsInteger,
                      elem.Parameter(BuiltInParameter.COLUMN_TOP_MX).AsInteger,
                      elem.Parameter(BuiltInParameter.COLUMN_TOP_MY).AsInteger,
                      elem.Parameter(BuiltInParameter.COLUMN_TOP_MZ).AsInteger}
                Case Else
                    AddWarning("release code out of range", elem.Id.IntegerValue, "retrieve Revit column releases")
                    Return Nothing
            End Select

        Catch ex As Exception
            AddWarning(ex.Message, elem.Id.IntegerValue, "retrieve Revit column releases")
            Return Nothing
        End Try
    End Function

    ''' <summary>Get column top end releases.</summary>
    ''' <param name="elem">The revit column.</param>
    ''' <param name="IR">The release codes, one per direction.</param>
    ''' <remarks>Bit 1 of each code is the top release.</remarks>
    Private Sub GetColumnTopReleases(ByVal elem As Element, ByRef IR() As Integer)
        Dim ReleaseList As List(Of Integer) = GetColumnTopReleasesList(elem)

        'Bit 0 of each code is the bottom release and bit 1 is the top release.
        'bit == 0 is fixed, 1 is released
        If ReleaseList IsNot Nothing Then
            For i = 1 To 6
                ' Multiplying by 2 places the top release in bit 1, so it never collides with the
                ' bottom release in bit 0. The result per direction is 0 to 3 when both are added
                ' to a zeroed IR.
                IR(i) += ReleaseList(i - 1) * 2
            Next
        End If
    End Sub

    ''' <summary>Get framing start end releases.</summary>
    ''' <param name="elem">The revit framing.</param>
    ''' <returns>The release list.</returns>
    ''' <remarks>This function is used by GetStartFrameReleases().</remarks>
    Friend Function GetStartFrameReleasesList(ByVal elem As Element) As List(Of Integer)
        ' These are shared instances. Returned lists must not be modified.
        Static CachedIndexList7 As New List(Of Integer)(New Integer() {0, 0, 0, 0, 0, 0})
        Static CachedIndexList8 As New List(Of Integer)(New Integer() {0, 0, 0, 1, 1, 1})
        Static CachedIndexList9 As New List(Of Integer)(New Integer() {0, 0, 0, 0, 1, 1})

        Try
            ' This uses the same 0-3 code mapping and FX..MZ order as the column releases.
            Select Case elem.Parameter(BuiltInParameter.STRUCTURAL_BEND_DIR_RELEASE).AsInteger
                Case 0
                    Return CachedIndexList7
                Case 1
                    Return CachedIndexList8
                Case 2
                    Return CachedIndexList9
                Case 3
                    'Get the manual fixity parameters. We use the same parameters used in the ZenleLix export
                    Return New List(Of Integer)(6) From
                     {elem.Parameter(BuiltInParameter.START_FX).AsInteger,
                      elem.Parameter(BuiltInParameter.START_FY).AsInteger,
                      elem.Parameter(BuiltInParameter.START_FZ).AsInteger,
                      elem.Parameter(BuiltInParameter.START_MX).AsInteger,
                      elem.Parameter(BuiltInParameter.START_MY).AsInteger,
                      elem.Parameter(BuiltInParameter.START_MZ).AsInteger}
                Case Else
                    AddWarning("release code out of range", elem.Id.IntegerValue, "retrieve Revit framing member releases")
                    Return Nothing
            End Select

        Catch ex As Exception
            AddWarning(ex.Message, elem.Id.IntegerValue, "retrieve Revit framing member releases")
            Return Nothing
        End Try
    End Function

    ''' <summary>Get beam start end releases</summary>
    ''' <param name="elem">The revit framing.</param>
    ''' <param name="IR">The release codes, one per direction.</param>
    ''' <remarks>Bit 0 of each code is the start release.</remarks>
    Private Sub GetStartFrameReleases(ByVal elem As Element, ByRef IR() As Integer)
        Dim ReleaseList As List(Of Integer) = GetStartFrameReleasesList(elem)

        'bit == 0 is fixed, 1 is released
        If ReleaseList IsNot Nothing Then
            For i = 1 To 6
                ' The value is added rather than assigned, so IR must start at zero. Start and end
                ' can be added in either order.
                IR(i) += ReleaseList(i - 1)
            Next
        End If
    End Sub

    ''' <summary>Get framing end releases.</summary>
    ''' <param name="elem">The revit framing.</param>
    ''' <returns>The release list.</returns>
    ''' <remarks>This function is used by GetEndFrameReleases().</remarks>
    Friend Function GetEndFrameReleaseslist(ByVal elem As Element) As List(Of Integer)
        ' These are shared instances. Returned lists must not be modified.
        Static CachedIndexList10 As New List(Of Integer)(New Integer() {0, 0, 0, 0, 0, 0})
        Static CachedIndexList11 As New List(Of Integer)(New Integer() {0, 0, 0, 1, 1, 1})
        Static CachedIndexList12 As New List(Of Integer)(New Integer() {0, 0, 0, 0, 1, 1})

        Try
            ' This uses the same 0-3 code mapping and FX..MZ order as the start releases.
            Select Case elem.Parameter(BuiltInParameter.STRUCTURAL_WARPING_RELEASE).AsInteger
                Case 0
                    Return CachedIndexList10
                Case 1
                    Return CachedIndexList11
                Case 2
                    Return CachedIndexList12
                Case 3
                    'Get the manual fixity parameters. We use the same parameters used in the ZenleLix export
                    Return New List(Of Integer)(6) From
                     {elem.Parameter(BuiltInParameter.END_FX).AsInteger,
                      elem.Parameter(BuiltInParameter.END_FY).AsInteger,
                      elem.Parameter(BuiltInParameter.END_FZ).AsInteger,
                      elem.Parameter(BuiltInParameter.END_MX).AsInteger,
                      elem.Parameter(BuiltInParameter.END_MY).AsInteger,
                      elem.Parameter(BuiltInParameter.END_MZ).AsInteger}
                Case Else
                    AddWarning("release code out of range", elem.Id.IntegerValue, "retrieve Revit framing member releases")
                    Return Nothing
            End Select

        Catch ex As Exception
            AddWarning(ex.Message, elem.Id.IntegerValue, "retrieve Revit framing member releases")
            Return Nothing
        End Try
    End Function

    ''' <summary>Get beam end releases</summary>
    ''' <param name="elem">The revit framing.</param>
    ''' <param name="IR">The release codes, one per direction.</param>
    ''' <remarks>Bit 1 of each code is the end release.</remarks>
    Private Sub GetEndFrameReleases(ByVal elem As Element, ByRef IR() As Integer)
        Dim ReleaseList As List(Of Integer) = GetEndFrameReleaseslist(elem)

        'Bit 0 of each code is the start release and bit 1 is the end release.
        'bit == 0 is fixed, 1 is released
        If ReleaseList IsNot Nothing Then
            For i = 1 To 6
                ' Multiplying by 2 places the end release in bit 1. For example, start released
                ' plus end released gives 1 + 2 = 3.
                IR(i) += ReleaseList(i - 1) * 2
            Next
        End If
    End Sub

#End Region 'Check Elements

End Module
