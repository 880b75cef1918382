' Reads an .EXR file into an S_AutoDeskModel and updates the open Revit project from it. After
' choosing where the shared parameters file lives and loading the model, it opens the log and XML
' files and works inside one transaction group. A first transaction creates the shared parameters
' file, materials, floor, deck and wall sections, and reads frame sections into four dictionaries.
' frmUpdate then lets the user map types, and a second transaction adds the frame sections if
' ImportFrames is set. FrmStatus does the remaining import before the group is committed.
' WrapUpEXRImport is the cleanup on most exits once the file has loaded.
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Structure
Imports System.IO
Imports Autodesk.Revit.UI.Selection

<Autodesk.Revit.Attributes.RegenerationAttribute(Autodesk.Revit.Attributes.RegenerationOption.Manual _
    ), Autodesk.Revit.Attributes.TransactionAttribute(Autodesk.Revit.Attributes.TransactionMode.Manual _
        ), System.Runtime.InteropServices.Guid("ECC8D01F-5175-4b9e-85BB-F7290E639050")> Public Class _
    UpdateRevitFromEtabsCommand : Implements IExternalCommand

    Public Function Execute( _
                ByVal commandData As Autodesk.Revit.UI.ExternalCommandData, _
                ByRef message As String, _
                ByVal unused As Autodesk.Revit.DB.ElementSet _
                ) As Autodesk.Revit.UI.Result _
            Implements Autodesk.Revit.UI.IExternalCommand.Execute

        Try
            SharedFileDefined = False

            FormCancelled = False
            SetRevitApplication(commandData.Application)
            If (Not CheckMatchingRevitVersion(commandData)) Then Return Autodesk.Revit.UI.Result.Failed
            If (Not InitializeInternationalToEnglishFamilyAndParameterDictionary()) Then Return Autodesk.Revit.UI.Result.Failed

            InitializeLevel()

            ' The update import starts with whole-project scope; DoRevitSelectedItemsOnly is read
            ' again later when the status form is set up.
            DoRevitSelectedItemsOnly = False

            Dim docPath As String = commandData.Application.ActiveUIDocument.Document.PathName
            ' Taken with True, this list is handed on as the selection, both to frmUpdate and to
            ' the status form.
            Dim AllElements As ICollection(Of ElementId) = GetAllElements(True)
            If AllElements Is Nothing Then
                MsgBox("Unable to retrieve Revit project elements.")
                ReleaseLicense()
                Return Autodesk.Revit.UI.Result.Failed
            End If

            Dim EXRFileName As String = modGlobal.ImportEXRDialog(docPath)
            If (EXRFileName = "") Then
                ReleaseLicense()
                Return Autodesk.Revit.UI.Result.Cancelled
            ElseIf (Len(EXRFileName) > 4) Then
                ' The last four characters, normally ".exr", are dropped, so Tower.exr gives
                ' TowerSharedParametersFile.txt. A name of four characters or fewer falls back to
                ' the DLL folder.
                SharedParametersFileName = Mid$(EXRFileName, 1, Len(EXRFileName) - 4) & "SharedParametersFile.txt"
            Else
                SharedParametersFileName = GetThisDLLPath() & "\SharedParametersFile.txt"
            End If
            'if Revit already has an existing shared parameters file, use it instead
            If (Not String.IsNullOrEmpty(commandData.Application.Application.SharedParametersFilename)) Then
                If (File.Exists(commandData.Application.Application.SharedParametersFilename)) Then SharedParametersFileName = commandData.Application.Application.SharedParametersFilename
            End If

            Dim AutoDeskModel As New S_AutoDeskModel
            Dim FileNo As Integer

            ' If OpenAutoDeskModel returns False, the command cancels before the log is opened, so
            ' only the licence has to be released.
            FileNo = FreeFile()
            FileOpen(FileNo, EXRFileName, OpenMode.Binary, OpenAccess.ReadWrite, OpenShare.LockWrite)
            Dim Ret As Boolean = OpenAutoDeskModel(AutoDeskModel, FileNo)
            FileClose(FileNo)
            If (Not Ret) Then
                ReleaseLicense()
                Return Autodesk.Revit.UI.Result.Cancelled
            End If

            ' Uses the same log naming as the export: the temp folder for an unsaved project,
            ' otherwise the project path with the EXRlog extension.
            If (docPath = "") Then
                LogFileName = IO.Path.Combine(GetTempPath(), "CydeRen.EXRlog")
            Else
                LogFileName = IO.Path.ChangeExtension(docPath, "EXRlog")
            End If
            OpenLogFile(AutoDeskModel, EXRFileName, "imported to update Revit project")

            OpenXMLFile()

            Using m_TransGroup As New TransactionGroup(commandData.Application.ActiveUIDocument.Document)

                Dim sTransName As String = "Import from ETABS SAFE or SAP2000 to update Revit Project..."
                Dim t_Start As TransactionStatus = m_TransGroup.Start(sTransName)
                ' Nothing in the document has changed yet, so wrapping up and cancelling is
                ' enough.
                If t_Start <> TransactionStatus.Started Then
                    MsgBox("CydeRen was unable to create a transaction." & vbCrLf & _
                        "Is the project read only?")
                    WrapUpEXRImport()
                    Return Autodesk.Revit.UI.Result.Cancelled
                End If

                ' The modeless progress form is painted now with Refresh so its label shows during
                ' the long ImportInitialize call.
                StatusForm = New ETABsExportNewModelForm
                StatusForm.Text = sTransName
                StatusForm.Show()
                StatusForm.BringToFront()
                StatusForm.lbl.Text = "Initializing..."
                StatusForm.Refresh()

                'get the materials first
                If (Not ImportInitialize(AutoDeskModel)) Then
                    ' Materials must be read before any section that refers to them; if that
                    ' fails, the import ends with Failed.
                    WrapUpEXRImport()
                    Return Autodesk.Revit.UI.Result.Failed
                End If

                Dim sTransName2 As String = StatusForm.Text
                ' The suffix is appended with no space, so the name ends in "...Project...1/2".
                sTransName2 = sTransName2 & "1/2"
                Dim t As New Transaction(commandData.Application.ActiveUIDocument.Document, sTransName2)
                Try
                t.Start()
                ' Declining at the prompt disposes the started transaction, rolling it back, and
                ' the uncommitted group is rolled back when disposed at End Using.
                If (Not CreateSharedparameterFile()) Then
                    If (MsgBox("CydeRen was unable to create a shared parameters file." & vbCrLf & _
                        "This file is required for subseqent incremental imports." & vbCrLf & _
                        "Proceed anyway?", vbYesNo) = vbNo) Then
                        t.Dispose()
                        WrapUpEXRImport()
                        Return Autodesk.Revit.UI.Result.Cancelled
                    End If
                End If

                ' Each stage is tagged in the XML output with a step number; step 4 is written
                ' twice, once when sections are read and once before they are added.
                XMLMainElementAdd("Add-New-Material", "1")

                ImportAddZENLELIXMaterial(AutoDeskModel, False)

                XMLMainElementAdd("Add-New-FloorSection", "2")
                ImportGetZENLELIXFloorSections(AutoDeskModel, True)

                ImportGetZENLELIXFloorCompositeDecks(AutoDeskModel)

                XMLMainElementAdd("Add-New-WallSection", "3")
                ImportGetZENLELIXWallSections(AutoDeskModel, True)

                XMLMainElementAdd("Add-New-FrameSection", "4")
                ' The four sorted dictionaries are keyed by section name without regard to case,
                ' so "W12X26" and "w12x26" share one entry. They are filled now and only turned
                ' into Revit types after the user's mapping.
                Dim ColumnSections As New SortedDictionary(Of String, rvtSection)(StringComparer.OrdinalIgnoreCase)
                Dim BeamSections As New SortedDictionary(Of String, rvtSection)(StringComparer.OrdinalIgnoreCase)
                Dim BraceSections As New SortedDictionary(Of String, rvtSection)(StringComparer.OrdinalIgnoreCase)
                Dim JoistSections As New SortedDictionary(Of String, rvtSection)(StringComparer.OrdinalIgnoreCase)
                ImportGetZENLELIXSections(AutoDeskModel, ColumnSections, BeamSections, BraceSections, JoistSections)
                ' The first batch is committed before the element list is read again and before
                ' frmUpdate opens.
                t.Commit()
                Dim m_AllElements As ICollection(Of ElementId) = GetAllElements(False)
                StatusForm.Close()

                Dim Form As New frmUpdate
                Form.m_AutoDeskModel = AutoDeskModel
                Form.mAddingEtabsModelAsNewRevitModel = False
                Form.Text = "Import to Update Existing Revit Project from ETABS or SAFE"
                Form.mAllElements = m_AllElements
                Form.mSelectedElements = AllElements
                Form.mSelectedColumnTypes = SelectedColumnTypes
                Form.mSelectedBeamTypes = SelectedBeamTypes
                Form.mSelectedBraceTypes = SelectedBraceTypes
                Form.mSelectedPrecastSlabBeamTypes = SelectedPrecastSlabBeamTypes
                Form.ShowDialog()
                ' t is already committed here, so disposing it undoes nothing. The group, still
                ' uncommitted, is rolled back when End Using disposes it.
                If FormCancelled Then
                    t.Dispose()
                    WrapUpEXRImport()
                    Return Autodesk.Revit.UI.Result.Cancelled
                End If
                ' The form's choices are copied into the globals with a case-insensitive comparer,
                ' so later lookups ignore case whatever comparer the form used.
                SelectedColumnTypes = New SortedDictionary(Of String, PairStrings)(Form.mSelectedColumnTypes, StringComparer.OrdinalIgnoreCase)
                SelectedBeamTypes = New SortedDictionary(Of String, PairStrings)(Form.mSelectedBeamTypes, StringComparer.OrdinalIgnoreCase)
                SelectedBraceTypes = New SortedDictionary(Of String, PairStrings)(Form.mSelectedBraceTypes, StringComparer.OrdinalIgnoreCase)
                SelectedPrecastSlabBeamTypes = New SortedDictionary(Of String, PairStrings)(Form.mSelectedPrecastSlabBeamTypes, StringComparer.OrdinalIgnoreCase)

                XMLMainElementAdd("Add-New-FrameSection", "4")
                ' A second transaction is opened only when ImportFrames is set, and adds the
                ' sections gathered before the mapping dialog.
                If ImportFrames Then
                    sTransName2 = "Add-New-FrameSection"
                    t = New Transaction(commandData.Application.ActiveUIDocument.Document, sTransName2)
                    t.Start()
                    ImportAddZENLELIXSections(ColumnSections, BeamSections, BraceSections, JoistSections)
                    t.Commit()
                End If

                sForm = New FrmStatus
                sForm.mDoingImport = True
                sForm.mUpdateEtabsModel = False
                ' The status form gets the selection only when DoRevitSelectedItemsOnly is set;
                ' otherwise it receives Nothing.
                sForm.mElements = If(DoRevitSelectedItemsOnly, AllElements, Nothing)
                sForm.m_AutodeskModel = AutoDeskModel
                sForm.ShowDialog()
                sForm.Dispose()

                ' The group is committed before FormCancelled is checked, so changes made before a
                ' cancel in the status form stay, although Cancelled is returned.
                m_TransGroup.Commit()
                WrapUpEXRImport()
                If FormCancelled Then
                    m_TransGroup.Dispose()
                    Return Autodesk.Revit.UI.Result.Cancelled
                End If
                Catch
                    ' Disposing a started transaction rolls it back before the group is disposed.
                    t.Dispose()
                    ' Rethrowing passes the error to the outer handler, which reports it, wraps up
                    ' the import and returns Failed.
                    Throw
                End Try
            End Using

            GC.Collect()
            GC.WaitForPendingFinalizers()

            Return Autodesk.Revit.UI.Result.Succeeded

        Catch ex As Exception
            ' Any error from setup, loading or the import ends here; the error is reported and the
            ' import wrapped up before Failed is returned with the message.
            OverAllGlobalError(ex, "update Revit project from ETABS SAFE or SAP2000 model")
            WrapUpEXRImport()
            message = ex.Message
            Return Autodesk.Revit.UI.Result.Failed
        End Try

    End Function

End Class
