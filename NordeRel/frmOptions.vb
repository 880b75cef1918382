Imports Autodesk.Revit.DB

''' <summary>
''' Export options. The caller sets mAllElements, mSelectedElements and chkSelection before
''' showing it; OK sets the Export flags, DoRevitSelectedItemsOnly and the MaxRevit counts.
''' </summary>
Friend Class frmOptions

    Friend mAllElements As ICollection(Of ElementId)
    Friend mSelectedElements As ICollection(Of ElementId)

    Private Sub frmOptions_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        CenterForm(Me)
    End Sub

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        ExportWalls = chkWalls.Checked
        ExportGrids = chkGrids.Checked
        ExportFrames = chkFrames.Checked
        ExportFloors = chkFloors.Checked
        ExportFootings = chkFootings.Checked
        ExportLoadCombos = chkLoadCombos.Checked
        ExportPointLoads = chkPointLoads.Checked
        ExportLineLoads = chkLineLoads.Checked
        ExportAreaLoads = chkAreaLoads.Checked
        DoRevitSelectedItemsOnly = chkSelection.Checked

        ' The storage arrays are sized from these counts, taken over the whole project: a selection-only
        ' export to a new model also takes every level and load case.
        Dim noOpenings, noColumns, noBeams, noBraces As Integer
        FindNumberOfEntities(mAllElements,
                             MaxRevitLevels, MaxRevitGrids, MaxRevitWalls, MaxRevitFloors, noOpenings,
                             MaxRevitLines, noColumns, noBeams, noBraces, MaxRevitFootings,
                             MaxRevitLoadCases, MaxRevitLoadCombos, MaxRevitPointLoads,
                             MaxRevitLineLoads, MaxRevitAreaLoads, MaxRevitMaterials)
        ' Openings are stored with the floors.
        MaxRevitFloors += noOpenings
        DoFormOK(Me)
    End Sub

    Private Sub cmdAbout_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdAbout.Click
        LoadAboutForm()
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Closing the form any way but OK cancels; DoFormOK clears the flag after the close.
    ''' </summary>
    Private Sub frmOptions_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles Me.FormClosed
        SetFormCancelled(True)
    End Sub
End Class
