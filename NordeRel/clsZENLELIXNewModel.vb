' Runs a Revit external command that reads a binary EXR model file and builds its contents into
' the active Revit document as new elements. Control first resets shared flags, checks the Revit
' version, asks for the file, picks a shared parameters file and opens the log, XML output and a
' modeless status form. All model changes then run inside one TransactionGroup. The first
' transaction creates materials, sections, levels, families, grids, framing, floors, walls, load
' cases, combinations and loads. A regenerate follows, then a second transaction that adjusts
' grids and brace releases and cuts floor and wall openings. Much of the state lives in
' module-level globals shared with other modules, such as the Import flags, StatusForm,
' FormCancelled and the Selected type dictionaries.
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.ApplicationServices
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.Attributes
Imports System.Runtime.InteropServices


''' <summary>
''' Manual transaction mode means Revit expects the command to open and commit its own transactions,
''' which Execute does through the TransactionGroup and the Transaction objects below.
''' </summary>
<Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual), Guid("89F7AB6D-05AB-4b3e-97BD-6BB96030E96D")> _
Public Class clsZENLELIXNewModel
    Implements IExternalCommand

    ''' <summary>
    ''' Returns Failed on a version mismatch, a failed dictionary setup, a failed ImportInitialize
    ''' or any exception (with message set). Returns Cancelled when no file is chosen, the file
    ''' cannot be read, the group cannot start, the user declines after a shared parameter failure,
    ''' or the selection form is cancelled. Otherwise it returns Succeeded.
    ''' </summary>
    Public Function Execute(ByVal commandData As ExternalCommandData, ByRef message As String, ByVal elements As ElementSet) As Result Implements IExternalCommand.Execute

        Try

            ' These globals are reset on every run so values from an earlier command do not carry
            ' over; FormCancelled is read again once the selection dialog closes.
            SharedFileDefined = False
            FormCancelled = False

            '###########################################################################################
            'ByRef is required either below or in modGlobal
            'Otherwise it blows up when a form is loaded
            SetRevitApplication(commandData.Application)
            '###########################################################################################

            If CheckMatchingRevitVersion(commandData) = False Then Return Result.Failed
            If InitializeInternationalToEnglishFamilyAndParameterDictionary() = False Then Return Result.Failed
            InitializeLevel()
            ' The dialog is given the current document path, and an empty return is treated as the
            ' user cancelling.
            Dim FilePath As String = ImportEXRDialog(commandData.Application.ActiveUIDocument.Document.PathName)

            If FilePath = "" Then
                ReleaseLicense()
                Return Result.Cancelled
            End If

            'If file is 10character_TestName.EXR then shared parameters file will be 10character_TestNameSharedParametersFile.txt
            If Len(FilePath) > 4 Then
                ' Drops the last four characters, assumed to be an extension such as ".EXR", so
                ' C:\m\Tower.EXR gives C:\m\TowerSharedParametersFile.txt.
                SharedParametersFileName = Mid(FilePath, 1, Len(FilePath) - 4) & "SharedParametersFile.txt"
            Else
                'If file is .EXR then shared parameters file will be SharedParametersFile.txt in the DLL folder
                SharedParametersFileName = GetThisDLLPath() & "\SharedParametersFile.txt"
            End If
            ' A shared parameters file already set in Revit wins over the derived name, but only
            ' when that file actually exists on disk.
            If Not String.IsNullOrEmpty(commandData.Application.Application.SharedParametersFilename) Then
                If System.IO.File.Exists(commandData.Application.Application.SharedParametersFilename) Then
                    SharedParametersFileName = commandData.Application.Application.SharedParametersFilename
                End If
            End If

            Dim AutoDeskModel = New S_AutoDeskModel()

            ' FreeFile returns an unused file number for the legacy VB file functions; the file is
            ' opened in binary mode, and other processes are blocked from writing while
            ' OpenAutoDeskModel reads it.
            Dim hFile As Integer = FreeFile()
            FileOpen(hFile, FilePath, OpenMode.Binary, OpenAccess.ReadWrite, OpenShare.LockWrite)
            Dim OK As Boolean = OpenAutoDeskModel(AutoDeskModel, hFile)
            ' The handle is closed before OK is tested, so a failed read still releases the file.
            FileClose(hFile)

            If OK = False Then
                ReleaseLicense()
                Return Result.Cancelled
            End If

            'This copy will go to Import Window
            If FilePath = "" Then LogFileName = IO.Path.Combine(GetTempPath(), "CydeRen.EXRlog") Else LogFileName = IO.Path.ChangeExtension(FilePath, "EXRlog")
            ' LogFileName is set on the previous line by swapping the extension, so C:\m\Tower.EXR
            ' logs to C:\m\Tower.EXRlog.
            OpenLogFile(AutoDeskModel, FilePath, "imported as new Revit project")

            OpenXMLFile()

            ' The status form is shown modelessly so Execute keeps running; Refresh forces it to
            ' paint, because the thread stays busy with the import and would not repaint it
            ' otherwise.
            StatusForm = New ETABsExportNewModelForm
            StatusForm.Text = "Import from ETABS/SAFE/SAP2000 as new Revit Project..."
            StatusForm.Show()
            StatusForm.BringToFront()
            StatusForm.lbl.Text = "Initializing..."
            StatusForm.Refresh()

            '#########################################################################
            'Create transaction group
            '#########################################################################
            Using tg As New TransactionGroup(commandData.Application.ActiveUIDocument.Document)

                ' The status form caption doubles as the transaction name, which is what appears
                ' in Revit's undo list.
                Dim TransactionName As String = StatusForm.Text
                ' Start returns a status rather than throwing, so anything other than Started,
                ' such as on a read-only project, is reported and the command cancels before any
                ' change is made.
                OK = (tg.Start(TransactionName) = TransactionStatus.Started)
                If Not OK Then
                    MsgBox("CydeRen was unable to create a transaction." & vbNewLine & _
                           "Is the project read only?")
                    WrapUpEXRImport()
                    Return Result.Cancelled
                End If

                OK = ImportInitialize(AutoDeskModel)
                If OK = False Then
                    WrapUpEXRImport()
                    Return Result.Failed
                End If
                ' The suffix is appended without a space, giving "Import from ETABS/SAFE/SAP2000
                ' as new Revit Project...1/2".
                TransactionName = StatusForm.Text & "1/2"
                Dim t As New Transaction(commandData.Application.ActiveUIDocument.Document, TransactionName)
                ' The variable t is reassigned several times below, so the Catch always disposes
                ' whichever transaction is current at the time of the failure.
                Try
                t.Start()

                'The intial version of each shared parameter is saved to User/appdata/local/Autodesk/Revit/Addins/2016
                'Once a project is opened, this code needs to be executed so that Revit will use the new version
                'Normally, the initial version should work but if you are adding new shared parameters, you will need to
                'Create a new version and provide that to users
                Dim sSuccess = CreateSharedparameterFile()
                ' A failed shared parameter file only warns; answering No disposes the started
                ' transaction, which discards its changes, and the Using then disposes the group.
                If sSuccess = False Then
                    If MsgBox("CydeRen was unable to create a shared parameters file." & vbNewLine & _
                        "This file is required for subseqent incremental imports." & vbNewLine & _
                        "Proceed anyway?", MsgBoxStyle.YesNo) = MsgBoxResult.No Then
                        t.Dispose()
                        WrapUpEXRImport()
                        Return Result.Cancelled
                    End If
                End If

                ' The stages run in a fixed order: materials, floor decks and sections, wall
                ' sections, then frame sections. Each stage is preceded by an XML entry numbered 1
                ' to 4.
                XMLMainElementAdd("Add-New-Material", "1", 0, Nothing, Nothing)
                ImportAddZENLELIXMaterial(AutoDeskModel, True)

                XMLMainElementAdd("Add-New-FloorSection", "2", 0, Nothing, Nothing)
                ImportGetZENLELIXFloorCompositeDecks(AutoDeskModel)
                ImportGetZENLELIXFloorSections(AutoDeskModel, False)

                XMLMainElementAdd("Add-New-WallSection", "3", 0, Nothing, Nothing)
                ImportGetZENLELIXWallSections(AutoDeskModel, False)

                XMLMainElementAdd("Add-New-FrameSection", "4", 0, Nothing, Nothing)
                ' The three case-insensitive dictionaries are filled by ImportGetZENLELIXSections
                ' and read again when families are created, so keys differing only in case, such
                ' as W12X26 and w12x26, share one entry.
                Dim RevitColumnSections As New SortedDictionary(Of String, rvtSection)(StringComparer.OrdinalIgnoreCase)
                Dim RevitBeamSections As New SortedDictionary(Of String, rvtSection)(StringComparer.OrdinalIgnoreCase)
                Dim RevitBraceSections As New SortedDictionary(Of String, rvtSection)(StringComparer.OrdinalIgnoreCase)
                ImportGetZENLELIXSections(AutoDeskModel, RevitColumnSections, RevitBeamSections, RevitBraceSections, Nothing)

                ' The element ids collected here are handed to the selection form as mAllElements.
                Dim CollectorAll As ICollection(Of ElementId) = GetAllElements(False)

                '######################################################################################
                'Get Revit Family Name and Type assigned to ZenleLix Sections being imported
                '######################################################################################
                Dim frmUpdate As New frmUpdate
                frmUpdate.m_AutoDeskModel = AutoDeskModel
                ' The form is put in new-project mode; its selection checkbox is hidden and the
                ' selected list starts empty, because nothing in the project is selected for this
                ' import.
                frmUpdate.mAddingEtabsModelAsNewRevitModel = True
                frmUpdate.gbxObjects.Text = "Select Objects"
                frmUpdate.Text = "Import to Create New Revit Project from ETABS/SAFE/SAP2000"
                frmUpdate.chkSelection.Visible = False
                frmUpdate.mAllElements = CollectorAll
                frmUpdate.mSelectedElements = New List(Of ElementId)

                'Keep previous section choices as default choices on the form
                frmUpdate.mSelectedColumnTypes = SelectedColumnTypes
                frmUpdate.mSelectedBeamTypes = SelectedBeamTypes
                frmUpdate.mSelectedBraceTypes = SelectedBraceTypes
                frmUpdate.mSelectedPrecastSlabBeamTypes = Nothing
                ' ShowDialog blocks until the form closes; cancellation is signalled through the
                ' global FormCancelled rather than the dialog result.
                frmUpdate.ShowDialog()

                If FormCancelled Then
                    t.Dispose()
                    WrapUpEXRImport()
                    Return Result.Cancelled
                End If

                'Retrieve new selection
                SelectedColumnTypes = New SortedDictionary(Of String, PairStrings)(frmUpdate.mSelectedColumnTypes, StringComparer.OrdinalIgnoreCase)
                ' Each of the three choices is copied into a new SortedDictionary with the
                ' ignore-case comparer, so the globals do not share the form's dictionary
                ' instances and keep case-insensitive lookup.
                SelectedBeamTypes = New SortedDictionary(Of String, PairStrings)(frmUpdate.mSelectedBeamTypes, StringComparer.OrdinalIgnoreCase)
                SelectedBraceTypes = New SortedDictionary(Of String, PairStrings)(frmUpdate.mSelectedBraceTypes, StringComparer.OrdinalIgnoreCase)

                '######################################################################################
                'Create the new level names
                '######################################################################################
                'Index of first story starts with one
                'Index of the top story = NumberOfRevitLevels+1
                'Index of base story = 1=NumberOfRevitLevels+1-NumberOfStories
                If AutoDeskModel.NumberRevitLevels > 0 Then
                    ' ReDim without Preserve discards the old contents and sizes the array 0 to N,
                    ' so 5 levels give 6 slots; the zero case still gets slots 0 and 1.
                    ReDim AutoDeskModel.StoryObjectNo(AutoDeskModel.NumberRevitLevels)
                Else
                    ReDim AutoDeskModel.StoryObjectNo(1) '0,1
                End If
                ' Levels are created before sections, grids, framing, floors and walls.
                ImportAddZENLELIXLevel(AutoDeskModel.NumberRevitLevels, AutoDeskModel.RevitLevels)

                '######################################################################################
                'Create the new families from sections in the ETABs model
                '######################################################################################
                If ImportFrames = True Then
                    ' Families are built from the section dictionaries filled earlier, and only
                    ' when frames are being imported.
                    ImportAddZENLELIXSections(RevitColumnSections, RevitBeamSections, RevitBraceSections, Nothing)
                End If

                '######################################################################################
                'Create the new grids from grids in the ETABS model
                '######################################################################################
                Dim GridIDs As List(Of ElementId) = Nothing
                If ImportGrids = True Then
                    ' GridIDs stays Nothing when grids are skipped, and the second transaction
                    ' tests for exactly that.
                    GridIDs = ImportAddZENLELIXGrid(AutoDeskModel.NumberRevitGrids, AutoDeskModel.RevitGrids, AutoDeskModel.RevitArcs)
                End If

                '######################################################################################
                'Create new framing and determine the beams and braces
                '######################################################################################
                Dim MapBraceReleases As New SortedDictionary(Of Integer, ElementId)
                If ImportFrames = True Then
                    ' The returned map is kept until after regeneration, when
                    ' AdjustNewBraceReleases uses it; it stays empty when frames are skipped.
                    MapBraceReleases = ImportAddZENLELIXLines(AutoDeskModel)
                End If

                '######################################################################################
                'Create the new floors from floors in the ETABs model
                '######################################################################################
                Dim frmFloorOpenings As SortedDictionary(Of Integer, ElementId) = Nothing

                If ImportFloors = True Then
                    ' The floor openings map is held for the second transaction; it is only read
                    ' there when ImportFloors is also True, so Nothing is never passed on.
                    frmFloorOpenings = ImportAddZENLELIXFloor(AutoDeskModel, AutoDeskModel.NumberRevitFloors, AutoDeskModel.RevitFloors, AutoDeskModel.RevitArcs)
                End If

                '######################################################################################
                'Create the new walls from walls in the ETABs model
                '######################################################################################
                Dim frmWallOpenings As SortedDictionary(Of Integer, ElementId) = Nothing

                If ImportWalls = True Then
                    ' Wall openings follow the same pattern as floors and are cut in the second
                    ' transaction.
                    frmWallOpenings = ImportAddZENLELIXWall(AutoDeskModel, AutoDeskModel.NumberRevitWalls, AutoDeskModel.RevitWalls, AutoDeskModel.RevitArcs)
                End If

                '######################################################################################
                'Create the new loadcases from load cases in the ETABs model
                '######################################################################################
                If AutoDeskModel.NumberRevitLoadCases > 0 Then
                    ' Same 0 to N sizing as the level array, with slots 0 and 1 when there are no
                    ' load cases.
                    ReDim AutoDeskModel.LoadCaseObjectNo(AutoDeskModel.NumberRevitLoadCases)
                Else
                    ReDim AutoDeskModel.LoadCaseObjectNo(1) '0,1
                End If

                'Instead of reloading load cases from ETABS which may be slow, we could add logic in UpdateLoadCasesToRevitApplication to not process RevitLoadCaseSelfWeight
                'But this would be likely confusing.
                Dim ChangedLoadCases = UpdateLoadCasesToRevitApplication((AutoDeskModel), 0, False)
                ' The parentheses turn AutoDeskModel into an expression, so if the parameter is
                ' ByRef the callee gets a temporary and cannot reassign this variable. The set
                ' returned by the update call just before is passed in here, so that call must run
                ' first.
                AddNewLoadCases((AutoDeskModel), -1, ChangedLoadCases)

                'Start Load combinations#################################################
                If ImportLoadCombos = True Then
                    If AutoDeskModel.NumberRevitLoadCombos > 0 Then
                        ReDim AutoDeskModel.LoadComboObjectNo(AutoDeskModel.NumberRevitLoadCombos)
                    Else
                        ReDim AutoDeskModel.LoadComboObjectNo(1) '0,1
                    End If

                    Dim ChangedLoadCombos As New SortedSet(Of Integer)
                    ChangedLoadCombos = UpdateLoadCombosToRevitApplication((AutoDeskModel), 0, False)
                    ' Combinations follow the same update-then-add order as load cases, using the
                    ' changed indices returned by UpdateLoadCombosToRevitApplication.
                    AddNewLoadCombos((AutoDeskModel), -1, ChangedLoadCombos)
                End If

                '######################################################################################
                'Create the new load patterns from load patterns in the ETABs model
                '######################################################################################
                If ImportPointLoads = True Or ImportLineLoads = True Or ImportAreaLoads = True Then
                    ' The adjustment runs once for all three load kinds, before any of them is
                    ' created, whenever at least one kind is enabled.
                    AdjustLoadsBeforeCreationInRevit(AutoDeskModel.NumberRevitPointLoads, AutoDeskModel.RevitPointLoads, AutoDeskModel.NumberRevitLineLoads, AutoDeskModel.RevitLineLoads, AutoDeskModel.NumberRevitAreaLoads, AutoDeskModel.RevitAreaLoads)
                End If

                If ImportPointLoads = True Then
                    If AutoDeskModel.NumberRevitPointLoads > 0 Then
                        ' Same 0 to N sizing, with slots 0 and 1 when there are no point loads.
                        ReDim AutoDeskModel.PointLoadObjectNo(AutoDeskModel.NumberRevitPointLoads)
                    Else
                        ReDim AutoDeskModel.PointLoadObjectNo(1)
                    End If
                    ImportAddZENLELIXPointLoads(AutoDeskModel.NumberRevitPointLoads, AutoDeskModel.RevitPointLoads)
                End If

                If ImportLineLoads = True Then
                    If AutoDeskModel.NumberRevitLineLoads > 0 Then
                        ' Same 0 to N sizing, with slots 0 and 1 when there are no line loads.
                        ReDim AutoDeskModel.LineLoadObjectNo(AutoDeskModel.NumberRevitLineLoads)
                    Else
                        ReDim AutoDeskModel.LineLoadObjectNo(1)
                    End If
                    ImportAddZENLELIXLineLoads(AutoDeskModel.NumberRevitLineLoads, AutoDeskModel.RevitLineLoads)
                End If

                If ImportAreaLoads = True Then
                    If AutoDeskModel.NumberRevitAreaLoads > 0 Then
                        ' Same 0 to N sizing, with slots 0 and 1 when there are no area loads.
                        ReDim AutoDeskModel.AreaLoadObjectNo(AutoDeskModel.NumberRevitAreaLoads)
                    Else
                        ReDim AutoDeskModel.AreaLoadObjectNo(1)
                    End If
                    ImportAddZENLELIXAreaLoads(AutoDeskModel.NumberRevitAreaLoads, AutoDeskModel.RevitAreaLoads, AutoDeskModel.RevitArcs)
                End If


                ' The first phase is committed and the document regenerated in its own
                ' transaction, so the second phase works on up-to-date geometry of the new
                ' elements.
                t.Commit()
                t = New Transaction(commandData.Application.ActiveUIDocument.Document, "Regenerate 1/2")
                t.Start()

                commandData.Application.ActiveUIDocument.Document.Regenerate()
                t.Commit()

                ' The second phase is named with the suffix "2/2" and holds the steps that depend
                ' on the regenerated elements.
                TransactionName = StatusForm.Text & "2/2"
                t = New Transaction(commandData.Application.ActiveUIDocument.Document, TransactionName)
                t.Start()

                If GridIDs IsNot Nothing Then
                    'Assume that some 3D views may already exist with large extents
                    MaximimizeNewGrids3DExtents(GridIDs)
                End If

                'Adjust new brace releases
                If ImportFrames = True Then
                    ' The brace map returned while the framing was created is consumed here.
                    AdjustNewBraceReleases(AutoDeskModel, MapBraceReleases)
                End If

                '#########################################################################
                ' Cut floor openings
                '#########################################################################
                If ImportFloors = True And ImportOpenings = True Then
                    ' Openings are cut only when both the element type and openings are enabled,
                    ' using the map returned when the floors were created.
                    ImportAddZENLELIXFloorOpenings(AutoDeskModel.NumberRevitFloors, AutoDeskModel.RevitFloors, frmFloorOpenings)
                End If

                '#########################################################################
                ' Cut wall openings (part 2)
                '#########################################################################
                If ImportWalls = True And ImportOpenings = True Then
                    ImportAddZENLELIXWallOpenings(AutoDeskModel.NumberRevitWalls, AutoDeskModel.RevitWalls, frmWallOpenings)
                End If

                ' The status form is closed and the global cleared before the completion message,
                ' so it is not left on screen.
                StatusForm.Close()
                StatusForm.Dispose()
                StatusForm = Nothing

                ' The message box blocks while t is still open, so the commit happens only after
                ' the user dismisses it.
                MsgBox("Data transfer complete.")

                t.Commit()

                WrapUpEXRImport()

                '####################################################################################
                'Start new transaction
                t = New Transaction(commandData.Application.ActiveUIDocument.Document, "Regenerate 2/2")
                t.Start()
                commandData.Application.ActiveUIDocument.Document.Regenerate()

                t.Commit()
                ' This is reached only when every inner transaction committed; leaving the Using
                ' without this call rolls the whole group back.
                tg.Commit()
                Catch
                    ' Disposing a started transaction rolls it back before the group is disposed.
                    t.Dispose()
                    ' Rethrowing hands the error to the outer Catch, which logs it and returns
                    ' Failed.
                    Throw
                End Try
            End Using

            ' This runs only on the success path, after the transaction group has been disposed.
            GC.Collect()
            GC.WaitForPendingFinalizers()

        Catch ex As Exception
            ' The exception text goes both to the warning log and to the ByRef message, which
            ' Revit shows to the user when Failed is returned.
            AddWarning(ex.Message, 0, "create new Revit project")
            WrapUpEXRImport()
            message = ex.Message
            Return Result.Failed
        End Try

        Return Result.Succeeded

    End Function
End Class
