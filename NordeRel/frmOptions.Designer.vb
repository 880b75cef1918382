<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmOptions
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
        Me.chkWalls = New System.Windows.Forms.CheckBox()
        Me.chkGrids = New System.Windows.Forms.CheckBox()
        Me.chkFrames = New System.Windows.Forms.CheckBox()
        Me.chkFloors = New System.Windows.Forms.CheckBox()
        Me.chkFootings = New System.Windows.Forms.CheckBox()
        Me.chkLoadCombos = New System.Windows.Forms.CheckBox()
        Me.chkPointLoads = New System.Windows.Forms.CheckBox()
        Me.chkLineLoads = New System.Windows.Forms.CheckBox()
        Me.chkAreaLoads = New System.Windows.Forms.CheckBox()
        Me.chkSelection = New System.Windows.Forms.CheckBox()
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.cmdAbout = New System.Windows.Forms.Button()
        Me.gbxObjects.SuspendLayout()
        Me.SuspendLayout()
        '
        'gbxObjects
        '
        Me.gbxObjects.Controls.Add(Me.chkWalls)
        Me.gbxObjects.Controls.Add(Me.chkGrids)
        Me.gbxObjects.Controls.Add(Me.chkFrames)
        Me.gbxObjects.Controls.Add(Me.chkFloors)
        Me.gbxObjects.Controls.Add(Me.chkFootings)
        Me.gbxObjects.Controls.Add(Me.chkLoadCombos)
        Me.gbxObjects.Controls.Add(Me.chkPointLoads)
        Me.gbxObjects.Controls.Add(Me.chkLineLoads)
        Me.gbxObjects.Controls.Add(Me.chkAreaLoads)
        Me.gbxObjects.Location = New System.Drawing.Point(12, 12)
        Me.gbxObjects.Name = "gbxObjects"
        Me.gbxObjects.Size = New System.Drawing.Size(276, 145)
        Me.gbxObjects.TabIndex = 0
        Me.gbxObjects.TabStop = False
        Me.gbxObjects.Text = "Export Objects"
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
        'chkFootings
        '
        Me.chkFootings.AutoSize = True
        Me.chkFootings.Checked = True
        Me.chkFootings.Location = New System.Drawing.Point(15, 114)
        Me.chkFootings.Name = "chkFootings"
        Me.chkFootings.TabIndex = 5
        Me.chkFootings.Text = "Footings"
        '
        'chkLoadCombos
        '
        Me.chkLoadCombos.AutoSize = True
        Me.chkLoadCombos.Checked = True
        Me.chkLoadCombos.Location = New System.Drawing.Point(145, 22)
        Me.chkLoadCombos.Name = "chkLoadCombos"
        Me.chkLoadCombos.TabIndex = 6
        Me.chkLoadCombos.Text = "Load Combinations"
        '
        'chkPointLoads
        '
        Me.chkPointLoads.AutoSize = True
        Me.chkPointLoads.Checked = True
        Me.chkPointLoads.Location = New System.Drawing.Point(145, 45)
        Me.chkPointLoads.Name = "chkPointLoads"
        Me.chkPointLoads.TabIndex = 7
        Me.chkPointLoads.Text = "Point Loads"
        '
        'chkLineLoads
        '
        Me.chkLineLoads.AutoSize = True
        Me.chkLineLoads.Checked = True
        Me.chkLineLoads.Location = New System.Drawing.Point(145, 68)
        Me.chkLineLoads.Name = "chkLineLoads"
        Me.chkLineLoads.TabIndex = 8
        Me.chkLineLoads.Text = "Line Loads"
        '
        'chkAreaLoads
        '
        Me.chkAreaLoads.AutoSize = True
        Me.chkAreaLoads.Checked = True
        Me.chkAreaLoads.Location = New System.Drawing.Point(145, 91)
        Me.chkAreaLoads.Name = "chkAreaLoads"
        Me.chkAreaLoads.TabIndex = 9
        Me.chkAreaLoads.Text = "Area Loads"
        '
        'chkSelection
        '
        Me.chkSelection.AutoSize = True
        Me.chkSelection.Location = New System.Drawing.Point(12, 165)
        Me.chkSelection.Name = "chkSelection"
        Me.chkSelection.TabIndex = 10
        Me.chkSelection.Text = "Export selected elements only"
        '
        'cmdOK
        '
        Me.cmdOK.Location = New System.Drawing.Point(106, 195)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(88, 27)
        Me.cmdOK.TabIndex = 11
        Me.cmdOK.Text = "OK"
        '
        'cmdCancel
        '
        Me.cmdCancel.Location = New System.Drawing.Point(200, 195)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(88, 27)
        Me.cmdCancel.TabIndex = 12
        Me.cmdCancel.Text = "Cancel"
        '
        'cmdAbout
        '
        Me.cmdAbout.Location = New System.Drawing.Point(12, 195)
        Me.cmdAbout.Name = "cmdAbout"
        Me.cmdAbout.Size = New System.Drawing.Size(88, 27)
        Me.cmdAbout.TabIndex = 13
        Me.cmdAbout.Text = "About..."
        '
        'frmOptions
        '
        Me.AcceptButton = Me.cmdOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.cmdCancel
        Me.ClientSize = New System.Drawing.Size(300, 232)
        Me.Controls.Add(Me.gbxObjects)
        Me.Controls.Add(Me.chkSelection)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdAbout)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmOptions"
        Me.ShowInTaskbar = False
        Me.Text = "Export Options"
        Me.gbxObjects.ResumeLayout(False)
        Me.gbxObjects.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents gbxObjects As System.Windows.Forms.GroupBox
    Friend WithEvents chkWalls As System.Windows.Forms.CheckBox
    Friend WithEvents chkGrids As System.Windows.Forms.CheckBox
    Friend WithEvents chkFrames As System.Windows.Forms.CheckBox
    Friend WithEvents chkFloors As System.Windows.Forms.CheckBox
    Friend WithEvents chkFootings As System.Windows.Forms.CheckBox
    Friend WithEvents chkLoadCombos As System.Windows.Forms.CheckBox
    Friend WithEvents chkPointLoads As System.Windows.Forms.CheckBox
    Friend WithEvents chkLineLoads As System.Windows.Forms.CheckBox
    Friend WithEvents chkAreaLoads As System.Windows.Forms.CheckBox
    Friend WithEvents chkSelection As System.Windows.Forms.CheckBox
    Public WithEvents cmdOK As System.Windows.Forms.Button
    Public WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents cmdAbout As System.Windows.Forms.Button
End Class
