' Reads model data that was written with VB's FileGet file-number I/O and rebuilds Guid-keyed
' lists, sets and dictionaries from it, then translates those Guids into unique-id strings or
' integer ids through lookup dictionaries. Each collection is stored as an Integer count followed
' by its items, and each string as an Integer length followed by its characters, so the readers
' must be called in the same order the data was written. The structures for lines, rigid links,
' arcs and sections hold the raw stored numbers. Their read-only properties derive Revit XYZ
' points, local axes, end releases and section dimensions from those numbers, some depending on
' EXRFileVersionNumber.
Option Strict Off
Option Explicit On
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Structure
Imports Autodesk.Revit.DB.Analysis
Imports System.Runtime.CompilerServices
Imports System.Reflection
Partial Module modVer3
#Region "Import"
    ''' <summary>
    ''' Merges every value list of the map into one sorted set and ignores the keys. Duplicates
    ''' across lists collapse, so {A:[x,y], B:[y,z]} gives {x,y,z}, and an empty map gives an empty
    ''' set.
    ''' </summary>
    Private Function SetMeshedReplacementGuids(meshedObjects As SortedDictionary(Of Guid, List(Of Guid))) As SortedSet(Of Guid)
        Dim answer As New SortedSet(Of Guid)
        For Each pair As KeyValuePair(Of Guid, List(Of Guid)) In meshedObjects
            answer.UnionWith(pair.Value)
        Next pair

        Return answer
    End Function
    ''' <summary>
    ''' String counterpart of SetMeshedReplacementGuids: all value lists are unioned, so a string
    ''' that appears under several keys is kept once.
    ''' </summary>
    Private Function SetMeshedReplacementGuidStrings(meshedObjects As SortedDictionary(Of Guid, List(Of String))) As SortedSet(Of String)
        Dim answer As New SortedSet(Of String)
        For Each pair As KeyValuePair(Of Guid, List(Of String)) In meshedObjects
            answer.UnionWith(pair.Value)
        Next pair

        Return answer
    End Function
    ''' <summary>
    ''' Reads an Integer count N, then N pairs of length-prefixed strings: the first is parsed as a
    ''' Guid key and the second is stored as its value. A count of zero or less reads nothing more,
    ''' and a later duplicate key overwrites the earlier value.
    ''' </summary>
    Private Sub ReadGuidStringDictionary(ByVal Fn As Integer, ByVal answer As SortedDictionary(Of Guid, String))
        Dim N As Integer = 0
        FileGet(Fn, N)

        For i As Integer = 1 To N
            ' Both strings are read before any parsing, so a malformed key drops only this pair
            ' and the next pair still starts at the right position in the file.
            Dim str1 As String = ReadAutodeskModelString(Fn)
            Dim str2 As String = ReadAutodeskModelString(Fn)

            Try
                Dim Gui As New Guid(str1)
                answer(Gui) = str2
            Catch ex As Exception
            End Try
        Next i

    End Sub
    ''' <summary>
    ''' Reads N entries, each a length-prefixed Guid string followed by a raw Integer, into the
    ''' dictionary passed in; entries already there are kept unless the same key is read again.
    ''' </summary>
    Private Sub ReadGuidIntDictionary(ByVal Fn As Integer, ByVal answer As SortedDictionary(Of Guid, Integer))
        Dim N As Integer = 0
        FileGet(Fn, N)

        For i As Integer = 1 To N
            Dim str1 As String = ReadAutodeskModelString(Fn)
            Dim ID As Integer
            ' The Integer is read before the Guid is parsed, so a key that fails to parse still
            ' consumes its value and the stream stays aligned.
            FileGet(Fn, ID)
            Try
                Dim Gui As New Guid(str1)
                answer(Gui) = ID
            Catch ex As Exception
            End Try
        Next i

    End Sub
    ''' <summary>
    ''' Appends parsed Guids in file order; strings that fail to parse are skipped silently, so the
    ''' list can grow by fewer than N items.
    ''' </summary>
    Private Sub ReadGuidsList(ByVal Fn As Integer, ByVal answer As List(Of Guid))
        Dim N As Integer = 0
        FileGet(Fn, N)

        For i As Integer = 1 To N
            Dim str1 As String = ReadAutodeskModelString(Fn)
            Try
                Dim Gui As New Guid(str1)
                answer.Add(Gui)
            Catch ex As Exception
            End Try
        Next i
    End Sub
    ''' <summary>
    ''' Reads N length-prefixed strings with no parsing, so the list always grows by exactly N when
    ''' N is positive.
    ''' </summary>
    Private Sub ReadStringsList(ByVal Fn As Integer, ByVal answer As List(Of String))
        Dim N As Integer = 0
        FileGet(Fn, N)

        For i As Integer = 1 To N
            Dim s As String = ReadAutodeskModelString(Fn)
            answer.Add(s)
        Next i
    End Sub
    ''' <summary>
    ''' Same layout as ReadGuidsList, but duplicates and unparsable strings are dropped, so the set
    ''' can grow by fewer than N.
    ''' </summary>
    Private Sub ReadGuidSortedSet(ByVal Fn As Integer, ByVal answer As SortedSet(Of Guid))
        Dim N As Integer = 0
        FileGet(Fn, N)

        For i As Integer = 1 To N
            Dim str1 As String = ReadAutodeskModelString(Fn)
            Try
                Dim Gui As New Guid(str1)
                answer.Add(Gui)
            Catch ex As Exception
            End Try
        Next i
    End Sub
    ''' <summary>
    ''' Integers are stored raw with no length prefix, so this reads exactly N Integers after the
    ''' count.
    ''' </summary>
    Private Sub ReadIntSortedSet(ByVal Fn As Integer, ByVal answer As SortedSet(Of Integer))
        Dim N As Integer = 0
        FileGet(Fn, N)
        For i As Integer = 1 To N
            Dim s As Integer = 0
            FileGet(Fn, s)
            answer.Add(s)
        Next i
    End Sub
    ''' <summary>
    ''' Duplicate strings are ignored by the set, so it can grow by fewer than N.
    ''' </summary>
    Private Sub ReadStringSortedSet(ByVal Fn As Integer, ByVal answer As SortedSet(Of String))
        Dim N As Integer = 0
        FileGet(Fn, N)
        For i As Integer = 1 To N
            Dim s As String = ReadAutodeskModelString(Fn)
            Try
                answer.Add(s)
            Catch ex As Exception
            End Try
        Next i
    End Sub
    ''' <summary>
    ''' Each of the N entries is a Guid string followed by a nested Guid list with its own count.
    ''' </summary>
    Private Sub ReadGuidToGuidsSortedDictionary(ByVal Fn As Integer, ByVal answer As SortedDictionary(Of Guid, List(Of Guid)))
        Dim N As Integer = 0
        FileGet(Fn, N)

        For i As Integer = 1 To N
            Dim str1 As String = ReadAutodeskModelString(Fn)
            Try
                Dim l As New List(Of Guid)
                ' The nested list is read before the key is parsed at the next step, so a bad key
                ' throws only after its list has been consumed; that entry is lost but the
                ' following entries still line up.
                Call ReadGuidsList(Fn, l)
                answer(New Guid(str1)) = l
            Catch ex As Exception
            End Try
        Next i
    End Sub
    ''' <summary>
    ''' Same layout and ordering as ReadGuidToGuidsSortedDictionary, with the nested list holding
    ''' strings instead of Guids.
    ''' </summary>
    Private Sub ReadGuidToStringsSortedDictionary(ByVal Fn As Integer, ByVal answer As SortedDictionary(Of Guid, List(Of String)))
        Dim N As Integer = 0
        FileGet(Fn, N)

        For i As Integer = 1 To N
            Dim str1 As String = ReadAutodeskModelString(Fn)
            Try
                Dim l As New List(Of String)
                Call ReadStringsList(Fn, l)
                answer(New Guid(str1)) = l
            Catch ex As Exception
            End Try
        Next i
    End Sub
    ''' <summary>
    ''' Reads one string stored as an Integer character count followed by the characters; a count of
    ''' zero or less returns an empty string and reads nothing further.
    ''' </summary>
    Private Function ReadAutodeskModelString(ByVal Fn As Integer) As String
        Dim answer As String = ""
        Dim nchar As Integer

        FileGet(Fn, nchar)

        If nchar > 0 Then
            ' The string is pre-sized to nchar characters before the read fills it.
            answer = New String(" "c, nchar)
            FileGet(Fn, answer, , False)
        End If

        Return answer
    End Function
    ''' <summary>
    ''' Translates each Guid through the lookup; Guids with no entry are dropped, and Guids that map
    ''' to the same string collapse, so the result can be smaller than the input.
    ''' </summary>
    Private Function ConvertETABSGuidsToUniqueIds(etabsGuids As SortedSet(Of Guid), dict As SortedDictionary(Of Guid, String)) As SortedSet(Of String)
        Dim answer As New SortedSet(Of String)
        For Each Gi As Guid In etabsGuids
            If dict.ContainsKey(Gi) Then
                answer.Add(dict(Gi))
            End If
        Next Gi

        Return answer
    End Function
    ''' <summary>
    ''' List form: keeps input order and duplicates, and drops only the Guids missing from the
    ''' lookup.
    ''' </summary>
    Private Function ConvertETABSGuidsListToUniqueIds(etabsGuids As List(Of Guid), dict As SortedDictionary(Of Guid, String)) As List(Of String)
        Dim answer As New List(Of String)
        For Each Gi As Guid In etabsGuids
            If dict.ContainsKey(Gi) Then
                answer.Add(dict(Gi))
            End If
        Next Gi

        Return answer
    End Function
    ''' <summary>
    ''' Re-keys the map by the looked-up string and drops keys that have no mapping. The same List
    ''' objects are placed in the result, not copies, so changing a list through one map changes it
    ''' in the other. If two Guids map to one string, the later Guid in sort order wins.
    ''' </summary>
    Private Function ConvertETABSGuidsToListOfUniqueIdsDict(etabsGuids As SortedDictionary(Of Guid, List(Of Guid)), dict As SortedDictionary(Of Guid, String)) As SortedDictionary(Of String, List(Of Guid))
        Dim answer As New SortedDictionary(Of String, List(Of Guid))
        For Each pair As KeyValuePair(Of Guid, List(Of Guid)) In etabsGuids
            If dict.ContainsKey(pair.Key) Then
                answer(dict(pair.Key)) = pair.Value
            End If
        Next pair

        Return answer
    End Function
    ''' <summary>
    ''' Same re-keying as ConvertETABSGuidsToListOfUniqueIdsDict, with string value lists that are
    ''' shared and not copied.
    ''' </summary>
    Private Function ConvertETABSGuidStringsToListOfUniqueIdsDict(etabsGuids As SortedDictionary(Of Guid, List(Of String)), dict As SortedDictionary(Of Guid, String)) As SortedDictionary(Of String, List(Of String))
        Dim answer As New SortedDictionary(Of String, List(Of String))
        For Each pair As KeyValuePair(Of Guid, List(Of String)) In etabsGuids
            If dict.ContainsKey(pair.Key) Then
                answer(dict(pair.Key)) = pair.Value
            End If
        Next pair

        Return answer
    End Function
    ''' <summary>
    ''' Integer-id form of ConvertETABSGuidsToUniqueIds: unmapped Guids are dropped and equal ids
    ''' collapse.
    ''' </summary>
    Private Function ConvertETABSGuidsToIds(etabsGuids As SortedSet(Of Guid), dict As SortedDictionary(Of Guid, Integer)) As SortedSet(Of Integer)
        Dim answer As New SortedSet(Of Integer)
        For Each Gi As Guid In etabsGuids
            If dict.ContainsKey(Gi) Then
                answer.Add(dict(Gi))
            End If
        Next Gi

        Return answer
    End Function
    ''' <summary>
    ''' Keeps order and repeated ids, and drops only the unmapped Guids.
    ''' </summary>
    Private Function ConvertETABSGuidsListToIds(etabsGuids As List(Of Guid), dict As SortedDictionary(Of Guid, Integer)) As List(Of Integer)
        Dim answer As New List(Of Integer)
        For Each Gi As Guid In etabsGuids
            If dict.ContainsKey(Gi) Then
                answer.Add(dict(Gi))
            End If
        Next Gi

        Return answer
    End Function
    ''' <summary>
    ''' Re-keys by integer id; value lists are shared, and on an id collision the last Guid in sort
    ''' order wins.
    ''' </summary>
    Private Function ConvertETABSGuidsToListOfIdsDict(etabsGuids As SortedDictionary(Of Guid, List(Of Guid)), dict As SortedDictionary(Of Guid, Integer)) As SortedDictionary(Of Integer, List(Of Guid))
        Dim answer As New SortedDictionary(Of Integer, List(Of Guid))
        For Each pair As KeyValuePair(Of Guid, List(Of Guid)) In etabsGuids
            If dict.ContainsKey(pair.Key) Then
                answer(dict(pair.Key)) = pair.Value
            End If
        Next pair

        Return answer
    End Function
    ''' <summary>
    ''' String-list variant of ConvertETABSGuidsToListOfIdsDict, with the same sharing and collision
    ''' rules.
    ''' </summary>
    Private Function ConvertETABSGuidStringsToListOfIdsDict(etabsGuids As SortedDictionary(Of Guid, List(Of String)), dict As SortedDictionary(Of Guid, Integer)) As SortedDictionary(Of Integer, List(Of String))
        Dim answer As New SortedDictionary(Of Integer, List(Of String))
        For Each pair As KeyValuePair(Of Guid, List(Of String)) In etabsGuids
            If dict.ContainsKey(pair.Key) Then
                answer(dict(pair.Key)) = pair.Value
            End If
        Next pair

        Return answer
    End Function
    ''' <summary>
    ''' Adds into a set the caller supplies instead of returning a new one, so several Guid sets can
    ''' be gathered into one result.
    ''' </summary>
    Private Sub ConvertMoreETABSGuidsToUniqueIds(etabsGuids As SortedSet(Of Guid), dict As SortedDictionary(Of Guid, String), answer As SortedSet(Of String))
        For Each Gi As Guid In etabsGuids
            If dict.ContainsKey(Gi) Then
                answer.Add(dict(Gi))
            End If
        Next Gi

    End Sub
