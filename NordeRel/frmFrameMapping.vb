' Lets the user map each ETABS/SAP2000 section name to a Revit family and type, shown as rows in
' up to four grids for columns, beams, braces and precast slab beams. On load, FillData rebuilds
' every grid from the Friend SortedDictionary fields through FillDgvData, which replaces a missing
' or unknown family or type with a default, writes that repair back and shows the row in red. A
' click opens the cell's combo box, and the chosen value is written into the cell. The grid's
' CellValueChanged handler then updates the matching dictionary entry and may start m_Timer, whose
' Tick rebuilds all grids after the edit event has returned, so a new family also brings its own
' type list.
Imports System.StringComparer

''' <summary>
''' The dictionaries below are read and changed in place, so code that sets them before showing the
''' form sees the user's edits and the default repairs afterwards.
''' </summary>
Friend Class frmFrameMapping

    Friend mAddingEtabsModelAsNewRevitModel As Boolean

    ''' <summary>
    ''' Snapshots of the family-name keys taken in Load; the same array is the family choice list
    ''' for every row of a grid.
    ''' </summary>
    Private mAvailableColumnFamiliesArray As String()
    Private mAvailableFramingFamiliesArray As String()

    ''' <summary>
    ''' Each key is a section name and each value holds the Revit family name (fName) and type name
    ''' (tName) chosen for it.
    ''' </summary>
    Friend mSelectedColumnTypes As SortedDictionary(Of String, PairStrings)
    Friend mSelectedBeamTypes As SortedDictionary(Of String, PairStrings)
    Friend mSelectedBraceTypes As SortedDictionary(Of String, PairStrings)
    ''' <summary>
    ''' May be Nothing or empty, in which case the precast grid and its label are hidden and never
    ''' filled.
    ''' </summary>
    Friend mSelectedPrecastSlabBeamTypes As SortedDictionary(Of String, PairStrings)
    ''' <summary>
    ''' Stays False while Load does the first fill, so the CellValueChanged handlers ignore values
    ''' set while the rows are built.
    ''' </summary>
    Private m_Loaded As Boolean

    Private Sub frmFrameMapping_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        ' The timer only runs after an edit has queued a refill.
        m_Timer.Enabled = False
        m_Loaded = False

        CenterForm(Me)

        ' Adjust the column's titles
        ETABS_Section.HeaderText = "ETABS/SAP2000 Section"
        ETABS_Section2.HeaderText = "ETABS/SAP2000 Section"
        ETABS_Section3.HeaderText = "ETABS/SAP2000 Section"

        ' Convert sorted family collections to string arrays for the combo boxes
        mAvailableColumnFamiliesArray = AvailableColumnFamilies.Keys.ToArray()
        mAvailableFramingFamiliesArray = AvailableFramingFamilies.Keys.ToArray()

        ' Will fit data by setting width of data grid view columns according to largest scroll bar.
        ' Two points of the scroll bar width are added in for the borders.
        SetdgvColumnWidths(2)

        ' Fill the DataGridView according to what elements are known to exist in the project
        FillData()
        m_Loaded = True
    End Sub

    ''' <summary>
    ''' Splits each grid's width minus w evenly over its three columns with integer division, e.g.
    ''' 600 px and w = 17 gives (600 - 17) \ 3 = 194 px per column, and the remainder is left
    ''' unused.
    ''' </summary>
    Private Sub SetdgvColumnWidths(w As Integer)
        For Each c As DataGridViewColumn In columnSectionsDgv.Columns
            c.Width = (columnSectionsDgv.Width - w) \ 3
        Next

        For Each c As DataGridViewColumn In beamSectionsDgv.Columns
            c.Width = (beamSectionsDgv.Width - w) \ 3
        Next

        For Each c As DataGridViewColumn In braceSectionsDgv.Columns
            c.Width = (braceSectionsDgv.Width - w) \ 3
        Next

        ' The precast grid is only sized when it has sections; otherwise it is switched off along
        ' with its label.
        If Not mSelectedPrecastSlabBeamTypes Is Nothing AndAlso mSelectedPrecastSlabBeamTypes.Count >= 1 Then
            For Each c As DataGridViewColumn In PrecastSolidFlatSlabdgv.Columns
                c.Width = (PrecastSolidFlatSlabdgv.Width - w) \ 3
            Next
        Else
            PrecastSolidFlatSlabdgv.Visible = False
            PrecastSolidFlatSlabdgv.Enabled = False
            PrecastSolidFlatSlabLabel.Visible = False

        End If


    End Sub

    Private Sub FillData()
        Dim scrollWidth As Integer = 2

        ' Fill Columns Grid
        FillDgvData(columnSectionsDgv, mSelectedColumnTypes, mAvailableColumnFamiliesArray, AvailableColumnFamilies, defaultColumnType)

        ' Fill Beams Grid
        FillDgvData(beamSectionsDgv, mSelectedBeamTypes, mAvailableFramingFamiliesArray, AvailableFramingFamilies, defaultFramingType)

        ' Fill Braces Grid
        FillDgvData(braceSectionsDgv, mSelectedBraceTypes, mAvailableFramingFamiliesArray, AvailableFramingFamilies, defaultFramingType)

        If Not mSelectedPrecastSlabBeamTypes Is Nothing AndAlso mSelectedPrecastSlabBeamTypes.Count >= 1 Then
            FillDgvData(PrecastSolidFlatSlabdgv, mSelectedPrecastSlabBeamTypes, mAvailableFramingFamiliesArray, AvailableFramingFamilies, defaultFramingType)
        End If


        ' Find out needed scroll bar width that may or may not be present
        ' And then adjust column widths of grid view as necessary.
        Dim scrollColumnVertical As VScrollBar = columnSectionsDgv.Controls.OfType(Of VScrollBar)().First
        Dim scrollBeamVertical As VScrollBar = beamSectionsDgv.Controls.OfType(Of VScrollBar)().First
        Dim scrollBraceVertical As VScrollBar = braceSectionsDgv.Controls.OfType(Of VScrollBar)().First
        Dim scrollPrecastSolidFlatSlabVertical As VScrollBar = PrecastSolidFlatSlabdgv.Controls.OfType(Of VScrollBar)().First

        Dim scrollColWidth As Integer = If(scrollColumnVertical.Visible, scrollColumnVertical.Width, 2)
        Dim scrollBeamWidth As Integer = If(scrollBeamVertical.Visible, scrollBeamVertical.Width, 2)
        Dim scrollBraceWidth As Integer = If(scrollBraceVertical.Visible, scrollBraceVertical.Width, 2)
        Dim scrollPrecastFlatSolidSlabWidth As Integer = If(scrollPrecastSolidFlatSlabVertical.Visible, scrollPrecastSolidFlatSlabVertical.Width, 2)

        ' The widest scroll bar among the four grids is used for all of them, e.g. widths 17, 2,
        ' 2, 2 give 17, so the columns line up across the grids.
        scrollWidth = Math.Max(scrollColWidth, scrollBeamWidth)
        scrollWidth = Math.Max(scrollWidth, scrollBraceWidth)
        scrollWidth = Math.Max(scrollWidth, scrollPrecastFlatSolidSlabWidth)
        SetdgvColumnWidths(scrollWidth)


    End Sub

    ''' <summary>
    ''' Rebuilds one grid from its section map, choosing a valid family and type for each section
    ''' from familyTypes (family name to sorted type names) and falling back to defaultType.
    ''' </summary>
    Private Sub FillDgvData(
                           dg As DataGridView,
                           zenlelixSectionRevitFamilyTypes As SortedDictionary(Of String, PairStrings),
                           familyNames As String(),
                           familyTypes As SortedDictionary(Of String, SortedSet(Of String)),
                           defaultType As Autodesk.Revit.DB.FamilySymbol)

        dg.Rows.Clear()
        Dim revisedTypes As New SortedDictionary(Of String, PairStrings)(StringComparer.OrdinalIgnoreCase)

        For Each kvp In zenlelixSectionRevitFamilyTypes
            Dim zenlelixSection = kvp.Key
            Dim revitFamilyName = kvp.Value.fName
            ' A family counts as bad when it is empty or not a key of familyTypes.
            Dim badFamilyName = String.IsNullOrEmpty(revitFamilyName) OrElse Not familyTypes.ContainsKey(revitFamilyName)
            If badFamilyName Then
                ' The revitFamilyName is not in the list of available family types
                ' Ensure the zenlelix section has some (any) suitable family and type selected
                revitFamilyName = RevitDBUtils.ImperialFamilyOrParameterName(defaultType.FamilyName)
            End If

            ' The default type's family name must be a key of familyTypes, otherwise this lookup
            ' throws KeyNotFoundException.
            Dim revitTypeNames = familyTypes(revitFamilyName)

            Dim revitTypeName = kvp.Value.tName
            Dim badTypeName = String.IsNullOrEmpty(revitTypeName) OrElse Not revitTypeNames.Contains(revitTypeName)
            ' When the family itself was replaced, the default type's own name is used; otherwise
            ' the first name in the family's sorted type set is used.
            If badTypeName Then
                ' The revitTypeName is not in the list of available names
                ' Ensure the zenlelix section has some (any) suitable type selected
                revitTypeName = If(badFamilyName, defaultType.Name, revitTypeNames(0))
            End If


            AddTripleDataGridViewRowWithCombos(dg, zenlelixSection, revitFamilyName, revitTypeName,
                                               familyNames, revitTypeNames.ToArray, badFamilyName Or badTypeName)

            ' Only repaired sections are recorded, so valid entries keep their original pair
            ' objects.
            If badFamilyName Or badTypeName Then revisedTypes(zenlelixSection) = New PairStrings(revitFamilyName, revitTypeName)
        Next
        ' Repairs are written back after the loop because changing a SortedDictionary while
        ' enumerating it throws InvalidOperationException.
        For Each kvp In revisedTypes
            zenlelixSectionRevitFamilyTypes(kvp.Key) = kvp.Value
        Next
    End Sub

    ''' <summary>
    ''' Builds one row of a text cell and two combo cells, whose order 0, 1, 2 is the column order
    ''' the CellValueChanged handlers read from.
    ''' </summary>
    Private Sub AddTripleDataGridViewRowWithCombos(ByRef dg As DataGridView, val0 As String, val1 As String, val2 As String, comboChoices1 As String(), comboChoices2 As String(), Optional highlight As Boolean = False)
        ' Any exception, such as an empty choice array making index 0 fail, is swallowed and the
        ' row is simply not added.
        Try
            ' Create first cell
            Dim cell1 As New DataGridViewTextBoxCell()
            ' Styles are cloned so that turning one row red does not recolour the whole column.
            cell1.Style = dg.Columns(0).DefaultCellStyle.Clone
            cell1.Value = val0.ToString

            ' Create second cell containing combobox control
            Dim cell2 As New DataGridViewComboBoxCell()
            cell2.Style = dg.Columns(1).DefaultCellStyle.Clone
            ' The drop-down button stays hidden until the cell is edited.
            cell2.DisplayStyle = DataGridViewComboBoxDisplayStyle.Nothing
            cell2.Items.AddRange(comboChoices1)
            ' A value missing from the choices would not be valid for the combo cell, so the first
            ' choice is shown instead.
            cell2.Value = If(comboChoices1.Contains(val1), val1, comboChoices1(0))
            If highlight Then cell2.Style.ForeColor = Color.Red

            ' Create third cell containing combobox control
            Dim cell3 As New DataGridViewComboBoxCell()
            cell3.Style = dg.Columns(2).DefaultCellStyle.Clone
            cell3.DisplayStyle = DataGridViewComboBoxDisplayStyle.Nothing
            cell3.Items.AddRange(comboChoices2)
            cell3.Value = If(comboChoices2.Contains(val2), val2, comboChoices2(0))
            If highlight Then cell3.Style.ForeColor = Color.Red
            
            ' Create new row and add cells
            Dim row As New DataGridViewRow
            row.Cells.Add(cell1)
            row.Cells.Add(cell2)
            row.Cells.Add(cell3)

            ' Add the new row
            dg.Rows.Add(row)

        Catch ex As System.Exception

        End Try

    End Sub


    ''' <summary>
    ''' A single shared timer, so several edits in quick succession lead to a single refill on the
    ''' next tick.
    ''' </summary>
    Private WithEvents m_Timer As New Timer

    ''' <summary>
    ''' Stops the timer first so that each queued request refills the grids only once.
    ''' </summary>
    Private Sub m_Timer_Tick(sender As Object, e As EventArgs) Handles m_Timer.Tick
        m_Timer.Stop()
        m_Timer.Enabled = False
        FillData()
    End Sub

    ''' <summary>
    ''' The grid and column of the last clicked combo cell, read later by
    ''' ComboBox_SelectedIndexChanged to know where to write the choice.
    ''' </summary>
    Private m_currentDgv As DataGridView
    Private m_currentCol As Integer

    ''' <summary>
    ''' Opens the combo list on the first click, so the user does not need a second click to enter
    ''' edit mode.
    ''' </summary>
    Private Sub columnSectionsDgv_CellClick(sender As Object, e As DataGridViewCellEventArgs) Handles columnSectionsDgv.CellClick, beamSectionsDgv.CellClick, braceSectionsDgv.CellClick
        ' Clicks on the header row or on the section-name column are ignored.
        If e.RowIndex = -1 Or e.ColumnIndex < 1 Then Return

        m_currentCol = e.ColumnIndex
        m_currentDgv = TryCast(sender, DataGridView)

        If m_currentDgv IsNot Nothing Then
            m_currentDgv.BeginEdit(True)

            Dim cb As DataGridViewComboBoxEditingControl = TryCast(m_currentDgv.EditingControl, DataGridViewComboBoxEditingControl)
            If cb IsNot Nothing Then
                ' The editing control is reused from edit to edit, so the handler is removed
                ' before being added to keep it attached only once.
                RemoveHandler cb.SelectedIndexChanged, AddressOf ComboBox_SelectedIndexChanged
                AddHandler cb.SelectedIndexChanged, AddressOf ComboBox_SelectedIndexChanged
                cb.Visible = True
                cb.DroppedDown = True
            End If
        End If

    End Sub

    ''' <summary>
    ''' Writes the picked item into the cell at once instead of waiting for the cell to lose focus.
    ''' </summary>
    Private Sub ComboBox_SelectedIndexChanged(sender As Object, e As EventArgs)
        Dim cb As DataGridViewComboBoxEditingControl = DirectCast(sender, DataGridViewComboBoxEditingControl)

        If cb IsNot Nothing AndAlso cb.SelectedItem IsNot Nothing Then

            Dim val As String = cb.SelectedItem.ToString

            If m_currentDgv IsNot Nothing Then
                ' Setting the cell's value raises that grid's CellValueChanged, which updates the
                ' dictionary.
                m_currentDgv.Item(m_currentCol, cb.EditingControlRowIndex).Value = val
            End If

            cb.Visible = False

        End If

    End Sub


    ''' <summary>
    ''' Updates the column-section map when a family or type cell changes.
    ''' </summary>
    Private Sub columnSectionsDgv_CellValueChanged(sender As Object, e As DataGridViewCellEventArgs) Handles columnSectionsDgv.CellValueChanged
        If Not m_Loaded Then Return
        If (e.ColumnIndex <> 1) AndAlso (e.ColumnIndex <> 2) Then Return
        ' The row index is checked against the dictionary size and the section name against its
        ' keys before anything is written.
        If (e.RowIndex = -1) Or (e.RowIndex >= mSelectedColumnTypes.Count) Then Return

        Dim firstCol As String = columnSectionsDgv.Item(0, e.RowIndex).Value.ToString
        If Not mSelectedColumnTypes.ContainsKey(firstCol) Then Return

        ' A new family gets its first type, and the refill is queued so the row's type combo shows
        ' the new family's types.
        If e.ColumnIndex = 1 Then
            Dim col1Value As String = columnSectionsDgv.Item(1, e.RowIndex).Value.ToString()
            Dim types = AvailableColumnFamilies(col1Value)

            Dim jj As New PairStrings(col1Value, types(0))
            mSelectedColumnTypes(firstCol) = jj

            m_Timer.Enabled = True
            m_Timer.Start()

        ElseIf e.ColumnIndex = 2 Then
            ' A type change keeps the stored family and, unlike the beam and brace grids, queues
            ' no refill.
            Dim col2Value As String = columnSectionsDgv.Item(2, e.RowIndex).Value.ToString()
            Dim jj As New PairStrings(mSelectedColumnTypes(firstCol).fName, col2Value)
            mSelectedColumnTypes(firstCol) = jj
        End If


    End Sub

    ''' <summary>
    ''' Works like the column handler, but families come from AvailableFramingFamilies and a type
    ''' change also queues a refill.
    ''' </summary>
    Private Sub beamSectionsDgv_CellValueChanged(sender As Object, e As DataGridViewCellEventArgs) Handles beamSectionsDgv.CellValueChanged
        If Not m_Loaded Then Return
        If (e.ColumnIndex <> 1) AndAlso (e.ColumnIndex <> 2) Then Return
        If (e.RowIndex = -1) Or (e.RowIndex >= mSelectedBeamTypes.Count) Then Return

        Dim firstCol As String = beamSectionsDgv.Item(0, e.RowIndex).Value.ToString
        If Not mSelectedBeamTypes.ContainsKey(firstCol) Then Return

        If e.ColumnIndex = 1 Then
            Dim col1Value As String = beamSectionsDgv.Item(1, e.RowIndex).Value.ToString()
            Dim types = AvailableFramingFamilies(col1Value)

            Dim jj As New PairStrings(col1Value, types(0))
            mSelectedBeamTypes(firstCol) = jj

            m_Timer.Enabled = True
            m_Timer.Start()

        ElseIf e.ColumnIndex = 2 Then
            Dim col2Value As String = beamSectionsDgv.Item(2, e.RowIndex).Value.ToString()

            Dim jj As New PairStrings(mSelectedBeamTypes(firstCol).fName, col2Value)
            mSelectedBeamTypes(firstCol) = jj

            m_Timer.Enabled = True
            m_Timer.Start()
        End If

    End Sub

    ''' <summary>
    ''' Same logic as the beam handler, applied to the brace map.
    ''' </summary>
    Private Sub braceSectionsDgv_CellValueChanged(sender As Object, e As DataGridViewCellEventArgs) Handles braceSectionsDgv.CellValueChanged
        If Not m_Loaded Then Return
        If (e.ColumnIndex <> 1) AndAlso (e.ColumnIndex <> 2) Then Return
        If (e.RowIndex = -1) Or (e.RowIndex >= mSelectedBraceTypes.Count) Then Return

        Dim firstCol As String = braceSectionsDgv.Item(0, e.RowIndex).Value.ToString
        If Not mSelectedBraceTypes.ContainsKey(firstCol) Then Return

        If e.ColumnIndex = 1 Then
            Dim col1Value As String = braceSectionsDgv.Item(1, e.RowIndex).Value.ToString()
            Dim types = AvailableFramingFamilies(col1Value)

            Dim jj As New PairStrings(col1Value, types(0))
            mSelectedBraceTypes(firstCol) = jj

            m_Timer.Enabled = True
            m_Timer.Start()

        ElseIf e.ColumnIndex = 2 Then
            Dim col2Value As String = braceSectionsDgv.Item(2, e.RowIndex).Value.ToString()

            Dim jj As New PairStrings(mSelectedBraceTypes(firstCol).fName, col2Value)
            mSelectedBraceTypes(firstCol) = jj

            m_Timer.Enabled = True
            m_Timer.Start()
        End If

    End Sub

    Private Sub PrecastSolidFlatSlabDgv_CellValueChanged(sender As Object, e As DataGridViewCellEventArgs) Handles PrecastSolidFlatSlabdgv.CellValueChanged
        If Not m_Loaded Then Return
        If (e.ColumnIndex <> 1) AndAlso (e.ColumnIndex <> 2) Then Return
        If (e.RowIndex = -1) Or (e.RowIndex >= mSelectedPrecastSlabBeamTypes.Count) Then Return

        Dim firstCol As String = PrecastSolidFlatSlabdgv.Item(0, e.RowIndex).Value.ToString
        If Not mSelectedPrecastSlabBeamTypes.ContainsKey(firstCol) Then
            Return
        End If

        ' Only type changes are stored here; a change in the family column passes the guards but
        ' is not written to the map.
        If e.ColumnIndex = 2 Then
            Dim col2Value As String = PrecastSolidFlatSlabdgv.Item(2, e.RowIndex).Value.ToString()

            Dim jj As New PairStrings(mSelectedPrecastSlabBeamTypes(firstCol).fName, col2Value)
            mSelectedPrecastSlabBeamTypes(firstCol) = jj

            m_Timer.Enabled = True
            m_Timer.Start()
        End If

    End Sub

    ''' <summary>
    ''' Stopping the timer first keeps a queued refill from running after the form is confirmed.
    ''' </summary>
    Private Sub cmdOK_Click(sender As Object, e As EventArgs) Handles cmdOK.Click
        m_Timer.Stop()
        m_Timer.Enabled = False
        DoFormOK(Me)
    End Sub

    ''' <summary>
    ''' Edits have already been written into the dictionaries as they were made, and closing does
    ''' not restore them.
    ''' </summary>
    Private Sub cmdCancel_Click(sender As Object, e As EventArgs) Handles cmdCancel.Click
        m_Timer.Stop()
        m_Timer.Enabled = False
        Me.Close()
    End Sub

End Class
