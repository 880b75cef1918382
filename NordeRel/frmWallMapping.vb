' Lets the user map each ETABS wall section label to a Revit wall type, editing
' mZENLELIXWallSectionXRefrence in place. On load it takes the Revit wall type names from
' modImportNew.AvailableWallTypes, builds the combo list, and fills one grid row per dictionary
' entry. Rows whose name is not a known type show "Create Revit equivalent" in red. Edits in the
' second column are written back into the same dictionary. That dictionary must be set before the
' form loads, since FillData iterates it.
Imports System.Windows.Forms
Public Class frmWallMapping

    ''' <summary>
    ''' Keys are ETABS labels and values are Revit type names; whoever set this sees the grid's
    ''' changes.
    ''' </summary>
    Friend mZENLELIXWallSectionXRefrence As SortedDictionary(Of String, String)


    Dim mWallTypeNames As List(Of String)

    ''' <summary>
    ''' Stops the rows that FillData adds during load from writing back into the dictionary.
    ''' </summary>
    Private FormLoadingDone As Boolean

    Private Sub frmFloorMapping_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        FormLoadingDone = False

        CenterForm(Me)

        'Wall types in Revit
        mWallTypeNames = New List(Of String)(modImportNew.AvailableWallTypes.Keys)
        dgv.Columns("ETABS_Section").Width = dgv.Width \ 2
        dgv.Columns("cboRevit_Section").Width = dgv.Width \ 2
        dgv.Columns("ETABS_Section").SortMode = DataGridViewColumnSortMode.NotSortable
        dgv.Columns("cboRevit_Section").SortMode = DataGridViewColumnSortMode.NotSortable
        FillData()

        ' When the scroll bar is visible, both columns shrink to fit beside it; for example, a
        ' width of 400 and a bar of 17 give 191 each.
        Dim vsb = dgv.Controls.OfType(Of VScrollBar).First
        If vsb.Visible Then
            dgv.Columns("ETABS_Section").Width = (dgv.Width - vsb.Width) \ 2
            dgv.Columns("cboRevit_Section").Width = (dgv.Width - vsb.Width) \ 2
        End If

        Me.Refresh()

        FormLoadingDone = True

    End Sub

    Private Sub FillData()
        Dim ZENLELIXWallSections() As String = GetWallSectionsForCboBox

        cboRevit_Section.Items.Clear()
        cboRevit_Section.Items.AddRange(ZENLELIXWallSections)

        dgv.Rows.Clear()

        For Each keyValPair As KeyValuePair(Of String, String) In mZENLELIXWallSectionXRefrence
            Dim ETABSFloorLabel = keyValPair.Key
            Dim RevitFloorName = keyValPair.Value
            Dim WallTypeExists = mWallTypeNames.Contains(RevitFloorName)
            ' An unknown name shows the placeholder text, but the dictionary still holds the
            ' unknown name until the row is edited.
            If WallTypeExists = False Then RevitFloorName = "Create Revit equivalent"
            dgv.Rows.Add(ETABSFloorLabel, RevitFloorName)
            dgv.Item(1, dgv.RowCount - 1).Style.ForeColor = If(WallTypeExists, Color.Black, Color.Red)

        Next

    End Sub

    Private Sub dgv_CellValueChanged(sender As Object, e As DataGridViewCellEventArgs) Handles dgv.CellValueChanged
        If FormLoadingDone = False Then
            Exit Sub
        End If

        ' Only edits in column 1 (the Revit column) are mapped; header and column-0 events are
        ' ignored.
        If e.RowIndex = -1 Or e.ColumnIndex = -1 Or e.ColumnIndex <> 1 Then
            GoTo Exit_routine
        End If


        Dim ETABSWallSection As String = dgv.Rows(e.RowIndex).Cells(0).Value.ToString
        Dim RevitWallSectionName As String = dgv.CurrentCell.Value.ToString

        If String.Compare(RevitWallSectionName, "Create Revit equivalent", True) = 0 Then
            ' Mapping a label to itself marks it as needing a Revit equivalent, so the placeholder
            ' text itself is never stored.
            mZENLELIXWallSectionXRefrence(ETABSWallSection) = ETABSWallSection
            dgv.Rows(e.RowIndex).Cells(1).Style.ForeColor = Color.Red
        Else
            mZENLELIXWallSectionXRefrence(ETABSWallSection) = RevitWallSectionName
            dgv.Rows(e.RowIndex).Cells(1).Style.ForeColor = Color.Black
        End If

Exit_routine:
        Exit Sub
    End Sub

    Private Function GetWallSectionsForCboBox() As String()
        Dim theseItems As New List(Of String)
        ' The placeholder is added first, so it sits at the top of the combo list.
        theseItems.Add("Create Revit equivalent")
        theseItems.AddRange(mWallTypeNames)

        Return theseItems.ToArray
    End Function

End Class