#End Region
#Region "Types"
    Partial Structure rvtLines
        Dim GUIDS As StrGUIDS           '*** links wall
        Dim ID As Integer               '*** links wall
        ''' <summary>
        ''' From version 5 on, IR(0) packs two values: the last two decimal digits give the line
        ''' type and the hundreds give the arc number. For example IR(0)=307 gives type 7 and ArcNo
        ''' 3. When an arc number is present, the type is recomputed from the node coordinates
        ''' instead.
        ''' </summary>
        ReadOnly Property LineType As Integer
            Get
                If EXRFileVersionNumber >= 5 Then
                    Dim lineTypeNo As Integer = IR(0) Mod 100
                    If ArcNo > 0 Then
                        lineTypeNo = CheckLineType(x1, y1, z1, x2, NodeY2, z2)
                    End If
                    ' A type-1 "Round Bar" section (case ignored) or any "Plate" section
                    ' (case-sensitive match) is forced to type 3.
                    If (lineTypeNo = 1 And String.Compare(Section.Type, "Round Bar", True) = 0) Or String.Compare(Section.Type, "Plate") = 0 Then
                        lineTypeNo = 3
                    End If
                    LineType = lineTypeNo
                Else
                    ' Files before version 5 carry no packed type, so the type always comes from
                    ' the geometry.
                    LineType = CheckLineType(x1, y1, z1, x2, NodeY2, z2)
                End If
            End Get
        End Property
        Dim Name As String
        ''' <summary>
        ''' Coordinates of the two end nodes; the second node's y value is held in NodeY2.
        ''' </summary>
        Dim x1, x2, y1, NodeY2, z1, z2 As Double
        ''' <summary>
        ''' Integer division strips the line-type digits, so IR(0) values below 100 give 0 and 307
        ''' gives 3.
        ''' </summary>
        ReadOnly Property ArcNo As Integer
            Get
                If EXRFileVersionNumber >= 5 Then
                    ArcNo = IR(0) \ 100     '*** Line revision number added to Version 4.1.0
                Else
                    ArcNo = 0
                End If
            End Get
        End Property
        ''' <summary>
        ''' Projects the first node onto plan by dropping its elevation.
        ''' </summary>
        ReadOnly Property NodePoint1_2D As XYZ
            Get
                Return New XYZ(x1, y1, 0)
            End Get
        End Property
        ReadOnly Property NodePoint1 As XYZ
            Get
                Return New XYZ(x1, y1, z1)
            End Get
        End Property
        ReadOnly Property NodePoint2 As XYZ
            Get
                Return New XYZ(x2, NodeY2, z2)
            End Get
        End Property
        ''' <summary>
        ''' End point after the rigid link: the node plus the link's end-minus-start vector.
        ''' </summary>
        ReadOnly Property OffsetPoint1 As XYZ
            Get
                Return NodePoint1.Add(RigidLinkI.Offset)
            End Get
        End Property
        ReadOnly Property OffsetPoint2 As XYZ
            Get
                Return NodePoint2.Add(RigidLinkJ.Offset)
            End Get
        End Property
        ''' <summary>
        ''' Applies only the horizontal part of the rigid-link offset, so the point keeps the node's
        ''' elevation.
        ''' </summary>
        ReadOnly Property PlanOffsetPoint1 As XYZ
            Get
                Dim offset As XYZ = RigidLinkI.Offset
                Return NodePoint1.Add(New XYZ(offset.X, offset.Y, 0))
            End Get
        End Property
        ReadOnly Property PlanOffsetPoint2 As XYZ
            Get
                Dim offset As XYZ = RigidLinkJ.Offset
                Return NodePoint2.Add(New XYZ(offset.X, offset.Y, 0))
            End Get
        End Property
        Dim OrientationAngle As Double
        Dim IR() As Integer     '*** six end releases I or J node  (0 = no release, 1 = released) Release code IR(0) = Arc # if VERSION 4.1.0 and higher
        Dim NumberAutoSections As Integer
        Dim AutoSectionNames() As String

        Dim Section As rvtSection    '*** defines the cross section based on the built in 'RevitSteel' database before the workaround filter is applied
        ''' <summary>
        ''' Builds six 0/1 release flags for the start node. Version 4 files read IR(0) to IR(5);
        ''' later versions read IR(1) to IR(6) because IR(0) holds the type and arc number. Codes 1
        ''' and 3 release the start, and 2 or any other value does not.
        ''' </summary>
        ReadOnly Property StartReleases As List(Of Integer)
            Get
                Dim answer As New List(Of Integer)(6)

                For i As Integer = 1 To 6
                    Dim index As Integer
                    If EXRFileVersionNumber = 4 Then
                        index = i - 1
                    Else
                        index = i
                    End If
                    Select Case IR(index)
                        Case 1
                            answer.Add(1)
                        Case 2
                            answer.Add(0)
                        Case 3
                            answer.Add(1)
                        Case Else
                            answer.Add(0)
                    End Select
                Next i

                Return answer
            End Get
        End Property
        ''' <summary>
        ''' Mirror of StartReleases for the end node: codes 2 and 3 release it, and 1 or any other
        ''' value does not. For example, IR(i)=3 releases that degree of freedom at both ends.
        ''' </summary>
        ReadOnly Property EndReleases As List(Of Integer)
            Get
                Dim answer As New List(Of Integer)(6)

                For i As Integer = 1 To 6
                    Dim index As Integer
                    If EXRFileVersionNumber = 4 Then
                        index = i - 1
                    Else
                        index = i
                    End If
                    Select Case IR(index)
                        Case 1
                            answer.Add(0)
                        Case 2
                            answer.Add(1)
                        Case 3
                            answer.Add(1)
                        Case Else
                            answer.Add(0)
                    End Select
                Next i

                Return answer
            End Get
        End Property
        Dim RigidLinkI As rvtRigidLink ' rigid link at end i (not used with version 4.1.0)
        Dim RigidLinkJ As rvtRigidLink ' rigid link at end j (not used with version 4.1.0)
        Dim CamberSize As Double   'no longer used
        Dim NumberOfstuds As Double 'no longer used

        ''' <summary>
        ''' Unit vector from the first node to the second. A zero-length member falls back to global
        ''' X so that the local frame and its transforms stay defined.
        ''' </summary>
        Private ReadOnly Property GetAxis1 As XYZ
            Get
                GetAxis1 = NodePoint2 - NodePoint1

                If GetAxis1.IsZeroLength Then
                    GetAxis1 = XYZ.BasisX
                Else
                    GetAxis1 = GetAxis1.Normalize
                End If
            End Get
        End Property
        ''' <summary>
        ''' Second local axis. For line type 1 it is horizontal at OrientationAngle minus 90 degrees
        ''' in plan, so an angle of 0 gives (0,-1,0).
        ''' </summary>
        Private ReadOnly Property GetAxis2 As XYZ

            Get
                If LineType = 1 Then
                    Dim theta As Double = OrientationAngle - Math.PI / 2
                    GetAxis2 = New XYZ(Math.Cos(theta), Math.Sin(theta), 0.0)
                Else
                    Dim vx As XYZ = GetAxis1
                    If vx.IsZeroLength Then
                        GetAxis2 = XYZ.BasisY
                    Else
                        ' For other types, vy = axis1 × Z, and w = vy × axis1 is perpendicular to
                        ' the member in the vertical plane through it. The result turns from w
                        ' toward vy by OrientationAngle, so a member along X with angle 0 gets w =
                        ' (0,0,1) as its second axis.
                        Dim vy As XYZ = (vx.CrossProduct(XYZ.BasisZ))
                        vy = vy.Normalize()

                        Dim w As XYZ = vy.CrossProduct(vx)
                        GetAxis2 = Math.Cos(OrientationAngle) * w + Math.Sin(OrientationAngle) * vy
                    End If
                End If

            End Get
        End Property
        ''' <summary>
        ''' Node-to-node length; rigid-link offsets are not included.
        ''' </summary>
        Private ReadOnly Property GetLength As Double
            Get
                Return NodePoint2.DistanceTo(NodePoint1)
            End Get
        End Property
        ''' <summary>
        ''' Frame placed at the first node with the two derived axes; GetGlobalToLocalTransform is
        ''' its inverse, so both always describe the same frame.
        ''' </summary>
        Private ReadOnly Property GetLocalToGlobalTransform As Transform
            Get
                Return MakeMatrix3D(NodePoint1, GetAxis1, GetAxis2)
            End Get
        End Property
        Private ReadOnly Property GetGlobalToLocalTransform As Transform
            Get
                Return GetLocalToGlobalTransform.Inverse
            End Get
        End Property
        ''' <summary>
        ''' Takes the cardinal point from parameter 1 of the first auto section, only when that
        ''' section has at least 3 parameters and the parameter name matches exactly; otherwise it
        ''' uses 5. AutoSections must contain at least one element.
        ''' </summary>
        Private ReadOnly Property GetCardinalPoint As Integer
            Get
                If AutoSections(0).NumberParameters >= 3 AndAlso AutoSections(0).Parameters(1).Name = "Cardinal Point" Then
                    Return AutoSections(0).Parameters(1).LValue
                End If

                Return 5 'Default to non-Analytical ( but real-world)
            End Get
        End Property
        ''' <summary>
        ''' A depth of 0 from the selected Revit section is treated as unavailable, and the depth is
        ''' then looked up from this line's own section parameters.
        ''' </summary>
        Private ReadOnly Property GetDepth()
            Get
                Dim d As Double = GetSelectedRevitSectionDepth()
                If d <> 0 Then
                    Return d
                End If
                Return Section.GetDepth
            End Get
        End Property
        Dim MatNo As Integer
        Dim AutoSections() As rvtSection
        Dim MaximumShearI, MaximumShearJ As Double 'not actively used but kept for informational purposes
    End Structure
    ''' <summary>
    ''' Two end points of a rigid link; Offset is end minus start and is added to a line's node to
    ''' give its offset point.
    ''' </summary>
    Structure rvtRigidLink
        Dim x1 As Double
        Dim x2 As Double
        Dim y1 As Double
        Dim y2 As Double
        Dim z1 As Double
        Dim z2 As Double
        Dim alive As Boolean
        ReadOnly Property Offset As XYZ
            Get
                Return New XYZ(x2 - x1, y2 - y1, z2 - z1)
            End Get
        End Property

    End Structure
    ''' <summary>
    ''' Arc stored as centre, start, end and normal. Its local frame has X pointing from the centre
    ''' to the start and Y = normal × X, and all of its angles are measured from the start in that
    ''' frame.
    ''' </summary>
    Structure rvtArcs
        Dim ID As Integer
        Dim Name As String
        Dim radius As Double
        ReadOnly Property StartPoint As XYZ
            Get
                Return New XYZ(startPtX, startPtY, startPtZ)
            End Get
        End Property
        ReadOnly Property EndPoint As XYZ
            Get
                Return New XYZ(endPtX, endPtY, endPtZ)
            End Get
        End Property
        ReadOnly Property CenterPoint As XYZ
            Get
                Return New XYZ(centerX, centerY, centerZ)
            End Get
        End Property
        ''' <summary>
        ''' Point halfway along the arc. For example, with centre at the origin, start (10,0,0), end
        ''' (0,10,0) and normal +Z, the included angle is π/2 and this returns about (7.07,7.07,0).
        ''' </summary>
        ReadOnly Property IntermediatePoint As XYZ
            Get
                Dim thetaM = IncludedAngle * 0.5
                Return CenterPoint + radius * (Math.Cos(thetaM) * XVector + Math.Sin(thetaM) * YVector)
            End Get
        End Property
        Dim centerX As Double
        Dim centerY As Double
        Dim centerZ As Double
        Dim startPtX As Double
        Dim startPtY As Double
        Dim startPtZ As Double
        Dim endPtX As Double
        Dim endPtY As Double
        Dim endPtZ As Double
        Dim WallIDNo As Integer
        Dim ClockWise As Boolean
        Dim normalX As Double
        Dim normalY As Double
        Dim normalZ As Double
        ''' <summary>
        ''' Flipping the normal for clockwise arcs reverses YVector, and with it the direction in
        ''' which angles, and so the midpoint, are measured.
        ''' </summary>
        ReadOnly Property NormalVector() As XYZ
            Get
                NormalVector = New XYZ(normalX, normalY, normalZ)
                If ClockWise Then NormalVector = NormalVector.Multiply(-1.0)
                NormalVector = NormalVector.Normalize()
            End Get
        End Property
        ''' <summary>
        ''' Unit vector from the centre to the start point; angle zero lies along it.
        ''' </summary>
        Private ReadOnly Property XVector As XYZ
            Get
                Return (StartPoint() - CenterPoint()).Normalize
            End Get
        End Property
        ''' <summary>
        ''' In-plane perpendicular to XVector; it is unit length only when the stored normal is
        ''' perpendicular to the start radius.
        ''' </summary>
        Private ReadOnly Property YVector As XYZ
            Get
                Return NormalVector.CrossProduct(XVector)
            End Get
        End Property
        ''' <summary>
        ''' Returns the radius multiplied by the supplied factor, for example 10 × 0.3048 = 3.048.
        ''' </summary>
        Friend Function GetRadius(lengthFactor As Double) As Double
            Return radius * lengthFactor
        End Function
        ''' <summary>
        ''' Angle of the end point from the start, between -π and π, computed with Atan2 on its
        ''' components along the arc's X and Y.
        ''' </summary>
        Private ReadOnly Property EndAngle As Double
            Get
                Dim vector As XYZ = EndPoint() - CenterPoint()
                Dim xComp As Double = XVector.DotProduct(vector)
                Dim yComp As Double = YVector.DotProduct(vector)
                Return Math.Atan2(yComp, xComp)
            End Get
        End Property
        ''' <summary>
        ''' Shifts negative end angles up by 2π, so the result lies in [0, 2π): -π/2 becomes 3π/2.
        ''' An arc whose end coincides with its start gives 0.
        ''' </summary>
        Private ReadOnly Property IncludedAngle As Double
            Get
                IncludedAngle = EndAngle
                If 0.0 > IncludedAngle Then IncludedAngle += 2.0 * Math.PI
            End Get

        End Property
    End Structure
    ''' <summary>
    ''' Parameters are used from index 1 up to NumberParameters, and index 0 is not read here.
    ''' </summary>
    Structure rvtSection
        Dim Name As String
        Dim Type As String
        Dim ID As Integer
        Dim NumberParameters As Integer
        Dim Parameters() As rvtParameter
        Dim MatNo As Integer
        Dim NumberLayers As Integer
        Dim LayerThickness() As Double 'inches (used for compound wall types only)
        Dim LayerMaterialID() As Integer '(used for compound wall types only)
        ''' <summary>
        ''' False when there are no parameters or no type name. For the four named L-shape types
        ''' with exactly 3 parameters, the result depends on Parameters(3) having a name; every
        ''' other case returns True.
        ''' </summary>
        Friend ReadOnly Property isParametric() As Boolean
            Get
                If NumberParameters = 0 OrElse String.IsNullOrEmpty(Type) Then Return False
                If NumberParameters = 3 AndAlso (String.Compare(Type, "M_PRECAST-L SHAPED BEAM", True) = 0 Or String.Compare(Type, "PRECAST-L SHAPED BEAM", True) = 0 Or String.Compare(Type, "L-Angle-Column", True) = 0 Or String.Compare(Type, "L-Angle", True) = 0) Then
                    Return Not String.IsNullOrEmpty(Parameters(3).Name)
                End If
                Return True
        End Get
        End Property
        ''' <summary>
        ''' Compares the type with upper-case names exactly and case-sensitively, so "Round Bar"
        ''' does not count as circular here.
        ''' </summary>
        Private ReadOnly Property isCircular As Boolean
            Get
                Return Type = "ROUND BAR" OrElse Type = "CONCRETE-ROUND-COLUMN" OrElse Type = "PIPE-COLUMN" OrElse Type = "HSS-ROUND STRUCTURAL TUBING"
            End Get
        End Property

        ''' <summary>
        ''' Width lookup in priority order B, BF, WIDTH, OD, and then D for circular types; it
        ''' returns 0 when none is present. Keys match regardless of case, so "bf" is found as BF.
        ''' </summary>
        Friend ReadOnly Property GetWidth() As Double
            Get
                Dim dimension As Double
                Dim dims As SortedDictionary(Of String, Double) = GetParametricDimensions
                If dims.ContainsKey("B") Then
                    dimension = dims("B")
                ElseIf dims.ContainsKey("BF") Then
                    dimension = dims("BF")
                ElseIf dims.ContainsKey("WIDTH") Then
                    dimension = dims("WIDTH")
                ElseIf dims.ContainsKey("OD") Then
                    dimension = dims("OD")
                ElseIf isCircular AndAlso dims.ContainsKey("D") Then
                    dimension = dims("D")
                Else
                    dimension = 0.0
                End If

                Return dimension
            End Get
        End Property
        ''' <summary>
        ''' Depth lookup in priority order D, H, DEPTH, OD, and then B for circular types, falling
        ''' back to 0. A circular section with only B therefore reports the same width and depth.
        ''' </summary>
        Friend ReadOnly Property GetDepth() As Double
            Get
                Dim dimension As Double
                Dim dims As SortedDictionary(Of String, Double) = GetParametricDimensions
                If dims.ContainsKey("D") Then
                    dimension = dims("D")
                ElseIf dims.ContainsKey("H") Then
                    dimension = dims("H")
                ElseIf dims.ContainsKey("DEPTH") Then
                    dimension = dims("DEPTH")
                ElseIf dims.ContainsKey("OD") Then
                    dimension = dims("OD")
                ElseIf isCircular AndAlso dims.ContainsKey("B") Then
                    dimension = dims("B")
                Else
                    dimension = 0.0
                End If

                Return dimension
            End Get
        End Property
        ''' <summary>
        ''' Default property: uses parameter 1's string value when asked and it is non-empty,
        ''' otherwise the section name, and "Unnamed" when both are empty.
        ''' </summary>
        Default Friend ReadOnly Property FloorOrWallSectionName(getFromFirstParameter As Boolean) As String
            Get
                Dim sectionName As String = "Unnamed"
                If getFromFirstParameter AndAlso NumberParameters >= 1 AndAlso Not String.IsNullOrEmpty(Parameters(1).SValue) Then
                    sectionName = Parameters(1).SValue
                ElseIf Not String.IsNullOrEmpty(Me.Name) Then
                    sectionName = Me.Name
                End If

                Return sectionName
            End Get
        End Property
        ''' <summary>
        ''' Builds a new case-insensitive map from parameter name to numeric value on every access;
        ''' unnamed parameters are skipped, and when names repeat regardless of case the later
        ''' parameter wins.
        ''' </summary>
        Friend ReadOnly Property GetParametricDimensions As SortedDictionary(Of String, Double)
            Get
                Dim answer As New SortedDictionary(Of String, Double)(StringComparer.OrdinalIgnoreCase)
                For i As Integer = 1 To NumberParameters
                    If Not String.IsNullOrEmpty(Parameters(i).Name) Then
                        answer(Parameters(i).Name) = Parameters(i).DValue
                    End If
                Next i
                Return answer
            End Get
        End Property

    End Structure

#End Region

End Module
