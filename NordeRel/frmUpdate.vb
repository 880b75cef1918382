Imports Autodesk.Revit.DB

''' <summary>
''' Import options. The caller sets the members below before showing it; OK sets the Import flags,
''' the meshed-replacement flags, NoEOpenings, DoRevitSelectedItemsOnly and, when updating, the
''' Mapped lists. The section buttons edit the mSelected*Types dictionaries and the floor and wall
''' cross-references in place.
''' </summary>
Friend Class frmUpdate

    Friend m_AutoDeskModel As S_AutoDeskModel
    Friend mAddingEtabsModelAsNewRevitModel As Boolean
    Friend mAllElements As ICollection(Of ElementId)
    Friend mSelectedElements As ICollection(Of ElementId)
    Friend mSelectedColumnTypes As SortedDictionary(Of String, PairStrings)
    Friend mSelectedBeamTypes As SortedDictionary(Of String, PairStrings)
    Friend mSelectedBraceTypes As SortedDictionary(Of String, PairStrings)
    Friend mSelectedPrecastSlabBeamTypes As SortedDictionary(Of String, PairStrings)

    Private Sub frmUpdate_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        CenterForm(Me)
        ' Selection-only needs a selection; geometry, designs and meshed replacement apply only
        ' to an update.
        chkSelection.Enabled = mSelectedElements IsNot Nothing AndAlso mSelectedElements.Count > 0
        gbxUpdate.Visible = Not mAddingEtabsModelAsNewRevitModel
    End Sub

    Private Sub cmdFrameSections_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdFrameSections.Click
        Dim mapForm As New frmFrameMapping
        mapForm.mAddingEtabsModelAsNewRevitModel = mAddingEtabsModelAsNewRevitModel
        mapForm.mSelectedColumnTypes = mSelectedColumnTypes
        mapForm.mSelectedBeamTypes = mSelectedBeamTypes
        mapForm.mSelectedBraceTypes = mSelectedBraceTypes
        mapForm.mSelectedPrecastSlabBeamTypes = mSelectedPrecastSlabBeamTypes
        mapForm.ShowDialog()
        mapForm.Dispose()
    End Sub

    Private Sub cmdFloorSections_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdFloorSections.Click
        Dim mapForm As New frmFloorMapping
        mapForm.mZENLELIXFloorSectionXRefrence = ZENLELIXFloorSectionXRefrence
        mapForm.ShowDialog()
        mapForm.Dispose()
    End Sub

    Private Sub cmdWallSections_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdWallSections.Click
        Dim mapForm As New frmWallMapping
        mapForm.mZENLELIXWallSectionXRefrence = ZENLELIXWallSectionXRefrence
        mapForm.ShowDialog()
        mapForm.Dispose()
    End Sub

    Private Sub cmdAbout_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdAbout.Click
        LoadAboutForm()
    End Sub

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        ImportWalls = chkWalls.Checked
        ImportGrids = chkGrids.Checked
        ImportFrames = chkFrames.Checked
        ImportFloors = chkFloors.Checked
        ImportOpenings = chkOpenings.Checked
        ImportLoadCombos = chkLoadCombos.Checked
        ImportPointLoads = chkPointLoads.Checked
        ImportLineLoads = chkLineLoads.Checked
        ImportAreaLoads = chkAreaLoads.Checked
        ImportGeometry = chkGeometry.Checked
        ImportDesigns = chkDesigns.Checked
        ColumnDeleteAndCreatedETABMeshedOnes = chkColumnMeshed.Checked
        BeamBraceDeleteAndCreatedETABMeshedOnes = chkBeamBraceMeshed.Checked
        FloorDeleteAndCreatedETABMeshedOnes = chkFloorMeshed.Checked
        WallDeleteAndCreatedETABMeshedOnes = chkWallMeshed.Checked
        DoRevitSelectedItemsOnly = chkSelection.Checked

        If Not mAddingEtabsModelAsNewRevitModel Then
            ' Openings in the analysis model: floor and wall entries marked as openings.
            NoEOpenings = 0
            For i As Integer = 1 To m_AutoDeskModel.NumberRevitFloors
                If m_AutoDeskModel.RevitFloors(i).IsOpening Then NoEOpenings += 1
            Next
            For i As Integer = 1 To m_AutoDeskModel.NumberRevitWalls
                If m_AutoDeskModel.RevitWalls(i).isOpeningProp Then NoEOpenings += 1
            Next
            ' These scan the selection when DoRevitSelectedItemsOnly is set, so they run after it.
            GetRevitAndETABSLineMappingList(m_AutoDeskModel)
            GetRevitAndETABSFloorMappingList(m_AutoDeskModel)
            GetRevitAndETABSWallMappingList(m_AutoDeskModel)
        End If
        DoFormOK(Me)
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Closing the form any way but OK cancels; DoFormOK clears the flag after the close. The
    ''' mapping dialogs' OK also clears it, so it is set here, not on load.
    ''' </summary>
    Private Sub frmUpdate_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles Me.FormClosed
        SetFormCancelled(True)
    End Sub
End Class
