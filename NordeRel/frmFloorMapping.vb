' Shows a two-column grid where the user maps each section name in the cross-reference dictionary
' to an available Revit floor type name. On load, FillData builds the combo choices and one row
' per dictionary entry. Edits to the second column write straight back into that same dictionary,
' so the caller must assign it before the form loads and read the result from it afterwards.
' FormLoadingDone stops the change handler from reacting while rows are being filled.
Option Explicit On

Imports System.Windows.Forms

Public Class frmFloorMapping
    ''' <summary>
    ''' Keys are the section names shown in column 0; each value is either the chosen floor type or,
    ''' when a Revit equivalent is to be created, the key itself.
    ''' </summary>
    Friend mZENLELIXFloorSectionXRefrence As SortedDictionary(Of String, String)
    Private mFloorTypeNames As List(Of String)
    Private FormLoadingDone As Boolean

    Private Sub frmFloorMapping_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim scrlBar As VScrollBar

        FormLoadingDone = False
        CenterForm(Me)

        'revit has to provide list of floor types
        mFloorTypeNames = New List(Of String)(AvailableFloorTypes.Keys)

        dgv.Columns("ETABS_Section").Width = dgv.Width \ 2
        dgv.Columns("cboRevit_Section").Width = dgv.Width \ 2

        dgv.Columns.Item("ETABS_Section").SortMode = DataGridViewColumnSortMode.NotSortable
        dgv.Columns.Item("cboRevit_Section").SortMode = DataGridViewColumnSortMode.NotSortable

        FillData()

        'Resize columns if there is a vertical scroll
        scrlBar = dgv.Controls.OfType(Of VScrollBar)().First()
        If scrlBar.Visible Then
            dgv.Columns("ETABS_Section").Width = (dgv.Width - scrlBar.Width) \ 2
            dgv.Columns("cboRevit_Section").Width = (dgv.Width - scrlBar.Width) \ 2
        End If

        Me.Refresh()
        FormLoadingDone = True

    End Sub
    Private Sub FillData()

        Dim cellList As String()
        Dim zenlelixFloorSection, revitFloorType As String
        Dim sorcetypePresent As Boolean

        cellList = GetFloorSectionsForCboBox()

        cboRevit_Section.Items.Clear()
        cboRevit_Section.Items.AddRange(cellList)

        dgv.Rows.Clear()
        For Each sectionPair As KeyValuePair(Of String, String) In mZENLELIXFloorSectionXRefrence
            zenlelixFloorSection = sectionPair.Key
            revitFloorType = sectionPair.Value

            ' A value that is not among the floor type names, such as a key mapped to its own
            ' name, is shown as the placeholder text in red.
            sorcetypePresent = mFloorTypeNames.Contains(revitFloorType)
            If (Not sorcetypePresent) Then
                revitFloorType = "Create Revit equivalent"
            End If

            dgv.Rows.Add(zenlelixFloorSection, revitFloorType)

            Me.dgv.Item(1, dgv.RowCount - 1).Style.ForeColor = If(sorcetypePresent, Color.Black, Color.Red)

        Next

    End Sub

    Private Sub dgv_CellValueChanged(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles dgv.CellValueChanged
        Dim zenlelixSection, revitSection As String

        If FormLoadingDone = False Or e.RowIndex = -1 Or e.ColumnIndex = -1 Or e.ColumnIndex <> 1 Then GoTo exitHandler
        zenlelixSection = Me.dgv.Rows(e.RowIndex).Cells(0).Value.ToString
        revitSection = Me.dgv.CurrentCell.Value.ToString

        ' Choosing the placeholder stores the section's own name as its value, which FillData
        ' shows as the placeholder again on the next load.
        If (String.Compare(revitSection, "Create Revit equivalent", True) = 0) Then
            'is not present in revit
            Me.mZENLELIXFloorSectionXRefrence.Item(zenlelixSection) = zenlelixSection
            Me.dgv.Rows(e.RowIndex).Cells(1).Style.ForeColor = Color.Red
        Else
            Me.mZENLELIXFloorSectionXRefrence.Item(zenlelixSection) = revitSection
            Me.dgv.Rows(e.RowIndex).Cells(1).Style.ForeColor = Color.Black
        End If

exitHandler:
        Exit Sub

    End Sub
    Private Function GetFloorSectionsForCboBox() As String()
        ' The placeholder is added first so that it is always the top choice, ahead of the floor
        ' type names.
        Dim revitColsNames As New List(Of String) From {"Create Revit equivalent"}
        revitColsNames.AddRange(mFloorTypeNames)
        Return revitColsNames.ToArray
    End Function
End Class
