<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmUpdate
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.gbxObjects = New System.Windows.Forms.GroupBox()
        Me.gbxUpdate = New System.Windows.Forms.GroupBox()
        Me.chkWalls = New System.Windows.Forms.CheckBox()
        Me.chkGrids = New System.Windows.Forms.CheckBox()
        Me.chkFrames = New System.Windows.Forms.CheckBox()
        Me.chkFloors = New System.Windows.Forms.CheckBox()
        Me.chkOpenings = New System.Windows.Forms.CheckBox()
        Me.chkLoadCombos = New System.Windows.Forms.CheckBox()
        Me.chkPointLoads = New System.Windows.Forms.CheckBox()
        Me.chkLineLoads = New System.Windows.Forms.CheckBox()
        Me.chkAreaLoads = New System.Windows.Forms.CheckBox()
        Me.chkGeometry = New System.Windows.Forms.CheckBox()
        Me.chkDesigns = New System.Windows.Forms.CheckBox()
        Me.chkColumnMeshed = New System.Windows.Forms.CheckBox()
        Me.chkBeamBraceMeshed = New System.Windows.Forms.CheckBox()
        Me.chkFloorMeshed = New System.Windows.Forms.CheckBox()
        Me.chkWallMeshed = New System.Windows.Forms.CheckBox()
        Me.chkSelection = New System.Windows.Forms.CheckBox()
        Me.cmdFrameSections = New System.Windows.Forms.Button()
        Me.cmdFloorSections = New System.Windows.Forms.Button()
        Me.cmdWallSections = New System.Windows.Forms.Button()
        Me.cmdAbout = New System.Windows.Forms.Button()
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.gbxObjects.SuspendLayout()
        Me.gbxUpdate.SuspendLayout()
        Me.SuspendLayout()
        '
        'gbxObjects
        '
        Me.gbxObjects.Controls.Add(Me.chkWalls)
        Me.gbxObjects.Controls.Add(Me.chkGrids)
        Me.gbxObjects.Controls.Add(Me.chkFrames)
        Me.gbxObjects.Controls.Add(Me.chkFloors)
        Me.gbxObjects.Controls.Add(Me.chkOpenings)
        Me.gbxObjects.Controls.Add(Me.chkLoadCombos)
        Me.gbxObjects.Controls.Add(Me.chkPointLoads)
        Me.gbxObjects.Controls.Add(Me.chkLineLoads)
        Me.gbxObjects.Controls.Add(Me.chkAreaLoads)
        Me.gbxObjects.Location = New System.Drawing.Point(12, 12)
        Me.gbxObjects.Name = "gbxObjects"
        Me.gbxObjects.Size = New System.Drawing.Size(200, 250)
        Me.gbxObjects.TabIndex = 0
        Me.gbxObjects.TabStop = False
        Me.gbxObjects.Text = "Update Objects"
        '
        'chkWalls
        '
        Me.chkWalls.AutoSize = True
        Me.chkWalls.Checked = True
        Me.chkWalls.Location = New System.Drawing.Point(15, 22)
        Me.chkWalls.Name = "chkWalls"
        Me.chkWalls.TabIndex = 1
        Me.chkWalls.Text = "Walls"
        '
        'chkGrids
        '
        Me.chkGrids.AutoSize = True
        Me.chkGrids.Checked = True
        Me.chkGrids.Location = New System.Drawing.Point(15, 45)
        Me.chkGrids.Name = "chkGrids"
        Me.chkGrids.TabIndex = 2
        Me.chkGrids.Text = "Grids"
        '
        'chkFrames
        '
        Me.chkFrames.AutoSize = True
        Me.chkFrames.Checked = True
        Me.chkFrames.Location = New System.Drawing.Point(15, 68)
        Me.chkFrames.Name = "chkFrames"
        Me.chkFrames.TabIndex = 3
        Me.chkFrames.Text = "Frames"
        '
        'chkFloors
        '
        Me.chkFloors.AutoSize = True
        Me.chkFloors.Checked = True
        Me.chkFloors.Location = New System.Drawing.Point(15, 91)
        Me.chkFloors.Name = "chkFloors"
        Me.chkFloors.TabIndex = 4
        Me.chkFloors.Text = "Floors"
        '
        'chkOpenings
        '
        Me.chkOpenings.AutoSize = True
        Me.chkOpenings.Checked = True
        Me.chkOpenings.Location = New System.Drawing.Point(15, 114)
        Me.chkOpenings.Name = "chkOpenings"
        Me.chkOpenings.TabIndex = 5
        Me.chkOpenings.Text = "Openings"
        '
        'chkLoadCombos
        '
        Me.chkLoadCombos.AutoSize = True
        Me.chkLoadCombos.Checked = True
        Me.chkLoadCombos.Location = New System.Drawing.Point(15, 137)
        Me.chkLoadCombos.Name = "chkLoadCombos"
        Me.chkLoadCombos.TabIndex = 6
        Me.chkLoadCombos.Text = "Load Combinations"
        '
        'chkPointLoads
        '
        Me.chkPointLoads.AutoSize = True
        Me.chkPointLoads.Checked = True
        Me.chkPointLoads.Location = New System.Drawing.Point(15, 160)
        Me.chkPointLoads.Name = "chkPointLoads"
        Me.chkPointLoads.TabIndex = 7
        Me.chkPointLoads.Text = "Point Loads"
        '
        'chkLineLoads
        '
        Me.chkLineLoads.AutoSize = True
        Me.chkLineLoads.Checked = True
        Me.chkLineLoads.Location = New System.Drawing.Point(15, 183)
        Me.chkLineLoads.Name = "chkLineLoads"
        Me.chkLineLoads.TabIndex = 8
        Me.chkLineLoads.Text = "Line Loads"
        '
        'chkAreaLoads
        '
        Me.chkAreaLoads.AutoSize = True
        Me.chkAreaLoads.Checked = True
        Me.chkAreaLoads.Location = New System.Drawing.Point(15, 206)
        Me.chkAreaLoads.Name = "chkAreaLoads"
        Me.chkAreaLoads.TabIndex = 9
        Me.chkAreaLoads.Text = "Area Loads"
        '
        'gbxUpdate
        '
        Me.gbxUpdate.Controls.Add(Me.chkGeometry)
        Me.gbxUpdate.Controls.Add(Me.chkDesigns)
        Me.gbxUpdate.Controls.Add(Me.chkColumnMeshed)
        Me.gbxUpdate.Controls.Add(Me.chkBeamBraceMeshed)
        Me.gbxUpdate.Controls.Add(Me.chkFloorMeshed)
        Me.gbxUpdate.Controls.Add(Me.chkWallMeshed)
        Me.gbxUpdate.Location = New System.Drawing.Point(224, 12)
        Me.gbxUpdate.Name = "gbxUpdate"
        Me.gbxUpdate.Size = New System.Drawing.Size(204, 165)
        Me.gbxUpdate.TabIndex = 10
        Me.gbxUpdate.TabStop = False
        Me.gbxUpdate.Text = "Update"
        '
        'chkGeometry
        '
        Me.chkGeometry.AutoSize = True
        Me.chkGeometry.Checked = True
        Me.chkGeometry.Location = New System.Drawing.Point(15, 22)
        Me.chkGeometry.Name = "chkGeometry"
        Me.chkGeometry.TabIndex = 11
        Me.chkGeometry.Text = "Geometry"
        '
        'chkDesigns
        '
        Me.chkDesigns.AutoSize = True
        Me.chkDesigns.Checked = True
        Me.chkDesigns.Location = New System.Drawing.Point(15, 45)
        Me.chkDesigns.Name = "chkDesigns"
        Me.chkDesigns.TabIndex = 12
        Me.chkDesigns.Text = "Designs"
        '
        'chkColumnMeshed
        '
        Me.chkColumnMeshed.AutoSize = True
        Me.chkColumnMeshed.Location = New System.Drawing.Point(15, 68)
        Me.chkColumnMeshed.Name = "chkColumnMeshed"
        Me.chkColumnMeshed.TabIndex = 13
        Me.chkColumnMeshed.Text = "Replace meshed columns"
        '
        'chkBeamBraceMeshed
        '
        Me.chkBeamBraceMeshed.AutoSize = True
        Me.chkBeamBraceMeshed.Location = New System.Drawing.Point(15, 91)
        Me.chkBeamBraceMeshed.Name = "chkBeamBraceMeshed"
        Me.chkBeamBraceMeshed.TabIndex = 14
        Me.chkBeamBraceMeshed.Text = "Replace meshed beams/braces"
        '
        'chkFloorMeshed
        '
        Me.chkFloorMeshed.AutoSize = True
        Me.chkFloorMeshed.Location = New System.Drawing.Point(15, 114)
        Me.chkFloorMeshed.Name = "chkFloorMeshed"
        Me.chkFloorMeshed.TabIndex = 15
        Me.chkFloorMeshed.Text = "Replace meshed floors"
        '
        'chkWallMeshed
        '
        Me.chkWallMeshed.AutoSize = True
        Me.chkWallMeshed.Location = New System.Drawing.Point(15, 137)
        Me.chkWallMeshed.Name = "chkWallMeshed"
        Me.chkWallMeshed.TabIndex = 16
        Me.chkWallMeshed.Text = "Replace meshed walls"
        '
        'chkSelection
        '
        Me.chkSelection.AutoSize = True
        Me.chkSelection.Location = New System.Drawing.Point(12, 270)
        Me.chkSelection.Name = "chkSelection"
        Me.chkSelection.TabIndex = 17
        Me.chkSelection.Text = "Update selected elements only"
        '
        'cmdFrameSections
        '
        Me.cmdFrameSections.Location = New System.Drawing.Point(224, 185)
        Me.cmdFrameSections.Name = "cmdFrameSections"
        Me.cmdFrameSections.Size = New System.Drawing.Size(204, 27)
        Me.cmdFrameSections.TabIndex = 18
        Me.cmdFrameSections.Text = "Frame Sections..."
        '
        'cmdFloorSections
        '
        Me.cmdFloorSections.Location = New System.Drawing.Point(224, 214)
        Me.cmdFloorSections.Name = "cmdFloorSections"
        Me.cmdFloorSections.Size = New System.Drawing.Size(204, 27)
        Me.cmdFloorSections.TabIndex = 19
        Me.cmdFloorSections.Text = "Floor Sections..."
        '
        'cmdWallSections
        '
        Me.cmdWallSections.Location = New System.Drawing.Point(224, 243)
        Me.cmdWallSections.Name = "cmdWallSections"
        Me.cmdWallSections.Size = New System.Drawing.Size(204, 27)
        Me.cmdWallSections.TabIndex = 20
        Me.cmdWallSections.Text = "Wall Sections..."
        '
        'cmdAbout
        '
        Me.cmdAbout.Location = New System.Drawing.Point(12, 295)
        Me.cmdAbout.Name = "cmdAbout"
        Me.cmdAbout.Size = New System.Drawing.Size(88, 27)
        Me.cmdAbout.TabIndex = 21
        Me.cmdAbout.Text = "About..."
        '
        'cmdOK
        '
        Me.cmdOK.Location = New System.Drawing.Point(246, 295)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(88, 27)
        Me.cmdOK.TabIndex = 22
        Me.cmdOK.Text = "OK"
        '
        'cmdCancel
        '
        Me.cmdCancel.Location = New System.Drawing.Point(340, 295)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(88, 27)
        Me.cmdCancel.TabIndex = 23
        Me.cmdCancel.Text = "Cancel"
        '
        'frmUpdate
        '
        Me.AcceptButton = Me.cmdOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.cmdCancel
        Me.ClientSize = New System.Drawing.Size(440, 330)
        Me.Controls.Add(Me.gbxObjects)
        Me.Controls.Add(Me.gbxUpdate)
        Me.Controls.Add(Me.chkSelection)
        Me.Controls.Add(Me.cmdFrameSections)
        Me.Controls.Add(Me.cmdFloorSections)
        Me.Controls.Add(Me.cmdWallSections)
        Me.Controls.Add(Me.cmdAbout)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.cmdCancel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmUpdate"
        Me.ShowInTaskbar = False
        Me.Text = "Import Options"
        Me.gbxObjects.ResumeLayout(False)
        Me.gbxObjects.PerformLayout()
        Me.gbxUpdate.ResumeLayout(False)
        Me.gbxUpdate.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents gbxObjects As System.Windows.Forms.GroupBox
    Friend WithEvents gbxUpdate As System.Windows.Forms.GroupBox
    Friend WithEvents chkWalls As System.Windows.Forms.CheckBox
    Friend WithEvents chkGrids As System.Windows.Forms.CheckBox
    Friend WithEvents chkFrames As System.Windows.Forms.CheckBox
    Friend WithEvents chkFloors As System.Windows.Forms.CheckBox
    Friend WithEvents chkOpenings As System.Windows.Forms.CheckBox
    Friend WithEvents chkLoadCombos As System.Windows.Forms.CheckBox
    Friend WithEvents chkPointLoads As System.Windows.Forms.CheckBox
    Friend WithEvents chkLineLoads As System.Windows.Forms.CheckBox
    Friend WithEvents chkAreaLoads As System.Windows.Forms.CheckBox
    Friend WithEvents chkGeometry As System.Windows.Forms.CheckBox
    Friend WithEvents chkDesigns As System.Windows.Forms.CheckBox
    Friend WithEvents chkColumnMeshed As System.Windows.Forms.CheckBox
    Friend WithEvents chkBeamBraceMeshed As System.Windows.Forms.CheckBox
    Friend WithEvents chkFloorMeshed As System.Windows.Forms.CheckBox
    Friend WithEvents chkWallMeshed As System.Windows.Forms.CheckBox
    Friend WithEvents chkSelection As System.Windows.Forms.CheckBox
    Friend WithEvents cmdFrameSections As System.Windows.Forms.Button
    Friend WithEvents cmdFloorSections As System.Windows.Forms.Button
    Friend WithEvents cmdWallSections As System.Windows.Forms.Button
    Friend WithEvents cmdAbout As System.Windows.Forms.Button
    Public WithEvents cmdOK As System.Windows.Forms.Button
    Public WithEvents cmdCancel As System.Windows.Forms.Button
End Class
