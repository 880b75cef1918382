Imports Autodesk.Revit.DB
Imports REX.ContentGenerator.Families

Partial Module modExport

    ''' <summary>
    ''' Returns the list of parameter names of a known Revit section family,
    ''' an empty list for a known family without parameters, or Nothing if the family is not known
    ''' </summary>
    ''' <param name="sectiontype"></param>
    Private Function IsKnownRevitSectionFamily(ByVal sectiontype As String) As List(Of String)
        ' Callers get the module's own lists, not copies, so a change made through one result
        ' shows for every family mapped to that list.
        Select Case sectiontype
            Case "C-CHANNEL-COLUMN", "DOUBLE C-CHANNEL-COLUMN", "HP-BEARING PILE-COLUMN", "HSS-HOLLOW STRUCTURAL SECTION-COLUMN", "HSS-ROUND HOLLOW STRUCTURAL SECTION-COLUMN", "L-ANGLE-COLUMN", "M-MISCELLANEOUS WIDE FLANGE-COLUMN", "PIPE-COLUMN", "WRF-WELDED REDUCED FLANGE-COLUMN", "WWF-WELDED WIDE FLANGE-COLUMN", "W-WIDE FLANGE-COLUMN"
                ' A new list on each call, so this result is never shared.
                Return New List(Of String)
            Case "CONCRETE-RECTANGULAR-COLUMN"
                Return RectangularSectionParameters
            Case "CONCRETE-ROUND-COLUMN", "CONCRETE-SQUARE-COLUMN", "PRECAST-SQUARE COLUMN"
                Return SquareOrRoundSectionParameters
            Case "PRECAST-RECTANGULAR COLUMN", "PRECAST-RECTANGULAR COLUMN WITH BEARING", "PRECAST-RECTANGULAR COLUMN WITH CONE-SHAPED FORK BEARING", "PRECAST-RECTANGULAR COLUMN WITH CORBELS", "PRECAST-RECTANGULAR COLUMN WITH MULTI LAYER CORBELS", "PRECAST-RECTANGULAR COLUMN WITH RECTANGULAR FORK BEARING"
                Return PrecastRectangularSectionParameters
            Case "ROUND BAR"
                Return RoundBarSectionParameters
            Case "PLATE"
                Return PlateSectionParameters
            Case "CONCRETE-RECTANGULAR BEAM", "PAN JOIST"
                Return RectangularSectionParameters
            Case "PRECAST-RECTANGULAR BEAM"
                Return PrecastRectangularSectionParameters
            Case "PRECAST-RECTANGULAR BEAM WITH CUT END"
                Return PrecastRectangularCutEndSectionParameters
            Case "PRECAST-SINGLE TEE"
                Return PrecastSingleTeeParameters
            Case "PRECAST-INVERTED TEE", "PRECAST-L SHAPED BEAM"
                Return PrecastLShapedTeeOrInvertedTeeParameters
            Case "PRECAST-DOUBLE TEE"
                Return PrecastDoubleTeeParameters
            Case "PRECAST-CONCRETE DOUBLE TEES"
                Return PrecastDoubleTeesParameters
            Case "PRECAST-SOLID FLAT SLAB"
                Return PrecastSlabParameters
            Case "DIMENSION LUMBER-COLUMN", "GLULAM-SOUTHERN PINE-COLUMN", "GLULAM-WESTERN SPECIES-COLUMN", "PSL-PARALLEL STRAND LUMBER-COLUMN", "TIMBER-COLUMN"
                Return PlateSectionParameters
            Case "DIMENSION LUMBER", "GLULAM-SOUTHERN PINE", "GLULAM-WESTERN SPECIES", "LVL-LAMINATED VENEER LUMBER", "TIMBER", "PLYWOOD WEB JOIST"
                Return RectangularWoodSectionParameters
            Case "OPEN WEB JOIST", "TJL WOOD OPEN WEB JOIST", "TJS WOOD OPEN WEB JOIST"
                Return WoodOpenJoistSectionParameters
            Case "BG JOIST GIRDER", "CASTELLATED BEAM", "C-CHANNEL", "CELLULAR BEAM", "DOUBLE C-CHANNEL", "G JOIST GIRDER", "HSS-HOLLOW STRUCTURAL SECTION", "HSS-ROUND STRUCTURAL TUBING", "K-SERIES BAR JOIST-ANGLE WEB", "K-SERIES BAR JOIST-ROD WEB", "L-ANGLE", "LH-SERIES BAR JOIST", "LL-DOUBLE ANGLE", "MC-MISCELLANEOUS CHANNEL", "M-MISCELLANEOUS WIDE FLANGE", "S-AMERICAN STANDARD", "MT-STRUCTURAL TEE", "ST-STRUCTURAL TEE", "VG JOIST GIRDER", "WT-STRUCTURAL TEE", "W-WIDE FLANGE"
                Return New List(Of String)
            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' Is the section shape one that can be exported
    ''' </summary>
    ''' <param name="rexsectionType"></param>
    Private Function IsExportableREXSectionShape(ByVal rexsectionType As ESectionType) As Boolean
        ' Static, so the set is built on the first call only and reused by every later call.
        Static SectionTypeSet As New SortedSet(Of ESectionType) From {CType(13, ESectionType), CType(20, ESectionType), CType(4, ESectionType), CType(7, ESectionType), CType(8, ESectionType), CType(10, ESectionType), CType(18, ESectionType), CType(2, ESectionType), CType(1, ESectionType), CType(12, ESectionType), CType(3, ESectionType)}
        Return SectionTypeSet.Contains(rexsectionType)
    End Function

    ''' <summary>
    ''' use the family name of the input symbol as the section type rather than the symbol name
    ''' add the family type name on the export line
    ''' add the auto section types to the export lines
    ''' </summary>
    ''' <param name="famSymbol"></param>
    ''' <param name="rLine"></param>
    Private Sub ExportKnownFamilyTypesAsSectionAndAutoSections(ByVal famSymbol As Autodesk.Revit.DB.FamilySymbol, ByRef rLine As modVer3.rvtLines)
        Dim pdoc As Autodesk.Revit.DB.Document = pApplication.ActiveUIDocument.Document
        Dim fam As Autodesk.Revit.DB.Family = famSymbol.Family
        If pdoc Is Nothing Or fam Is Nothing Then Exit Sub
        ' ---------------------------------------------------------------------------------------------------------------
        '   all export lines have section and auto section names
        '   all have the auto section names
        '   a named auto section name equal to the family symbol name has the section parameters
        '   extract all the information about the family symbol of each member type
        '   - we only care about the values of the parameters of the symbol related to parameters of the family
        ' ---------------------------------------------------------------------------------------------------------------
        Dim ids As ICollection(Of ElementId) = fam.GetFamilySymbolIds()
        Dim NumberAutoSections As Integer = ids.Count
        ' ReDim takes the upper bound, so N symbols give N + 1 slots: slot 0 holds the family name
        ' and slots 1 to N the symbols. For example, 3 symbols give indices 0 to 3 and
        ' NumberAutoSections = 3, which is also the last index.
        ReDim rLine.AutoSectionNames(NumberAutoSections)
        ReDim rLine.AutoSections(NumberAutoSections)
        rLine.NumberAutoSections = NumberAutoSections

        ' the first section type will be the same as the family name
        rLine.AutoSectionNames(0) = RevitDBUtils.ImperialFamilyOrParameterName(fam.Name)

        ' The case labels in IsKnownRevitSectionFamily are all upper case, so the lookup uses the
        ' upper-cased name, while slot 0 keeps the name as the family has it.
        Dim sectiontype As String = RevitDBUtils.ImperialFamilyOrParameterName(UCASEX(fam.Name))
        ' Nothing means an unknown family and no parameters are read. An empty list means a known
        ' family with no dimension parameters.
        Dim parameternames As List(Of String) = IsKnownRevitSectionFamily(sectiontype)
        ' j only advances for ids that resolve to a FamilySymbol, so if any id does not resolve,
        ' the trailing slots keep their default values while NumberAutoSections still counts them.
        Dim j As Integer = 1
        For Each id As ElementId In ids
            Dim iSymbol As FamilySymbol = TryCast(pdoc.GetElement(id), FamilySymbol)
            If Not (iSymbol Is Nothing) Then
                rLine.AutoSectionNames(j) = Trim(iSymbol.Name)
                rLine.AutoSections(j).Name = Trim(iSymbol.Name)
                rLine.AutoSections(j).Type = sectiontype
                rLine.AutoSections(j).ID = iSymbol.Id.IntegerValue  ' it is unique
                If Not (parameternames Is Nothing) Then
                    ExportOneSectionParameters(rLine.AutoSections(j), parameternames, iSymbol)  ' add the parameters
                End If
                ' If no symbol name matches, rLine.Section keeps whatever it held before this
                ' call.
                If Trim(iSymbol.Name) = famSymbol.Name Then   ' the symbol linked to the line
                    rLine.Section = rLine.AutoSections(j)
                End If
                j += 1
            End If
        Next
    End Sub

    ''' <summary>
    ''' If the family type is not recognized as a section then we can only handle it if it is a member type
    ''' If it is a member type then it may be possible to find out something about its structure from the parameters
    ''' </summary>
    ''' <param name="famSymbol"></param>
    ''' <param name="rLine"></param>
    Private Sub ExportUnKnownFamilyTypeAsSection(ByVal famSymbol As Autodesk.Revit.DB.FamilySymbol, ByRef rLine As modVer3.rvtLines)

        ' treat it as a section
        ' there is only one auto section
        ' all export lines have section and auto section names
        ' all have the auto section names
        ' a named auto section name equal to the family symbol name has the section parameters
        ReDim rLine.AutoSectionNames(0)
        ' An upper bound of 0 gives exactly one slot, for the family name. This matches
        ' NumberAutoSections = 0 in loops that run from 0 to NumberAutoSections.
        ReDim rLine.AutoSections(0)
        rLine.NumberAutoSections = 0

        rLine.AutoSectionNames(0) = RevitDBUtils.ImperialFamilyOrParameterName(famSymbol.FamilyName)
        ' Only Name and ID are set. Type and the parameters of Section are left as they were.
        rLine.Section.Name = Trim(famSymbol.Name)
        rLine.Section.ID = famSymbol.Id.IntegerValue
    End Sub

    ''' <summary>
    ''' All the group of lines see the same auto sections and parameters
    ''' </summary>
    ''' <param name="rlineSource"></param>
    ''' <param name="rlineTarget"></param>
    Private Sub DuplicateSectionAndAutoSections(ByVal rlineSource As modVer3.rvtLines, ByRef rlineTarget As modVer3.rvtLines)
        Dim NumberAutoSections As Integer = rlineSource.NumberAutoSections
        rlineTarget.NumberAutoSections = rlineSource.NumberAutoSections
        ' ReDim gives the target new arrays, so later resizing one line does not resize the other.
        ReDim rlineTarget.AutoSectionNames(NumberAutoSections)
        ReDim rlineTarget.AutoSections(NumberAutoSections)
        ' Inclusive of NumberAutoSections to match the ReDim upper bound. This needs the source
        ' arrays to have at least NumberAutoSections + 1 slots.
        For j As Integer = 0 To NumberAutoSections
            rlineTarget.AutoSectionNames(j) = rlineSource.AutoSectionNames(j)
            rlineTarget.AutoSections(j) = rlineSource.AutoSections(j)
        Next
        rlineTarget.Section = rlineSource.Section
    End Sub

End Module
