' Exports the open Revit project to a binary .EXR file for ETABS, SAFE or SAP2000, either to
' update an existing model or, where UpdateEtabsModel is overridden, to create a new one. The
' command gathers every element and the current selection, then lets frmOptions choose the scope.
' Inside a transaction group, FrmStatus collects the model data into the global RevitProject
' arrays. It then asks for the output file, copies those arrays into an S_AutoDeskModel and writes
' it in one binary save. Module-level state ties the steps together: FormCancelled,
' DoRevitSelectedItemsOnly, LogFileName and the collected arrays. Once the log and XML files are
' open, each exit closes them before releasing the licence.
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.DB
Imports System.IO

<System.Runtime.InteropServices.Guid("C3BC807D-0BEA-4971-B69B-B49796120995"), _
    Autodesk.Revit.Attributes.TransactionAttribute(Autodesk.Revit.Attributes.TransactionMode.Manual), _
    Autodesk.Revit.Attributes.RegenerationAttribute(Autodesk.Revit.Attributes.RegenerationOption.Manual)> _
Public Class ExportEtabsCommand
    Implements IExternalCommand

    ''' <summary>True: export to update an existing model; ExportNewEtabsCommand exports to create a new one.</summary>
    Protected Overridable ReadOnly Property UpdateEtabsModel As Boolean
        Get
            ' Drives the dialog titles, the log wording and the IsUpdatingETABSModel flag written
            ' to the file.
            Return True
        End Get
    End Property

    Public Function Execute( _
                ByVal commandData As Autodesk.Revit.UI.ExternalCommandData, _
                ByRef message As String, _
                ByVal unused As Autodesk.Revit.DB.ElementSet _
                ) As Autodesk.Revit.UI.Result _
            Implements Autodesk.Revit.UI.IExternalCommand.Execute

        Try
            ' These flags are module-level and outlive a single run, so they are cleared before
            ' any form can set them.
            SharedFileDefined = False
            FormCancelled = False

            Dim AutoDeskModel As S_AutoDeskModel
            Dim docPath As String
            Dim AllElements As ICollection(Of ElementId)
            Dim SelectedElements As ICollection(Of ElementId)
            Dim HasSelection As Boolean
            Dim EXRFileName As String
            Dim FileNo As Integer
            Dim Title As String = If(UpdateEtabsModel, "Export to Update Existing ETABS SAFE or SAP2000 Model", "Export to Create New ETABS SAFE or SAP2000 Model")

            SetRevitApplication(commandData.Application)
            If (Not CheckMatchingRevitVersion(commandData)) Then Return Autodesk.Revit.UI.Result.Failed
            If (Not InitializeInternationalToEnglishFamilyAndParameterDictionary()) Then Return Autodesk.Revit.UI.Result.Failed

            InitializeLevel()

            AutoDeskModel = New S_AutoDeskModel
            AutoDeskModel.Initialize()

            docPath = commandData.Application.ActiveUIDocument.Document.PathName
            ' The call with False gives the whole project; the call with True below is treated as
            ' the current selection, since its count decides HasSelection.
            AllElements = GetAllElements(False)
            If AllElements Is Nothing Then
                MsgBox("Unable to retrieve Revit project elements.")
                ReleaseLicense()
                Return Autodesk.Revit.UI.Result.Failed
            End If

            SelectedElements = GetAllElements(True)
            If SelectedElements Is Nothing Then
                MsgBox("Unable to retrieve Revit project elements.")
                ReleaseLicense()
                Return Autodesk.Revit.UI.Result.Failed
            End If

            ' An empty selection forces a whole-project export, and the selection checkbox is then
            ' disabled so it cannot be turned on.
            HasSelection = SelectedElements.Count > 0
            DoRevitSelectedItemsOnly = HasSelection

            Try
                Using m_TransGroup As New TransactionGroup(commandData.Application.ActiveUIDocument.Document)

                    ' A failed start usually means the document cannot be modified, so the command
                    ' stops before any form is shown.
                    If m_TransGroup.Start("Starting export to .EXR file") <> TransactionStatus.Started Then
                        MsgBox("CydeRen was unable to create a transaction." & vbCrLf & _
                            "Is the project read only?")
                        ReleaseLicense()
                        Return Autodesk.Revit.UI.Result.Failed
                    End If

                    Dim sTransName As String = "Starting Autodesk REX API"
                    Dim t As New Transaction(commandData.Application.ActiveUIDocument.Document, sTransName)
                    t.Start()

                    ' The options form reports back only through globals: FormCancelled on cancel
                    ' and DoRevitSelectedItemsOnly for the chosen scope.
                    oForm = New frmOptions
                    oForm.Text = Title
                    oForm.mAllElements = AllElements
                    oForm.mSelectedElements = SelectedElements
                    oForm.chkSelection.Checked = DoRevitSelectedItemsOnly
                    oForm.chkSelection.Enabled = HasSelection
                    oForm.ShowDialog()
                    oForm.Dispose()
                    ' Cancelling here happens before the log and XML files are opened, so only the
                    ' licence is released and the started transaction is disposed, which rolls it
                    ' back.
                    If FormCancelled Then
                        ReleaseLicense()
                        t.Dispose()
                        Return Autodesk.Revit.UI.Result.Cancelled
                    End If

                    ' An unsaved document has an empty PathName, so the log goes to the temp
                    ' folder. Otherwise it sits beside the project with the extension swapped, so
                    ' Tower.rvt gives Tower.EXRlog.
                    If (docPath = "") Then
                        LogFileName = IO.Path.Combine(GetTempPath(), "CydeRen.EXRlog")
                    Else
                        LogFileName = IO.Path.ChangeExtension(docPath, "EXRlog")
                    End If
                    OpenLogFile(Nothing, docPath, If(UpdateEtabsModel, "exported to update", "exported to create new") & " ETABS, SAFE, or SAP20000 model")

                    OpenXMLFile()

                    sForm = New FrmStatus
                    sForm.mDoingImport = False
                    sForm.mUpdateEtabsModel = UpdateEtabsModel
                    ' The status form walks either the selection or all elements, following the
                    ' scope left in DoRevitSelectedItemsOnly by the options form.
                    sForm.mElements = If(DoRevitSelectedItemsOnly, SelectedElements, AllElements)
                    sForm.m_AutodeskModel = AutoDeskModel
                    sForm.Text = Title
                    sForm.ShowDialog()
                    sForm.Dispose()
                    ' The log and XML files are open by now, so a cancel here closes both, writing
                    ' the buffered XML elements first.
                    If FormCancelled Then
                        CloseLogFile()
                        WriteXMLElements()
                        CloseXMLFile()
                        ReleaseLicense()
                        Return Autodesk.Revit.UI.Result.Cancelled
                    End If

                    ' Force values are converted to kips and feet before the transaction is
                    ' committed and before they are copied into the model below.
                    ConvertForceUnitsToKipAndFt()
                    t.Commit()
                End Using
            Catch ex As Exception
                MsgBox(ex.Message)
                ReleaseLicense()
                Return Autodesk.Revit.UI.Result.Failed
            End Try

            ' An empty name means the save dialog was dismissed, so the command cancels after
            ' closing the log and XML files.
            EXRFileName = SetExportEXRDialog(docPath)
            If (EXRFileName = "") Then
                CloseLogFile()
                WriteXMLElements()
                CloseXMLFile()
                ReleaseLicense()
                Return Autodesk.Revit.UI.Result.Cancelled
            End If

            AutoDeskModel.VersionNo = 3
            AutoDeskModel.Version = "2019.0"
            ' VB's CInt(True) is -1, so these literals store True; the two CInt lines below give
            ' -1 or 0 the same way.
            AutoDeskModel.IsRevitModelAvailable = -1
            AutoDeskModel.ModelAvailable = -1
            AutoDeskModel.IsUpdatingETABSModel = CInt(UpdateEtabsModel)
            AutoDeskModel.SelectedObjectOnly = CInt(DoRevitSelectedItemsOnly)

            ' When the project has no Units object, the force display unit defaults to kips; it is
            ' stored with the level data.
            Dim ProjectUnits As Units = pApplication.ActiveUIDocument.Document.GetUnits()
            Dim ForceUnits As DisplayUnitType = DisplayUnitType.DUT_KIPS
            If ProjectUnits IsNot Nothing Then
                ForceUnits = ProjectUnits.GetFormatOptions(UnitType.UT_Force).DisplayUnits
            End If

            Dim docTitle As String = commandData.Application.ActiveUIDocument.Document.Title
            ' Each setter takes a count together with the matching global array filled while
            ' FrmStatus ran.
            AutoDeskModel.SetRevitLevels(NumberRevitProjectLevels, RevitProjectLevels, ForceUnits, docTitle)
            AutoDeskModel.SetRevitLines(NumberRevitProjectLines, RevitProjectLines)
            AutoDeskModel.SetRevitWalls(NumberRevitProjectWalls, RevitProjectWalls)
            AutoDeskModel.SetRevitGrids(NumberRevitProjectGrids, RevitProjectGrids)
            AutoDeskModel.SetRevitFloors(NumberRevitProjectFloors, RevitProjectFloors)
            AutoDeskModel.SetRevitFootings(NumberRevitProjectFootings, RevitProjectFootings)
            AutoDeskModel.SetRevitArcs(NumberRevitProjectArcs, RevitProjectArcs)
            AutoDeskModel.SetRevitMaterials(NumberRevitProjectMaterials, RevitProjectMaterials)
            AutoDeskModel.SetRevitLoadCases(NumberRevitProjectLoadCases, RevitProjectLoadCases)
            AutoDeskModel.SetRevitLoadCombos(NumberRevitProjectLoadCombos, RevitProjectLoadCombos)
            AutoDeskModel.SetRevitPointLoads(NumberRevitProjectPointLoads, RevitProjectPointLoads)
            AutoDeskModel.SetRevitLineLoads(NumberRevitProjectLineLoads, RevitProjectLineLoads)
            AutoDeskModel.SetRevitAreaLoads(NumberRevitProjectAreaLoads, RevitProjectAreaLoads)

            ' FreeFile returns an unused file number; LockWrite keeps other processes from writing
            ' while the model is saved, and the file is closed straight after.
            FileNo = FreeFile()
            FileOpen(FileNo, EXRFileName, OpenMode.Binary, OpenAccess.ReadWrite, OpenShare.LockWrite)
            SaveAutoDeskModel(AutoDeskModel, FileNo)
            FileClose(FileNo)

            ' On success the log is closed, the buffered XML elements are written, the XML file is
            ' closed and the licence is released, in that order.
            CloseLogFile()
            WriteXMLElements()
            CloseXMLFile()
            ReleaseLicense()
            Return Autodesk.Revit.UI.Result.Succeeded

        Catch ex As Exception
            ' The outer handler still closes the log and XML files and releases the licence.
            OverAllGlobalError(ex, If(UpdateEtabsModel, "update", "create new") & " ETABS SAFE or SAP2000 model")
            CloseLogFile()
            WriteXMLElements()
            CloseXMLFile()
            ReleaseLicense()
            ' Revit shows this text to the user when Failed is returned.
            message = ex.Message
            Return Autodesk.Revit.UI.Result.Failed
        End Try

    End Function

End Class
