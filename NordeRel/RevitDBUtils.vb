' Gathers the Revit helpers the add-in shares: version and build checks, translation between
' localized and English family and parameter names, element, family and type queries on the active
' document, scans of the Revit library folders for family files, creation and binding of shared
' parameters, parameter read and write helpers that report whether a value changed, and an
' extensible-storage schema that ties a GUID to an element's unique id. State is kept in module
' fields and in globals such as pApplication and CurrentRevitLanguage.
' GetCurrentRevitReleaseAndBuild must run before the language-dependent folder scans, the name
' dictionaries must be loaded before names are translated, and ImportSetLibraryPath must run
' before the library scans.
Imports Autodesk.Revit.ApplicationServices
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.ExtensibleStorage
Imports System.IO

Module RevitDBUtils
    ''' <summary>
    ''' Folder roots taken from Revit's library settings by ImportSetLibraryPath; while this is
    ''' Nothing, both library scans clear their result and return at once.
    ''' </summary>
    Private RevitLibraryPaths As List(Of String)
    ''' <summary>
    ''' Full path of the shared parameter file that CreateSharedparameterFile creates if needed and
    ''' points Revit at.
    ''' </summary>
    Friend SharedParametersFileName As String
    ''' <summary>
    ''' Localized-to-English name map; keys match case-insensitively. The built-in resource pairs go
    ''' in first and mapping-file lines are added after them, and since a key already present is
    ''' never replaced, the resource pairs win over the file.
    ''' </summary>
    Private InternationalToEnglishFamilyAndParameterDictionary As New SortedDictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' English-to-localized map built only from the mapping file, used to turn English library
    ''' folder names into localized ones; keys also match case-insensitively.
    ''' </summary>
    Private EnglishToInternationalFamilyAndParameterDictionary As New SortedDictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Set by CreateSharedFileForZENLELIX, which receives this field ByRef; it is True only after
    ''' Revit has accepted and opened the shared parameter file.
    ''' </summary>
    Friend SharedFileDefined As Boolean = False
    ''' <summary>
    ''' Fixed GUIDs given to the shared parameter definitions. A shared parameter is known by its
    ''' GUID, so these values must stay the same or parameters already in projects will no longer
    ''' match the ones created here.
    ''' </summary>
    Private GridLineParameterGuid As String = "f8a71a69-bf15-4534-98d8-8e9225750941"
    Private framingEtabsGuidParameterGuid As String = "ccf2cdbe-2932-4c09-af60-dc835b455e6d"
    Private startMaxReactionParamaterGuid As String = "6c8fb4b0-075c-4662-85d0-7c5cae01232b"
    Private endMaxReactionParamaterGuid As String = "11908a99-8d2e-43a6-9dba-52cc782c954a"
    Private framingSap2000NameParameterGuid As String = "44790c92-c00a-4b39-809d-9d0aafa6baa0"
    Private columnEtabsGuidParameterGuid As String = "6bf0f8d5-27e8-4673-ab12-a798f0a5b24f"
    Private columnSap2000NameParameterGuid As String = "a3d7582a-3F03-461c-9c2e-f982677babf7"
    Private floorEtabsGuidParameterGuid As String = "16b0c55a-9d14-430d-94c8-a9c20f7887a7"
    Private floorSap2000NameParameterGuid As String = "d104fc16-5cbb-4552-b78a-7c42dbfab33e"
    Private floorComputedSlopeParameterGuid As String = "e11a938c-fef6-4f8b-9796-862b3f976cd7"
    Private wallEtabsGuidParameterGuid As String = "cbff3249-0b3c-4efd-ab2c-e9f7599a04c8"
    Private wallSap2000NameParameterGuid As String = "c0554a91-afaa-4c46-ab61-2a7bd825ba73"
    ''' <summary>
    ''' GUIDs of the two extensible-storage schemas. Schema.Lookup finds stored data only by these
    ''' exact values.
    ''' </summary>
    Private CydeRen2013GuidSchemaGuidString As String = "d4be718e-e5b6-42e4-b5a4-4f78d98d49d6"
    Private CydeRen2018GuidSchemaGuidString As String = "5bdb296c-6bd2-4555-8cea-b8e486699b69"
    ''' <summary>
    ''' Accepts any release string that contains "2019". Because it goes through
    ''' GetCurrentRevitReleaseAndBuild, it also fills the release, build and language globals as a
    ''' side effect.
    ''' </summary>
    Friend Function CheckMatchingRevitVersion(commandData As ExternalCommandData) As Boolean
        GetCurrentRevitReleaseAndBuild(commandData)

        If CurrentRevitRelease.Contains("2019") Then
            Return True
        Else
            MsgBox("CydeRen Version 2019.0 requires Revit 2019", MsgBoxStyle.OkOnly Or MsgBoxStyle.Exclamation)
            Return False
        End If
    End Function
    ''' <summary>
    ''' Copies the running Revit's version number, build and UI language into globals.
    ''' CheckMatchingRevitVersion, the log writer and both library scans read these values later.
    ''' </summary>
    Friend Sub GetCurrentRevitReleaseAndBuild(commandData As ExternalCommandData)
        CurrentRevitRelease = commandData.Application.Application.VersionNumber
        CurrentRevitBuild = commandData.Application.Application.VersionBuild
        CurrentRevitLanguage = commandData.Application.Application.Language
    End Sub


    ''' <summary>
    ''' Returns whether the caller should go on. It gives True when the mapping file is missing or
    ''' loads, and otherwise gives the user's OK/Cancel answer. The built-in pairs are always loaded
    ''' first, even when the file is later rejected.
    ''' </summary>
    Friend Function InitializeInternationalToEnglishFamilyAndParameterDictionary() As Boolean
        Dim GotVersion As Boolean = Nothing
        Dim VersionNum As Double
        InitializeIChineseToEnglishFamilyAndParameterDictionary()

        '**********************************************************
        '* This code reads a file of pairs of parameter names.    *
        '* The first is the name as square and rectangular col-   *
        '* umns are defined internationally (using the inter-     *
        '* national HSS database). The second is the name as      *
        '* pull_sect.exe prints it. This code attempts to read    *
        '* that file and fill up a global dictionary that maps    *
        '* the country name to the english name.                  *
        '**********************************************************
        ExecutableFilePath = My.Application.Info.DirectoryPath
        Dim FrameMappingFilename As String = "CydeRen Family Name Mapping.txt"
        Dim FrameMappingFullFilename As String = Path.Combine(ExecutableFilePath, FrameMappingFilename)
        ' With no mapping file present, only the built-in resource pairs are in use, and this is
        ' not an error.
        If Not (File.Exists(FrameMappingFullFilename)) Then Return True
        Try
            ' Open mapping file
            Using SR As New StreamReader(FrameMappingFullFilename)
            Dim lineText As String = ""
            Dim First As Boolean = False
            ' Skips lines until one holds the header text, so comment lines may come first. The
            ' line that holds the header is kept in lineText so its version can be read next.
            Do While SR.Peek <> -1 And First = False
                lineText = SR.ReadLine
                First = lineText.Contains("CydeRen Family Name Mapping File")
            Loop
            If Not First Then
                Return MsgBox(FrameMappingFullFilename & vbCrLf &
                    " is not a valid family name mapping file. Proceed anyway?",
                    MsgBoxStyle.OkCancel) = MsgBoxResult.Ok
            End If

            ' Reads the version from the text after the marker. For "... Internal version 1.0", s2
            ' is " 1.0", and Double.Parse accepts the leading space, giving 1.0. A header without
            ' the marker leaves GotVersion False, so it is handled as an unknown version.
            If lineText.Contains("Internal version") Then
                Dim n As Integer = lineText.IndexOf("Internal version")
                Dim s2 As String = lineText.Substring(n + "Internal version".Length)
                Try
                    VersionNum = Double.Parse(s2)
                    GotVersion = True
                Catch ex As Exception
                    Return MsgBox(FrameMappingFullFilename & vbCrLf &
                         " is not a recognized internal version. Proceed anyway?",
                         MsgBoxStyle.OkCancel) = MsgBoxResult.Ok
                End Try
            End If

            ' Only internal version 1.0 goes on to load pairs. Any other version, or none, ends
            ' loading here, and the user's answer becomes the result.
            If Not GotVersion Or VersionNum <> 1.0 Then
                Return MsgBox(FrameMappingFullFilename & vbCrLf &
                     " is not a recognized internal version. Proceed anyway?",
                     MsgBoxStyle.OkCancel) = MsgBoxResult.Ok
            End If

            ' Every remaining line is one mapping. Blank lines are skipped, and lines with no "="
            ' come back from SplitFrameMappingLine as not valid and not ignored, so they are
            ' passed over without a message.
            Do While SR.Peek <> -1  ' until we reach the end of the file
                lineText = SR.ReadLine()
                If String.IsNullOrEmpty(lineText) Then
                    Continue Do
                End If
                Dim lineIgnored As Boolean = False
                Dim internationalText As String = ""
                Dim englishText As String = ""
                Dim validLine As Boolean = SplitFrameMappingLine(lineText, internationalText, englishText, lineIgnored)
                If validLine Then
                    ' Duplicate keys keep their first value in each direction, so a later line
                    ' cannot change an earlier mapping.
                    If Not InternationalToEnglishFamilyAndParameterDictionary.ContainsKey(internationalText) Then
                        InternationalToEnglishFamilyAndParameterDictionary(internationalText) = englishText
                    End If
                    If Not EnglishToInternationalFamilyAndParameterDictionary.ContainsKey(englishText) Then
                        EnglishToInternationalFamilyAndParameterDictionary(englishText) = internationalText
                    End If
                Else
                    ' A malformed assignment is shown to the user, but the OK/Cancel answer is not
                    ' used, and reading goes on with the next line.
                    If (lineIgnored) Then
                        MsgBox(lineText & vbCrLf & " is not a correct assignment", MsgBoxStyle.OkCancel)
                    End If
                End If
            Loop
            End Using
        Catch
            ' Any error while reading, including a read failure partway through, ends loading.
            ' Pairs added before the error stay in the dictionaries.
            Return MsgBox("Unable to open " & FrameMappingFullFilename & vbCrLf & "Proceed anyway?",
                     MsgBoxStyle.OkCancel) = MsgBoxResult.Ok
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Parses a line of the form 'localized' ... = 'english'. It returns False and leaves
    ''' lineIgnored False for lines with no "=", which count as comments. It returns False with
    ''' lineIgnored True for lines that have "=" but not a usable pair of quoted names.
    ''' </summary>
    Private Function SplitFrameMappingLine(lineText As String,
                                           ByRef revitName As String,
                                           ByRef exrName As String,
                                           ByRef lineIgnored As Boolean) As Boolean
        If String.IsNullOrEmpty(lineText) OrElse Not lineText.Contains("=") Then
            Return False
        ElseIf Not lineText.Contains("'") Then
            lineIgnored = True
            Return False
        End If

        ' Counts every character, although only the apostrophe count is read afterwards. The
        ' Contains check above means the apostrophe key is always present here.
        Dim counts As New SortedDictionary(Of Char, Integer)
        For i As Integer = 0 To lineText.Length - 1
            If counts.ContainsKey(lineText(i)) Then
                counts(lineText(i)) += 1
            Else
                counts(lineText(i)) = 1
            End If
        Next

        ' Requires exactly four apostrophes, meaning two quoted names. A name that contains an
        ' apostrophe cannot be written in this format.
        If counts.Item("'"c) <> 4 Then
            lineIgnored = True
            Return False
        End If

        'Parse out  'couheght' Below Editor = 'Below Editor'
        Dim delimiters() As Char = {"'"c}
        ' The first name is the text between the first two apostrophes. For the sample line,
        ' revitName is "couheght", and s2 then holds " Below Editor = 'Below Editor'".
        Dim n As Integer = lineText.IndexOf("'"c)
        Dim s2 As String = lineText.Substring(n + 1)
        n = s2.IndexOf("'"c)
        revitName = Trim(s2.Substring(0, n))
        s2 = s2.Substring(n + 1)
        ' The "=" is searched for only after the closing quote of the first name, so an "=" inside
        ' that name does not split the line.
        n = s2.IndexOf("=")
        If n = -1 Then
            lineIgnored = True
            Return False
        End If

        s2 = s2.Substring(n + 1)
        s2 = Trim(s2)
        ' Strips the apostrophes at both ends, then the spaces, so "'Below Editor'" becomes "Below
        ' Editor". If the right side is '' then exrName is empty, and the line is dropped without
        ' setting lineIgnored, so no message is shown.
        exrName = Trim(s2.Trim(delimiters))
        Return Not String.IsNullOrEmpty(s2) AndAlso Not String.IsNullOrEmpty(exrName)
    End Function

    ''' <summary>
    ''' Seeds the localized-to-English map with fixed pairs: each resource string is the key, and
    ''' the value of the same-named identifier is the English name. The indexer overwrites, so if
    ''' two resources hold the same text, the later pair wins. This runs before the mapping file is
    ''' read.
    ''' </summary>
    Private Sub InitializeIChineseToEnglishFamilyAndParameterDictionary()
        InternationalToEnglishFamilyAndParameterDictionary(My.Resources.strCONCRETE_RECTANGULAR_COLUMN) = strCONCRETE_RECTANGULAR_COLUMN
        InternationalToEnglishFamilyAndParameterDictionary(My.Resources.strCONCRETE_ROUND_COLUMN) = strCONCRETE_ROUND_COLUMN
        InternationalToEnglishFamilyAndParameterDictionary(My.Resources.strCONCRETE_SQUARE_COLUMN) = strCONCRETE_SQUARE_COLUMN
        InternationalToEnglishFamilyAndParameterDictionary(My.Resources.strPRECAST_RECTANGULAR_COLUMN) = strPRECAST_RECTANGULAR_COLUMN
        InternationalToEnglishFamilyAndParameterDictionary(My.Resources.strPRECAST_DOUBLE_TEE) = strPRECAST_DOUBLE_TEE
        InternationalToEnglishFamilyAndParameterDictionary(My.Resources.strPRECAST_INVERTED_TEE) = strPRECAST_INVERTED_TEE
        InternationalToEnglishFamilyAndParameterDictionary(My.Resources.strPRECAST_L_SHAPED_BEAM) = strPRECAST_L_SHAPED_BEAM
        InternationalToEnglishFamilyAndParameterDictionary(My.Resources.strPRECAST_RECTANGULAR_BEAM) = strPRECAST_RECTANGULAR_BEAM
        InternationalToEnglishFamilyAndParameterDictionary(My.Resources.strCONCRETE_RECTANGULAR_BEAM) = strCONCRETE_RECTANGULAR_BEAM
        InternationalToEnglishFamilyAndParameterDictionary(My.Resources.strPRECAST_SINGLE_TEE) = strPRECAST_SINGLE_TEE
        InternationalToEnglishFamilyAndParameterDictionary(My.Resources.strPlate) = strPlate
        InternationalToEnglishFamilyAndParameterDictionary(My.Resources.strRoundBar) = strRoundBar
        InternationalToEnglishFamilyAndParameterDictionary(My.Resources.strDEPTH) = strDEPTH
        InternationalToEnglishFamilyAndParameterDictionary(My.Resources.strWIDTH) = strWIDTH
        InternationalToEnglishFamilyAndParameterDictionary(My.Resources.strSeat) = strSeat
        InternationalToEnglishFamilyAndParameterDictionary(My.Resources.strSTEM_WIDTH) = strSTEM_WIDTH
        InternationalToEnglishFamilyAndParameterDictionary(My.Resources.strSLAB_DEPTH) = strSLAB_DEPTH
        InternationalToEnglishFamilyAndParameterDictionary(My.Resources.strTEE_WIDTH) = strTEE_WIDTH
        InternationalToEnglishFamilyAndParameterDictionary(My.Resources.strLENGTH) = strLENGTH
        InternationalToEnglishFamilyAndParameterDictionary(My.Resources.strTHICKNESS) = strTHICKNESS
        InternationalToEnglishFamilyAndParameterDictionary(My.Resources.strAngle) = strAngle
    End Sub
    ''' <summary>
    ''' Translates a localized family or parameter name to English. The full trimmed name is tried
    ''' first, then the name without a leading "M_" (any case), then two fixed renames. An unmapped
    ''' name is returned without its "M_" prefix. For example, "M_Foo" that is not in the map
    ''' returns "Foo", while "M_" alone is too short to strip and comes back unchanged.
    ''' </summary>
    Friend Function ImperialFamilyOrParameterName(ByVal InName As String) As String
        InName = Trim(InName)
        Dim SearchName As String = InName
        If Len(InName) > 2 AndAlso UCase(Left(InName, 2)) = "M_" Then SearchName = Mid(InName, 3, Len(InName) - 2)
        If (InternationalToEnglishFamilyAndParameterDictionary.ContainsKey(InName)) Then
            Return InternationalToEnglishFamilyAndParameterDictionary(InName)
        ElseIf (InternationalToEnglishFamilyAndParameterDictionary.ContainsKey(SearchName)) Then
            Return InternationalToEnglishFamilyAndParameterDictionary(SearchName)
        ElseIf (String.Compare(SearchName, "CHS-CIRCULAR HOLLOW SECTION-COLUMN", True) = 0) Then
            Return "HSS-ROUND HOLLOW STRUCTURAL"
        ElseIf (String.Compare(SearchName, "L-ANGLEL-COLUMN", True) = 0) Then
            Return "L-ANGLE-COLUMN"
        Else
            Return SearchName
        End If
    End Function

    ''' <summary>
    ''' Reverse lookup from English to localized that uses only the file-loaded pairs. An unknown
    ''' name is returned unchanged, so library folder names stay in English when no mapping exists.
    ''' </summary>
    Friend Function InternationalFamilyOrParameterName(ByVal InName As String) As String
        If (EnglishToInternationalFamilyAndParameterDictionary.ContainsKey(InName)) Then
            Return EnglishToInternationalFamilyAndParameterDictionary(InName)
        End If
        Return InName
    End Function

    ''' <summary>
    ''' Writes the add-in's fixed build together with the running Revit's release and build to the
    ''' log, and then returns True in every case. The Current values are empty unless
    ''' GetCurrentRevitReleaseAndBuild has already run.
    ''' </summary>
    Friend Function CheckCurrentRevitVersionAndRevitBuild() As Boolean
        WriteLogFileLine("CydeRen Revit API Build Version = 2019.0")
        WriteLogFileLine("CydeRen Build = " & RevitBuild())
        WriteLogFileLine(" ")
        WriteLogFileLine("Current Revit Version = " & CurrentRevitRelease)
        WriteLogFileLine("Current Revit Build = " & CurrentRevitBuild)

        Return True
    End Function

    ''' <summary>
    ''' Fixed build label for the add-in. The x64 suffix depends on the operating system being
    ''' 64-bit, not on the bitness of the process.
    ''' </summary>
    Friend Function RevitBuild() As String
        If Environment.Is64BitOperatingSystem Then
            Return "20180216_1515(x64)"
        Else
            Return "20180216_1515"
        End If
    End Function

    ''' <summary>
    ''' Restricts the search to the current selection when asked, and otherwise searches the whole
    ''' active document. In both cases only elements of the exact class given are kept.
    ''' </summary>
    Friend Function GetElementsOfClass(targetType As Type, Optional GetSelectedItems As Boolean = False) As ICollection(Of ElementId)
        Dim uidoc As UIDocument = pApplication.ActiveUIDocument
        Dim collector As FilteredElementCollector
        If (GetSelectedItems) Then
            Dim selectedIDs As ICollection(Of ElementId) = uidoc.Selection.GetElementIds()
            collector = New FilteredElementCollector(uidoc.Document, selectedIDs)
        Else
            collector = New FilteredElementCollector(uidoc.Document)
        End If
        collector.OfClass(targetType)
        Return collector.ToElementIds()
    End Function

    ''' <summary>
    ''' The selection branch returns the selected ids exactly as they are, element types included,
    ''' while the other branch returns only non-type elements of the whole document.
    ''' </summary>
    Friend Function GetAllElements(GetSelectedItems As Boolean) As ICollection(Of ElementId)
        Dim uidoc As UIDocument = pApplication.ActiveUIDocument
        If (GetSelectedItems) Then
            Dim selectedIDs As ICollection(Of ElementId) = uidoc.Selection.GetElementIds()
            Return selectedIDs
        Else
            Dim collector As New FilteredElementCollector(uidoc.Document)
            If (collector Is Nothing) Then Return Nothing
            Return collector.WhereElementIsNotElementType.ToElementIds
        End If
    End Function

    ''' <summary>
    ''' Keeps the elements that match both the class and the category, through an AND of the two
    ''' filters, and it always searches the whole active document.
    ''' </summary>
    Friend Function GetElementsOfClassAndCat(targetType As Type, targetCategory As BuiltInCategory) As ICollection(Of ElementId)
        Dim classFilter As New ElementClassFilter(targetType)
        Dim categoryFilter As New ElementCategoryFilter(targetCategory)
        Dim catAndClassFilter As New LogicalAndFilter(classFilter, categoryFilter)

        Dim collector As New FilteredElementCollector(pApplication.ActiveUIDocument.Document)
        If collector Is Nothing Then Return Nothing
        collector.WherePasses(catAndClassFilter)

        Return collector.ToElementIds()
    End Function


    ''' <summary>
    ''' A BuiltInCategory value equals the integer id of its category, so comparing
    ''' FamilyCategory.Id.IntegerValue with the enum finds families of that category. Families
    ''' without a category are skipped.
    ''' </summary>
    Friend Function GetFamiliesOfCat(targetCategory As BuiltInCategory) As List(Of Family)
        Dim theFamilies As New List(Of Family)
        Dim ids As ICollection(Of ElementId) = GetElementsOfClass(GetType(Family))
        Dim pDocument As Document = pApplication.ActiveUIDocument.Document

        For Each id As ElementId In ids
            Dim pFamily As Family = TryCast(pDocument.GetElement(id), Family)
            If pFamily IsNot Nothing AndAlso pFamily.FamilyCategory IsNot Nothing _
                AndAlso pFamily.FamilyCategory.Id.IntegerValue = targetCategory Then
                theFamilies.Add(pFamily)
            End If
        Next
        Return theFamilies
    End Function


    ''' <summary>
    ''' Returns the first family of the category whose name matches, ignoring case, or Nothing if
    ''' none matches. The order is the collector's order, so if names differ only in case, any one
    ''' of them may be returned.
    ''' </summary>
    Friend Function GetNamedFamilyOfCat(targetName As String, targetCategory As BuiltInCategory) As Family
        Dim ids As ICollection(Of ElementId) = GetElementsOfClass(GetType(Family))
        Dim pDocument As Document = pApplication.ActiveUIDocument.Document

        For Each id As ElementId In ids
            Dim pFamily As Family = TryCast(pDocument.GetElement(id), Family)
            If pFamily IsNot Nothing AndAlso pFamily.FamilyCategory IsNot Nothing _
                AndAlso pFamily.FamilyCategory.Id.IntegerValue = targetCategory _
                AndAlso String.Compare(pFamily.Name, targetName, True) = 0 Then
                Return pFamily
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Gathers the names of the family's types into a set that ignores case, so names differing
    ''' only in case collapse into one. It returns Nothing, not an empty set, when no family is
    ''' given.
    ''' </summary>
    Friend Function GetFamilyTypes(inFamily As Family) As SortedSet(Of String)
        Dim pDocument As Document = pApplication.ActiveUIDocument.Document

        If (inFamily Is Nothing Or pDocument Is Nothing) Then Return Nothing

        Dim answer As New SortedSet(Of String)(StringComparer.OrdinalIgnoreCase)

        Dim idSet As ISet(Of ElementId) = inFamily.GetFamilySymbolIds()

        For Each id As ElementId In idSet
            Dim pFamSymbol As FamilySymbol = TryCast(pDocument.GetElement(id), FamilySymbol)
            If pFamSymbol Is Nothing Then
                Continue For
            End If
            answer.Add(pFamSymbol.Name)
        Next

        Return answer
    End Function


    ''' <summary>
    ''' Replaces the stored folder list with the values of Revit's library dictionary; the library
    ''' names are dropped. Both library scans depend on this having run.
    ''' </summary>
    Friend Sub ImportSetLibraryPath(ByVal m_revit As Application)
        RevitLibraryPaths = New List(Of String)
        Dim libDict As Dictionary(Of String, String) = m_revit.GetLibraryPaths
        For Each val As String In libDict.Values
            RevitLibraryPaths.Add(val)
        Next
    End Sub


    ''' <summary>
    ''' Rebuilds ColumnFamilyFilenames from four material subfolders under each library root. For
    ''' Simplified Chinese, the steel, concrete and wood folders come from resources, and precast
    ''' keeps its mapped English-to-localized name.
    ''' </summary>
    Friend Sub GetColumnFamilyNamesInLibrary()
        ColumnFamilyFilenames.Clear()
        If RevitLibraryPaths Is Nothing Then Return

        Dim steelPath As String = InternationalFamilyOrParameterName("Structural Columns\Steel\")
        Dim concretelPath As String = InternationalFamilyOrParameterName("Structural Columns\Concrete\")
        Dim precastlPath As String = InternationalFamilyOrParameterName("Structural Columns\Precast Concrete\")
        Dim woodlPath As String = InternationalFamilyOrParameterName("Structural Columns\Wood\")

        If CurrentRevitLanguage = LanguageType.Chinese_Simplified Then
            steelPath = My.Resources.nameStructuralColumnsSteel ' Structural Columns\Steel\
            concretelPath = My.Resources.nameStructuralColumnsConcrete ' Structural Columns\Concrete\
            woodlPath = My.Resources.nameStructuralColumnsWood ' Structural Columns\Wood\
        End If

        For Each s As String In RevitLibraryPaths
            Try
                ' The folder names end with a separator, so GetDirectoryName only removes it. For
                ' example, Combine("C:\Lib", "Structural Columns\Steel\") gives "C:\Lib\Structural
                ' Columns\Steel\", which becomes "C:\Lib\Structural Columns\Steel". An error skips
                ' the rest of that root's folders, and the loop moves on to the next root.
                AddFamilyFileNamesToDictionary(Path.GetDirectoryName(Path.Combine(s, steelPath)), ColumnFamilyFilenames)
                AddFamilyFileNamesToDictionary(Path.GetDirectoryName(Path.Combine(s, concretelPath)), ColumnFamilyFilenames)
                AddFamilyFileNamesToDictionary(Path.GetDirectoryName(Path.Combine(s, precastlPath)), ColumnFamilyFilenames)
                AddFamilyFileNamesToDictionary(Path.GetDirectoryName(Path.Combine(s, woodlPath)), ColumnFamilyFilenames)
            Catch ex As Exception

            End Try
        Next
    End Sub

    ''' <summary>
    ''' Adds every .rfa file in the folder and its subfolders, keyed by the English form of the file
    ''' name. A key already present keeps its first path, so earlier roots and folders win. The
    ''' Static depth counter is shared by all calls, and it stops the descent once it reaches ten,
    ''' so the start folder and nine levels below it are read.
    ''' </summary>
    Private Sub AddFamilyFileNamesToDictionary(aLibraryDir As String, familyFilenames As SortedDictionary(Of String, String))
        Static level As Integer = 0
        If Directory.Exists(aLibraryDir) AndAlso level <> 10 Then

            For Each filepath As String In Directory.GetFiles(aLibraryDir)
                If String.Compare(Path.GetExtension(filepath), ".RFA", True) = 0 Then
                    Dim key As String = ImperialFamilyOrParameterName(Path.GetFileNameWithoutExtension(filepath))
                    If Not familyFilenames.ContainsKey(key) Then
                        familyFilenames(key) = filepath
                    End If
                End If
            Next
            ' The depth is raised only around the recursion, and Finally lowers it even when a
            ' folder cannot be listed, so the counter is back at zero for the next top-level call.
            level += 1
            Try
                For Each subDirectory As String In Directory.GetDirectories(aLibraryDir)
                    AddFamilyFileNamesToDictionary(subDirectory, familyFilenames)
                Next
            Finally
                level -= 1
            End Try
        End If
    End Sub


    ''' <summary>
    ''' Same scan as the column version, filling FramingFamilyFilenames from the framing folders.
    ''' Here all four folders, precast included, are taken from resources for Simplified Chinese.
    ''' </summary>
    Friend Sub GetFramingFamilyNamesInLibrary()
        FramingFamilyFilenames.Clear()
        If RevitLibraryPaths Is Nothing Then Return

        Dim steelPath As String = InternationalFamilyOrParameterName("Structural Framing\Steel\")
        Dim concretelPath As String = InternationalFamilyOrParameterName("Structural Framing\Concrete\")
        Dim precastlPath As String = InternationalFamilyOrParameterName("Structural Framing\Precast Concrete\")
        Dim woodlPath As String = InternationalFamilyOrParameterName("Structural Framing\Wood\")

        If CurrentRevitLanguage = LanguageType.Chinese_Simplified Then
            steelPath = My.Resources.nameStructuralFramingSteel ' "Structural Framing\Steel\"
            concretelPath = My.Resources.nameStructuralFramingConcrete ' "Structural Framing\Concrete\"
            precastlPath = My.Resources.nameStructuralFramingPrecaseConcrete
            woodlPath = My.Resources.nameStructuralFramingWood ' "Structural Framing\Wood\"
        End If

        For Each s As String In RevitLibraryPaths
            Try
                AddFamilyFileNamesToDictionary(Path.GetDirectoryName(Path.Combine(s, steelPath)), FramingFamilyFilenames)
                AddFamilyFileNamesToDictionary(Path.GetDirectoryName(Path.Combine(s, concretelPath)), FramingFamilyFilenames)
                AddFamilyFileNamesToDictionary(Path.GetDirectoryName(Path.Combine(s, precastlPath)), FramingFamilyFilenames)
                AddFamilyFileNamesToDictionary(Path.GetDirectoryName(Path.Combine(s, woodlPath)), FramingFamilyFilenames)
            Catch ex As Exception

            End Try
        Next
    End Sub

    ''' <summary>
    ''' Makes sure the shared parameter file exists and is open, then creates the parameter groups
    ''' and definitions for grids, framing, columns, floors and walls and binds each one to its
    ''' category in the active document. The result is True only if framing, columns, floors and
    ''' walls all succeeded; the grid result is not part of it. Revit's shared parameter file
    ''' setting is left pointing at SharedParametersFileName.
    ''' </summary>
    Friend Function CreateSharedparameterFile() As Boolean
        Try
            SharedFileDefined = False
            Dim SharedParametersFile As Autodesk.Revit.DB.DefinitionFile = CreateSharedFileForZENLELIX(SharedParametersFileName, SharedFileDefined)
            ' Stopping here leaves the result False, because a Function's return value defaults to
            ' False until it is assigned.
            If Not SharedFileDefined Then
                CreateSharedparameterFile = False
                Exit Try
            End If

            Dim parameterNames As List(Of String) = New List(Of String) From {"ETABS GUID"}
            Dim guidStrings As List(Of String) = New List(Of String) From {GridLineParameterGuid}
            CreateSpecificCategoryParameters(SharedParametersFile, BuiltInCategory.OST_Grids, "ZENLELIX_PARAMETERS_GRID", parameterNames, guidStrings)

            Dim parameterNames2 As List(Of String) = New List(Of String) From {"ETABS GUID", "Start Max. Shear Reaction", "End Max. Shear Reaction", "SAP2000 Name"}
            Dim guidStrings2 As List(Of String) = New List(Of String) From {framingEtabsGuidParameterGuid, startMaxReactionParamaterGuid, endMaxReactionParamaterGuid, framingSap2000NameParameterGuid}
            Dim framing As Boolean = CreateSpecificCategoryParameters(SharedParametersFile, BuiltInCategory.OST_StructuralFraming, "ZENLELIX_PARAMETERS", parameterNames2, guidStrings2)

            Dim parameterNames3 As List(Of String) = New List(Of String) From {"ETABS GUID", "SAP2000 Name"}
            Dim guidStrings3 As List(Of String) = New List(Of String) From {columnEtabsGuidParameterGuid, columnSap2000NameParameterGuid}
            Dim columns As Boolean = CreateSpecificCategoryParameters(SharedParametersFile, BuiltInCategory.OST_StructuralColumns, "ZENLELIX_PARAMETERS_COLUMNS", parameterNames3, guidStrings3)

            Dim parameterNames4 As List(Of String) = New List(Of String) From {"ETABS GUID", "SAP2000 Name", "Computed Slope"}
            Dim guidStrings4 As List(Of String) = New List(Of String) From {floorEtabsGuidParameterGuid, floorSap2000NameParameterGuid, floorComputedSlopeParameterGuid}
            Dim floors As Boolean = CreateSpecificCategoryParameters(SharedParametersFile, BuiltInCategory.OST_Floors, "ZENLELIX_PARAMETERS_FLOORS", parameterNames4, guidStrings4)

            Dim parameterNames5 As List(Of String) = New List(Of String) From {"ETABS GUID", "SAP2000 Name"}
            Dim guidStrings5 As List(Of String) = New List(Of String) From {wallEtabsGuidParameterGuid, wallSap2000NameParameterGuid}
            Dim walls As Boolean = CreateSpecificCategoryParameters(SharedParametersFile, BuiltInCategory.OST_Walls, "ZENLELIX_PARAMETERS_WALLS", parameterNames5, guidStrings5)

            CreateSharedparameterFile = framing And columns And floors And walls
        Catch ex As Exception
            SharedFileDefined = False
            CreateSharedparameterFile = False
        End Try
    End Function

    ''' <summary>
    ''' Creates or reuses the group, then walks the two lists in parallel by index, so guidStrings
    ''' needs at least as many entries as parameterNames. Each definition gets an instance binding
    ''' to the one category. Any exception returns False, but groups, definitions and bindings made
    ''' before it stay in place.
    ''' </summary>
    Private Function CreateSpecificCategoryParameters(sharedParametersFile As DefinitionFile, bic As BuiltInCategory, groupName As String, parameterNames As List(Of String), guidStrings As List(Of String)) As Boolean
        Try
            Dim framingGroup As DefinitionGroup = CreateGroupInSharedParameterFile(sharedParametersFile, groupName)
            Dim concreteFramingCats As CategorySet = CreateCategorySetForCategory(bic)

            For i As Integer = 0 To parameterNames.Count - 1
                Dim name As String = parameterNames(i)
                Dim guidStr As String = guidStrings(i)
                ' The GUID text is parsed before the empty-name check, so a bad GUID string fails
                ' the whole category even when its name is empty.
                Dim guid As New Guid(guidStr)
                If String.IsNullOrEmpty(name) Then Continue For
                Dim etabsGUID_Def As Definition = Nothing
                ' Only "Computed Slope" is created as an angle parameter; every other name becomes
                ' a text parameter.
                If name <> "Computed Slope" Then
                    etabsGUID_Def = CreateGroupParameter(framingGroup, name, guid)
                Else
                    etabsGUID_Def = CreateGroupAngleParameter(framingGroup, name, guid)
                End If

                BindCategory(concreteFramingCats, etabsGUID_Def)
            Next i
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Creates an empty file when none exists, because Revit can open only an existing shared
    ''' parameter file. The flag becomes True once Revit has accepted the path and opened the file;
    ''' any exception clears the flag and returns Nothing.
    ''' </summary>
    Private Function CreateSharedFileForZENLELIX(SharedFileName As String, ByRef SharedFileDefined As Boolean) As DefinitionFile
        Try
            If Not File.Exists(SharedFileName) Then File.Create(SharedFileName).Close()

            pApplication.Application.SharedParametersFilename = SharedFileName
            CreateSharedFileForZENLELIX = pApplication.Application.OpenSharedParameterFile
            SharedFileDefined = True
        Catch ex As Exception
            SharedFileDefined = False
            CreateSharedFileForZENLELIX = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the group with this name if it exists and creates it otherwise, so running the setup
    ''' again reuses the groups.
    ''' </summary>
    Private Function CreateGroupInSharedParameterFile(SharedParametersFile As DefinitionFile, GroupName As String) As DefinitionGroup
        CreateGroupInSharedParameterFile = SharedParametersFile.Groups(GroupName)
        If (CreateGroupInSharedParameterFile Is Nothing) Then
            CreateGroupInSharedParameterFile = SharedParametersFile.Groups.Create(GroupName)
        End If
    End Function

    ''' <summary>
    ''' Returns an existing definition with this name as it is, whatever its GUID or type. Only a
    ''' new definition gets the fixed GUID, text type, visibility, and the flag that blocks user
    ''' edits.
    ''' </summary>
    Private Function CreateGroupParameter(sharedParameterGroup As DefinitionGroup, ParameterName As String, parameterGUID As Guid) As Definition
        Dim parameterType As ParameterType = ParameterType.Text
        CreateGroupParameter = sharedParameterGroup.Definitions.Item(ParameterName)
        If (CreateGroupParameter Is Nothing) Then
            Dim parameterOptions As New ExternalDefinitionCreationOptions(ParameterName, parameterType)
            parameterOptions.Visible = True
            parameterOptions.UserModifiable = False
            parameterOptions.GUID = parameterGUID
            CreateGroupParameter = sharedParameterGroup.Definitions.Create(parameterOptions)
        End If
    End Function

    ''' <summary>
    ''' Same as CreateGroupParameter, except that a new definition is created with angle type.
    ''' </summary>
    Private Function CreateGroupAngleParameter(sharedParameterGroup As DefinitionGroup, ParameterName As String, parameterGUID As Guid) As Definition
        Dim parameterType As ParameterType = ParameterType.Angle
        CreateGroupAngleParameter = sharedParameterGroup.Definitions.Item(ParameterName)
        If (CreateGroupAngleParameter Is Nothing) Then
            Dim parameterOptions As New ExternalDefinitionCreationOptions(ParameterName, parameterType)
            parameterOptions.Visible = True
            parameterOptions.UserModifiable = False
            parameterOptions.GUID = parameterGUID
            CreateGroupAngleParameter = sharedParameterGroup.Definitions.Create(parameterOptions)
        End If
    End Function

    ''' <summary>
    ''' Builds a set that holds just this category. It returns Nothing when the document has no such
    ''' category, and BindCategory then binds nothing.
    ''' </summary>
    Private Function CreateCategorySetForCategory(cat As BuiltInCategory) As CategorySet
        Dim theCategory As Category = pApplication.ActiveUIDocument.Document.Settings.Categories(cat)
        If (theCategory Is Nothing) Then Return Nothing

        Dim catSet As CategorySet = pApplication.Application.Create.NewCategorySet()
        If (catSet Is Nothing) Then Return Nothing

        catSet.Insert(theCategory)
        Return catSet
    End Function
    ''' <summary>
    ''' Binds the definition to the given categories as an instance parameter, so the value belongs
    ''' to each element rather than to its type.
    ''' </summary>
    Private Sub BindCategory(categories As CategorySet, sharedParameterDefinition As Definition)
        If (categories Is Nothing Or sharedParameterDefinition Is Nothing) Then Exit Sub

        Dim instanceBindigngObject As InstanceBinding = pApplication.Application.Create.NewInstanceBinding(categories)

        If (instanceBindigngObject IsNot Nothing) Then
            pApplication.ActiveUIDocument.Document.ParameterBindings.Insert(sharedParameterDefinition, instanceBindigngObject)
        End If
    End Sub
    ''' <summary>
    ''' Sets the first parameter whose trimmed name matches, ignoring case, for string or double
    ''' storage. It returns True only when a value was written, or when the old and new strings are
    ''' both empty. An equal value, a missing parameter, another storage type or a failed parse
    ''' returns False. String values that differ only in case count as equal and are not written.
    ''' </summary>
    Friend Function AssignStringSharedParameter(Element As Element, ParameterName As String, ParameterString As String, Optional ByRef changed As Boolean = False) As Boolean
        If Element Is Nothing Then Return False
        For Each pmt As Parameter In Element.Parameters
            If String.Compare(Trim(pmt.Definition.Name), ParameterName, True) = 0 Then
                Dim retc As Boolean = False
                Try
                    If pmt.StorageType = StorageType.String Then
                        Dim ParValue As String = pmt.AsString
                        If String.IsNullOrEmpty(ParValue) AndAlso String.IsNullOrEmpty(ParameterString) Then
                            Return True
                        End If
                        If String.Compare(ParValue, ParameterString, True) <> 0 Then
                            retc = pmt.Set(ParameterString)
                            If (retc) Then
                                changed = True
                            End If
                        End If
                    ElseIf pmt.StorageType = StorageType.Double Then
                        ' The new text is parsed as a double and compared with a tolerance of
                        ' 0.0001 internal units. For example, with a stored 1.00005 and a new
                        ' "1.0", the difference is 0.00005, so nothing is written and the result
                        ' is False.
                        Dim ParValue As Double = pmt.AsDouble
                        Dim newValue As Double = Double.Parse(ParameterString)
                        Dim delta As Double = 0.0001
                        If (Math.Abs(ParValue - newValue) > delta) Then
                            retc = pmt.Set(newValue)
                            If retc Then
                                changed = True
                            End If
                        End If
                    End If

                Catch ex As Exception
                    Return False
                End Try
                Return retc
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Convenience wrapper that calls AssignStringSharedParameter and discards both its result and
    ''' its changed flag.
    ''' </summary>
    Friend Sub AssignSharedParameter2(Element As Element, ParameterName As String, ParameterString As String)
        Dim changed As Boolean
        AssignStringSharedParameter(Element, ParameterName, ParameterString, changed)
    End Sub

    ''' <summary>
    ''' Stores the GUID on the element twice: once as an extensible-storage entity that also records
    ''' the element's unique id and an optional list of GUIDs, and, when asked, once in the visible
    ''' text parameter. It returns the entity, or Nothing when the input is empty or an error is
    ''' reported as a warning.
    ''' </summary>
    Friend Function AssignETABSGUID(Elem As Element, aGuid As String, SetSharedParameter As Boolean, Optional guidsList As List(Of String) = Nothing) As Entity
        Dim changed As Boolean

        If Elem Is Nothing Or String.IsNullOrEmpty(aGuid) Then Return Nothing

        Try
            Dim guidEntity As Entity = MakeGuidEntityTiedToUniqueId(aGuid, Elem.UniqueId, guidsList)
            ' When the schema or a field cannot be obtained, no entity is stored, but the text
            ' parameter can still be written.
            If (guidEntity IsNot Nothing) Then
                Elem.SetEntity(guidEntity)
            End If

            If SetSharedParameter Then AssignStringSharedParameter(Elem, "ETABS GUID", aGuid, changed)
            Return guidEntity
        Catch ex As Exception
            AddWarning(ex.Message, 0, "store ETABS or SAP2000 GUID")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Finds the parameter by name, takes the first one that matches, and writes the value without
    ''' checking storage type or read-only state. A missing parameter is skipped without notice.
    ''' </summary>
    Friend Sub AssignDoubleSharedParameter(e As Element, ParameterName As String, v As Double)
        Dim prm As Parameter
        prm = e.LookupParameter(ParameterName)
        If prm Is Nothing Then Return
        Dim s As Double = prm.AsDouble
        prm.Set(v)
    End Sub

    ''' <summary>
    ''' Writes an integer built-in parameter only when its value differs. It returns True without a
    ''' write when the value is already equal, and False when the parameter is missing, read-only or
    ''' not an integer. changed is True only after a successful write.
    ''' </summary>
    Friend Function SetIntegerParameter(elem As Element, param_key As BuiltInParameter, newVal As Integer, ByRef changed As Boolean) As Boolean
        changed = False
        If elem Is Nothing Then Return False
        Dim param As Parameter = elem.Parameter(param_key)
        If param Is Nothing OrElse param.StorageType <> StorageType.Integer _
            OrElse param.IsReadOnly Then
            Return False
        End If
        If param.AsInteger = newVal Then
            Return True
        Else
            Dim retc As Boolean = param.Set(newVal)
            If retc Then changed = True
            Return retc
        End If
    End Function

    ''' <summary>
    ''' Returns -1 for a missing, read-only or non-integer parameter, and otherwise the value read
    ''' back after the attempt. changed reports that the old and new values differed, whether or not
    ''' Set succeeded.
    ''' </summary>
    Friend Function SetIntParameter(param As Parameter, j As Integer, ByRef changed As Boolean) As Integer
        changed = False
        If param Is Nothing OrElse param.IsReadOnly _
            OrElse param.StorageType <> StorageType.Integer _
            Then Return -1
        If param.AsInteger <> j Then
            changed = True
            If param.Set(j) Then changed = True
        End If
        Return param.AsInteger
    End Function

    ''' <summary>
    ''' Looks up the built-in parameter and passes it to the parameter overload, which handles
    ''' Nothing.
    ''' </summary>
    Friend Function SetDoubleParameter(elem As Element, param_key As BuiltInParameter, newVal As Double, tol As Double, ByRef changed As Boolean) As Boolean
        If elem Is Nothing Then Return False
        Return SetDoubleParameter(elem.Parameter(param_key), newVal, tol, changed)
    End Function

    ''' <summary>
    ''' Compares the English form of each parameter name with paramName, ignoring case. The
    ''' upper-casing does no harm, because the name map and the comparison both ignore case. An "M_"
    ''' prefix is dropped by the translation, so "M_DEPTH" can match "DEPTH".
    ''' </summary>
    Friend Function LookupParamByName(elem As Element, paramName As String) As Parameter
        If elem Is Nothing Then Return Nothing

        For Each p As Parameter In elem.Parameters
            If String.Compare(ImperialFamilyOrParameterName(UCase(p.Definition.Name)), paramName, True) = 0 Then Return p
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Treats values closer than tol as equal and returns True without a write, even for a
    ''' read-only parameter. For example, with tol 0.001, stored 2.0 and new 2.0005, the difference
    ''' is 0.0005 &lt; 0.001, so nothing is written. A difference exactly equal to tol is written.
    ''' </summary>
    Friend Function SetDoubleParameter(param As Parameter, newval As Double, tol As Double, ByRef changed As Boolean) As Boolean
        changed = False
        If param Is Nothing OrElse param.StorageType <> StorageType.Double Then
            Return False
        End If

        If Math.Abs(param.AsDouble - newval) < tol Then
            Return True
        ElseIf param.IsReadOnly Then
            Return False
        Else
            Dim retc As Boolean = param.Set(newval)
            If retc Then
                changed = True
            End If
            Return retc
        End If
    End Function


    Friend Function SetIdParameter(elem As Element, param_key As BuiltInParameter, id As ElementId, ByRef changed As Boolean) As Boolean
        If elem Is Nothing Then Return False
        Return SetIdParameter(elem.Parameter(param_key), id, changed)
    End Function


    ''' <summary>
    ''' An id that is already stored counts as success without a write; otherwise the parameter must
    ''' be writable. changed is set only after a successful write.
    ''' </summary>
    Friend Function SetIdParameter(param As Parameter, id As ElementId, ByRef changed As Boolean) As Boolean
        changed = False
        If param Is Nothing OrElse param.StorageType <> StorageType.ElementId Then
            Return False
        End If
        Dim temp As ElementId = param.AsElementId
        If id = temp Then
            changed = False
            Return True
        ElseIf param.IsReadOnly Then
            Return False
        Else
            Dim retc As Boolean = param.Set(id)
            If retc Then
                changed = True
            End If
            Return retc
        End If
    End Function

    Friend Function SetStringParameter(elem As Element, param_key As BuiltInParameter, newVal As String, ByRef changed As Boolean) As Boolean
        If elem Is Nothing Then Return False
        Return SetStringParameter(elem.Parameter(param_key), newVal, changed)
    End Function

    ''' <summary>
    ''' VB string equality treats Nothing and "" as equal, so setting "" on an empty parameter
    ''' counts as already done and returns True without a write.
    ''' </summary>
    Friend Function SetStringParameter(param As Parameter, newVal As String, ByRef changed As Boolean) As Boolean
        changed = False
        If param Is Nothing OrElse param.StorageType <> StorageType.String Then
            Return False
        End If

        If param.AsString = newVal Then
            Return True
        ElseIf param.IsReadOnly Then
            Return False
        Else
            Dim retc As Boolean = param.Set(newVal)
            If retc Then
                changed = True
            End If
            Return retc
        End If
    End Function

    ''' <summary>
    ''' Adds a subcategory under the load-case category and caches its id by name. When creation
    ''' throws, it returns InvalidElementId and nothing is cached. It also returns InvalidElementId
    ''' when the document has no load-case category.
    ''' </summary>
    Public Function CreateLoadCaseSubCategory(ByVal n As String) As ElementId
        Dim loadsCategory As Category
        Dim cats As Categories = pApplication.ActiveUIDocument.Document.Settings.Categories
        loadsCategory = cats.Item(BuiltInCategory.OST_LoadCases)
        If loadsCategory Is Nothing Then Return ElementId.InvalidElementId

        Try
            Dim newcat As Category = cats.NewSubcategory(loadsCategory, n)
            m_LoadCaseCategoryByNames(n) = newcat.Id
            Return newcat.Id
        Catch ex As Exception
            Return ElementId.InvalidElementId
        End Try
    End Function
    ''' <summary>
    ''' Creates a load nature with the given name and caches its id by name. There is no error
    ''' handling, so a failure in Create goes to the caller, and a name already cached is
    ''' overwritten with the new id.
    ''' </summary>
    Public Function CreateLoadCaseNature(ByVal n As String) As ElementId
        Dim loadNature As Autodesk.Revit.DB.Structure.LoadNature = Autodesk.Revit.DB.Structure.LoadNature.Create(pApplication.ActiveUIDocument.Document, n)
        Dim answer As ElementId = loadNature.Id
        m_loadNatureIds(n) = answer
        Return answer
    End Function
    ''' <summary>
    ''' Only looks the older schema up and never creates it. It returns Nothing when that schema is
    ''' not loaded in the session.
    ''' </summary>
    Friend Function GetCydeRen2013GuidSchema() As Schema
        Dim ZenleLixXversionOneGuid As New Guid(CydeRen2013GuidSchemaGuidString)
        Return Schema.Lookup(ZenleLixXversionOneGuid)
    End Function


    ''' <summary>
    ''' Looks up the newer GUID schema and creates it only when createIt is True and the lookup
    ''' finds nothing. Without createIt, the result can be Nothing.
    ''' </summary>
    Friend Function GetCydeRen2018GuidSchema(createIt As Boolean) As Schema
        Dim guidSchema As Schema = Schema.Lookup(New Guid(CydeRen2018GuidSchemaGuidString))
        If guidSchema Is Nothing And createIt Then
            guidSchema = CreateCydeRen2018GuidSchema()
        End If
        Return guidSchema
    End Function


    ''' <summary>
    ''' Anyone may read the schema, but only the vendor whose id is set here may write it; for
    ''' Vendor write access, Revit requires that id to match the add-in's vendor. The three field
    ''' names are the keys MakeGuidEntityTiedToUniqueId uses. Any builder error returns Nothing.
    ''' </summary>
    Private Function CreateCydeRen2018GuidSchema() As Schema
        Try
            Dim schemaBuilder As New SchemaBuilder(New Guid(CydeRen2018GuidSchemaGuidString))
            schemaBuilder.SetReadAccessLevel(AccessLevel.Public)
            schemaBuilder.SetWriteAccessLevel(AccessLevel.Vendor)
            schemaBuilder.SetVendorId("CSIX")

            schemaBuilder.AddSimpleField("RevitUniqueId", GetType(String)).SetDocumentation("A stored Revit Unique id identiying the Revit element this data applies to.")
            schemaBuilder.AddSimpleField("ETABSGuid", GetType(String)).SetDocumentation("A stored GUID value representing one originating ETABS GUID.")
            schemaBuilder.AddArrayField("ETABSGuids", GetType(String)).SetDocumentation("Several stored GUID values representing the originating ETABS GUIDs.")
            schemaBuilder.SetSchemaName("CydeRenETABSGuidTiedToUniqueId")
            Return schemaBuilder.Finish()
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Builds an entity holding the unique id and a single GUID, and also the GUID list when the
    ''' list has at least one entry. The array field is left unset for a Nothing or empty list. A
    ''' missing schema or field returns Nothing, so the caller stores no entity.
    ''' </summary>
    Friend Function MakeGuidEntityTiedToUniqueId(ByVal g As String, ByVal unid As String, Optional guidsList As List(Of String) = Nothing) As Entity
        Dim guidSchema As Schema = GetCydeRen2018GuidSchema(True)
        If guidSchema Is Nothing Then Return Nothing
        Dim retEntity As New Entity(guidSchema)
        If retEntity Is Nothing Then Return Nothing
        Dim uniqueIdField As Field = guidSchema.GetField("RevitUniqueId")
        If uniqueIdField Is Nothing Then Return Nothing
        retEntity.Set(Of String)(uniqueIdField, unid)
        Dim fieldGuidString As Field = guidSchema.GetField("ETABSGuid")
        If fieldGuidString Is Nothing Then Return Nothing
        retEntity.Set(Of String)(fieldGuidString, g)
        If guidsList IsNot Nothing AndAlso guidsList.Count >= 1 Then
            Dim fieldETABSGuids As Field = guidSchema.GetField("ETABSGuids")
            If fieldETABSGuids Is Nothing Then Return Nothing
            retEntity.Set(Of IList(Of String))(fieldETABSGuids, guidsList)
        End If
        Return retEntity
    End Function
    ''' <summary>
    ''' These built-in-parameter getters change answer only on success. They return False when the
    ''' parameter is missing or stored as another type, and they do not guard against a Nothing
    ''' element.
    ''' </summary>
    Friend Function GetIntegerParameter(elem As Element, param_key As BuiltInParameter, ByRef answer As Integer) As Boolean
        Dim param As Parameter = elem.Parameter(param_key)
        If param Is Nothing OrElse param.StorageType <> StorageType.Integer Then
            Return False
        End If
        answer = param.AsInteger
        Return True
    End Function

    Friend Function GetDoubleParameter(elem As Element, param_key As BuiltInParameter, ByRef answer As Double) As Boolean
        Dim param As Parameter = elem.Parameter(param_key)
        If param Is Nothing OrElse param.StorageType <> StorageType.Double Then
            Return False
        End If
        answer = param.AsDouble
        Return True
    End Function

    Friend Function GetIdParameter(elem As Element, param_key As BuiltInParameter, ByRef answer As ElementId) As Boolean
        Dim param As Parameter = elem.Parameter(param_key)
        If param Is Nothing OrElse param.StorageType <> StorageType.ElementId Then
            Return False
        End If
        answer = param.AsElementId
        Return True
    End Function

    ''' <summary>
    ''' Translates the requested name to English first and compares it with each parameter name,
    ''' ignoring case. The first parameter with that name decides the result, so if it is not a
    ''' double, the answer is False even when a later parameter of the same name is a double.
    ''' </summary>
    Friend Function GetDoubleParameter(elem As Element, param_name As String, ByRef answer As Double) As Boolean
        Dim pSet As ParameterSetIterator = elem.Parameters.ForwardIterator
        pSet.Reset()
        param_name = ImperialFamilyOrParameterName(param_name)
        Do While pSet.MoveNext
            Dim param As Object = pSet.Current
            If TypeOf param Is Parameter Then
                Dim pParam As Parameter = CType(param, Parameter)
                If String.Compare(pParam.Definition.Name, param_name, True) = 0 Then
                    If pParam.StorageType = StorageType.Double Then
                        answer = pParam.AsDouble
                        Return True
                    Else
                        Return False
                    End If
                End If
            End If
        Loop
        Return False
    End Function

    Friend Function GetStringParameter(elem As Element, param_key As BuiltInParameter, ByRef answer As String) As Boolean
        Dim param As Parameter = elem.Parameter(param_key)
        If param Is Nothing OrElse param.StorageType <> StorageType.String Then
            Return False
        End If
        answer = param.AsString
        Return True
    End Function

    ''' <summary>
    ''' Unlike the double version, the requested name is not translated, so it must match the
    ''' parameter's own name, ignoring case. The first parameter with that name decides the result.
    ''' </summary>
    Friend Function GetStringParameter(elem As Element, param_name As String, ByRef answer As String) As Boolean
        Dim pSet As ParameterSetIterator = elem.Parameters.ForwardIterator
        pSet.Reset()
        Do While pSet.MoveNext
            Dim param As Object = pSet.Current
            If TypeOf param Is Parameter Then
                Dim pParam As Parameter = CType(param, Parameter)
                If String.Compare(pParam.Definition.Name, param_name, True) = 0 Then
                    If pParam.StorageType = StorageType.String Then
                        answer = pParam.AsString
                        Return True
                    Else
                        Return False
                    End If
                End If
            End If
        Loop
        Return False
    End Function


    ''' <summary>
    ''' The strict comparison keeps the first of several equally thick layers. For example, widths
    ''' 0.1, 0.3, 0.3 give index 1. An empty or Nothing list also gives 0, so callers cannot tell it
    ''' apart from the first layer.
    ''' </summary>
    Friend Function GetIndexOfThickestLayer(layers As IList(Of CompoundStructureLayer)) As Integer
        If layers Is Nothing OrElse layers.Count = 0 Then Return 0
        Dim answerIndex As Integer = 0
        For i As Integer = 0 To layers.Count - 1
            If (layers(answerIndex).Width < layers(i).Width) Then
                answerIndex = i
            End If
        Next
        Return answerIndex
    End Function

    ''' <summary>
    ''' Rebuilds the floor-type table keyed by name, ignoring case, where a later type with the same
    ''' name replaces an earlier one. It also picks, in collector order, the first non-foundation
    ''' composite-deck type as the default deck, and a default slab type as described below.
    ''' </summary>
    Friend Sub GetProjectFloorTypes()
        AvailableFloorTypes = New SortedDictionary(Of String, FloorType)(StringComparer.OrdinalIgnoreCase)
        DefaultSlabFloorType = Nothing
        DefaultDeckFloorType = Nothing
        Dim ids As ICollection(Of ElementId) = GetElementsOfClass(GetType(FloorType))
        Dim pDocument As Document = pApplication.ActiveUIDocument.Document

        For Each id As ElementId In ids
            Dim pFloorType As FloorType = TryCast(pDocument.GetElement(id), FloorType)
            If pFloorType IsNot Nothing Then
                AvailableFloorTypes(pFloorType.Name) = pFloorType

                If DefaultDeckFloorType Is Nothing AndAlso FloorTypeIsCompositeDeck(pFloorType) _
                    AndAlso Not pFloorType.IsFoundationSlab Then
                    DefaultDeckFloorType = pFloorType
                End If
                ' The default slab is the first non-foundation, non-deck type whose layers have a
                ' structural layer and no deck layer. That structural layer's material id must be
                ' -1, meaning no material, or be listed in the concrete material map.
                If DefaultSlabFloorType Is Nothing AndAlso Not FloorTypeIsCompositeDeck(pFloorType) _
                    AndAlso Not pFloorType.IsFoundationSlab Then
                    Dim cs As CompoundStructure = pFloorType.GetCompoundStructure
                    Dim clayers As IList(Of CompoundStructureLayer) = If(cs IsNot Nothing, cs.GetLayers(), Nothing)
                    Dim deckLayerIndex As Integer = GetIndexOfDeckLayer(clayers)
                    Dim structureLayerIndex As Integer = GetIndexOfStructuralLayer(clayers)
                    If deckLayerIndex = -1 And structureLayerIndex <> -1 Then
                        Dim matId As Integer = clayers(structureLayerIndex).MaterialId.IntegerValue
                        If matId = -1 OrElse m_concreteMaterialsByIdMap.ContainsKey(matId) Then
                            DefaultSlabFloorType = pFloorType
                        End If
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Rebuilds the wall-type table keyed by name, ignoring case. When two types share a name, the
    ''' later one in collector order is kept.
    ''' </summary>
    Friend Sub GetProjectWallTypes()
        AvailableWallTypes = New SortedDictionary(Of String, WallType)(StringComparer.OrdinalIgnoreCase)
        Dim ids As ICollection(Of ElementId) = GetElementsOfClass(GetType(WallType))
        Dim pDocument As Document = pApplication.ActiveUIDocument.Document

        For Each id As ElementId In ids
            Dim pwallType As WallType = TryCast(pDocument.GetElement(id), WallType)
            If pwallType IsNot Nothing Then
                AvailableWallTypes(pwallType.Name) = pwallType
            End If
        Next
    End Sub

End Module
