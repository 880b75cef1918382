<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
<Global.System.Runtime.InteropServices.ComVisible(False)> Partial Class LicenseInfoForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal Disposing As Boolean)
        If Disposing Then
            If Not components Is Nothing Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(Disposing)
    End Sub
    Public WithEvents lblDays As System.Windows.Forms.Label
    Public WithEvents lblVersion As System.Windows.Forms.Label
    Public WithEvents lblLicense As System.Windows.Forms.Label
    Public WithEvents LicenseVersionLabel As System.Windows.Forms.Label
    Public WithEvents FeatureLabel As System.Windows.Forms.Label
    Public WithEvents DaysLeftLabel As System.Windows.Forms.Label
    Public WithEvents lblType As System.Windows.Forms.Label
    Public WithEvents TypeLabel As System.Windows.Forms.Label
    Public WithEvents LicenseGroupBox As System.Windows.Forms.GroupBox
    Public WithEvents ServerLabel As System.Windows.Forms.Label
    Public WithEvents TotalLicensesLabel As System.Windows.Forms.Label
    Public WithEvents lblTotal As System.Windows.Forms.Label
    Public WithEvents LicenseServerGroupBox As System.Windows.Forms.GroupBox
    Public WithEvents lblCode As System.Windows.Forms.Label
    Public WithEvents CodeLabel As System.Windows.Forms.Label
    Public WithEvents lblSelector As System.Windows.Forms.Label
    Public WithEvents lblCriteria As System.Windows.Forms.Label
    Public WithEvents LockingCriteriaLabel As System.Windows.Forms.Label
    Public WithEvents SelectorLabel As System.Windows.Forms.Label
    Public WithEvents LockingGroupBox As System.Windows.Forms.GroupBox
    Public WithEvents cmdOK As System.Windows.Forms.Button
    Public WithEvents ContentGroupBox As System.Windows.Forms.GroupBox
    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer
    Public ToolTip1 As System.Windows.Forms.ToolTip
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(LicenseInfoForm))
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.ContentGroupBox = New System.Windows.Forms.GroupBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.lblCopyright = New System.Windows.Forms.Label()
        Me.LicenseGroupBox = New System.Windows.Forms.GroupBox()
        Me.lblDays = New System.Windows.Forms.Label()
        Me.lblVersion = New System.Windows.Forms.Label()
        Me.lblLicense = New System.Windows.Forms.Label()
        Me.LicenseVersionLabel = New System.Windows.Forms.Label()
        Me.FeatureLabel = New System.Windows.Forms.Label()
        Me.DaysLeftLabel = New System.Windows.Forms.Label()
        Me.lblType = New System.Windows.Forms.Label()
        Me.TypeLabel = New System.Windows.Forms.Label()
        Me.LicenseServerGroupBox = New System.Windows.Forms.GroupBox()
        Me.lblServer = New System.Windows.Forms.Label()
        Me.lblTotal = New System.Windows.Forms.Label()
        Me.ServerLabel = New System.Windows.Forms.Label()
        Me.TotalLicensesLabel = New System.Windows.Forms.Label()
        Me.LockingGroupBox = New System.Windows.Forms.GroupBox()
        Me.lblCode = New System.Windows.Forms.Label()
        Me.CodeLabel = New System.Windows.Forms.Label()
        Me.lblSelector = New System.Windows.Forms.Label()
        Me.lblCriteria = New System.Windows.Forms.Label()
        Me.LockingCriteriaLabel = New System.Windows.Forms.Label()
        Me.SelectorLabel = New System.Windows.Forms.Label()
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.HelpProvider1 = New System.Windows.Forms.HelpProvider()
        Me.ContentGroupBox.SuspendLayout()
        Me.LicenseGroupBox.SuspendLayout()
        Me.LicenseServerGroupBox.SuspendLayout()
        Me.LockingGroupBox.SuspendLayout()
        Me.SuspendLayout()
        '
        'ContentGroupBox
        '
        Me.ContentGroupBox.BackColor = System.Drawing.SystemColors.Control
        Me.ContentGroupBox.Controls.Add(Me.Label1)
        Me.ContentGroupBox.Controls.Add(Me.lblCopyright)
        Me.ContentGroupBox.Controls.Add(Me.LicenseGroupBox)
        Me.ContentGroupBox.Controls.Add(Me.LicenseServerGroupBox)
        Me.ContentGroupBox.Controls.Add(Me.LockingGroupBox)
        Me.ContentGroupBox.Controls.Add(Me.cmdOK)
        Me.ContentGroupBox.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ContentGroupBox.ForeColor = System.Drawing.SystemColors.ControlText
        Me.ContentGroupBox.Location = New System.Drawing.Point(10, 6)
        Me.ContentGroupBox.Name = "ContentGroupBox"
        Me.ContentGroupBox.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.ContentGroupBox.Size = New System.Drawing.Size(310, 389)
        Me.ContentGroupBox.TabIndex = 0
        Me.ContentGroupBox.TabStop = False
        '
        'Label1
        '
        Me.Label1.BackColor = System.Drawing.Color.Transparent
        Me.Label1.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.ForeColor = System.Drawing.SystemColors.WindowText
        Me.Label1.Location = New System.Drawing.Point(34, 323)
        Me.Label1.Name = "Label1"
        Me.Label1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label1.Size = New System.Drawing.Size(247, 17)
        Me.Label1.TabIndex = 5
        Me.Label1.Text = "www.vendor.example"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'lblCopyright
        '
        Me.lblCopyright.AutoSize = True
        Me.lblCopyright.BackColor = System.Drawing.Color.Transparent
        Me.lblCopyright.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblCopyright.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCopyright.ForeColor = System.Drawing.SystemColors.WindowText
        Me.lblCopyright.Location = New System.Drawing.Point(34, 307)
        Me.lblCopyright.Name = "lblCopyright"
        Me.lblCopyright.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblCopyright.Size = New System.Drawing.Size(242, 13)
        Me.lblCopyright.TabIndex = 4
        Me.lblCopyright.Text = "Copyright(c) 2018 Example Software Ltd. "
        '
        'LicenseGroupBox
        '
        Me.LicenseGroupBox.BackColor = System.Drawing.SystemColors.Control
        Me.LicenseGroupBox.Controls.Add(Me.lblDays)
        Me.LicenseGroupBox.Controls.Add(Me.lblVersion)
        Me.LicenseGroupBox.Controls.Add(Me.lblLicense)
        Me.LicenseGroupBox.Controls.Add(Me.LicenseVersionLabel)
        Me.LicenseGroupBox.Controls.Add(Me.FeatureLabel)
        Me.LicenseGroupBox.Controls.Add(Me.DaysLeftLabel)
        Me.LicenseGroupBox.Controls.Add(Me.lblType)
        Me.LicenseGroupBox.Controls.Add(Me.TypeLabel)
        Me.LicenseGroupBox.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LicenseGroupBox.ForeColor = System.Drawing.SystemColors.ControlText
        Me.LicenseGroupBox.Location = New System.Drawing.Point(14, 14)
        Me.LicenseGroupBox.Name = "LicenseGroupBox"
        Me.LicenseGroupBox.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.LicenseGroupBox.Size = New System.Drawing.Size(282, 94)
        Me.LicenseGroupBox.TabIndex = 1
        Me.LicenseGroupBox.TabStop = False
        Me.LicenseGroupBox.Text = "License"
        '
        'lblDays
        '
        Me.lblDays.AutoSize = True
        Me.lblDays.BackColor = System.Drawing.SystemColors.Control
        Me.lblDays.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblDays.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblDays.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblDays.Location = New System.Drawing.Point(232, 66)
        Me.lblDays.Name = "lblDays"
        Me.lblDays.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblDays.Size = New System.Drawing.Size(25, 14)
        Me.lblDays.TabIndex = 7
        Me.lblDays.Text = "364"
        Me.lblDays.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblVersion
        '
        Me.lblVersion.AutoSize = True
        Me.lblVersion.BackColor = System.Drawing.SystemColors.Control
        Me.lblVersion.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblVersion.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblVersion.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblVersion.Location = New System.Drawing.Point(234, 22)
        Me.lblVersion.Name = "lblVersion"
        Me.lblVersion.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblVersion.Size = New System.Drawing.Size(0, 14)
        Me.lblVersion.TabIndex = 3
        Me.lblVersion.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblLicense
        '
        Me.lblLicense.AutoSize = True
        Me.lblLicense.BackColor = System.Drawing.SystemColors.Control
        Me.lblLicense.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblLicense.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblLicense.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblLicense.Location = New System.Drawing.Point(80, 22)
        Me.lblLicense.Name = "lblLicense"
        Me.lblLicense.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblLicense.Size = New System.Drawing.Size(0, 14)
        Me.lblLicense.TabIndex = 1
        Me.lblLicense.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'LicenseVersionLabel
        '
        Me.LicenseVersionLabel.AutoSize = True
        Me.LicenseVersionLabel.BackColor = System.Drawing.Color.Transparent
        Me.LicenseVersionLabel.Cursor = System.Windows.Forms.Cursors.Default
        Me.LicenseVersionLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LicenseVersionLabel.ForeColor = System.Drawing.SystemColors.WindowText
        Me.LicenseVersionLabel.Location = New System.Drawing.Point(150, 22)
        Me.LicenseVersionLabel.Name = "LicenseVersionLabel"
        Me.LicenseVersionLabel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.LicenseVersionLabel.Size = New System.Drawing.Size(82, 13)
        Me.LicenseVersionLabel.TabIndex = 2
        Me.LicenseVersionLabel.Text = "License Version"
        Me.LicenseVersionLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'FeatureLabel
        '
        Me.FeatureLabel.AutoSize = True
        Me.FeatureLabel.BackColor = System.Drawing.Color.Transparent
        Me.FeatureLabel.Cursor = System.Windows.Forms.Cursors.Default
        Me.FeatureLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FeatureLabel.ForeColor = System.Drawing.SystemColors.WindowText
        Me.FeatureLabel.Location = New System.Drawing.Point(20, 22)
        Me.FeatureLabel.Name = "FeatureLabel"
        Me.FeatureLabel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.FeatureLabel.Size = New System.Drawing.Size(43, 13)
        Me.FeatureLabel.TabIndex = 0
        Me.FeatureLabel.Text = "Feature"
        '
        'DaysLeftLabel
        '
        Me.DaysLeftLabel.AutoSize = True
        Me.DaysLeftLabel.BackColor = System.Drawing.Color.Transparent
        Me.DaysLeftLabel.Cursor = System.Windows.Forms.Cursors.Default
        Me.DaysLeftLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.DaysLeftLabel.ForeColor = System.Drawing.SystemColors.WindowText
        Me.DaysLeftLabel.Location = New System.Drawing.Point(20, 66)
        Me.DaysLeftLabel.Name = "DaysLeftLabel"
        Me.DaysLeftLabel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.DaysLeftLabel.Size = New System.Drawing.Size(153, 13)
        Me.DaysLeftLabel.TabIndex = 6
        Me.DaysLeftLabel.Text = "Number of days left on License"
        '
        'lblType
        '
        Me.lblType.AutoSize = True
        Me.lblType.BackColor = System.Drawing.Color.Transparent
        Me.lblType.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblType.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblType.ForeColor = System.Drawing.SystemColors.WindowText
        Me.lblType.Location = New System.Drawing.Point(80, 44)
        Me.lblType.Name = "lblType"
        Me.lblType.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblType.Size = New System.Drawing.Size(96, 14)
        Me.lblType.TabIndex = 5
        Me.lblType.Text = "Normal Network"
        Me.lblType.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'TypeLabel
        '
        Me.TypeLabel.AutoSize = True
        Me.TypeLabel.BackColor = System.Drawing.Color.Transparent
        Me.TypeLabel.Cursor = System.Windows.Forms.Cursors.Default
        Me.TypeLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TypeLabel.ForeColor = System.Drawing.SystemColors.WindowText
        Me.TypeLabel.Location = New System.Drawing.Point(20, 44)
        Me.TypeLabel.Name = "TypeLabel"
        Me.TypeLabel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.TypeLabel.Size = New System.Drawing.Size(31, 13)
        Me.TypeLabel.TabIndex = 4
        Me.TypeLabel.Text = "Type"
        '
        'LicenseServerGroupBox
        '
        Me.LicenseServerGroupBox.BackColor = System.Drawing.SystemColors.Control
        Me.LicenseServerGroupBox.Controls.Add(Me.lblServer)
        Me.LicenseServerGroupBox.Controls.Add(Me.lblTotal)
        Me.LicenseServerGroupBox.Controls.Add(Me.ServerLabel)
        Me.LicenseServerGroupBox.Controls.Add(Me.TotalLicensesLabel)
        Me.LicenseServerGroupBox.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LicenseServerGroupBox.ForeColor = System.Drawing.SystemColors.ControlText
        Me.LicenseServerGroupBox.Location = New System.Drawing.Point(14, 214)
        Me.LicenseServerGroupBox.Name = "LicenseServerGroupBox"
        Me.LicenseServerGroupBox.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.LicenseServerGroupBox.Size = New System.Drawing.Size(282, 74)
        Me.LicenseServerGroupBox.TabIndex = 3
        Me.LicenseServerGroupBox.TabStop = False
        Me.LicenseServerGroupBox.Text = "License Server"
        '
        'lblServer
        '
        Me.lblServer.AutoEllipsis = True
        Me.lblServer.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold)
        Me.lblServer.ForeColor = System.Drawing.SystemColors.WindowText
        Me.lblServer.Location = New System.Drawing.Point(77, 23)
        Me.lblServer.Name = "lblServer"
        Me.lblServer.Size = New System.Drawing.Size(187, 16)
        Me.lblServer.TabIndex = 5
        Me.lblServer.Text = "server.example"
        '
        'lblTotal
        '
        Me.lblTotal.AutoSize = True
        Me.lblTotal.BackColor = System.Drawing.SystemColors.Control
        Me.lblTotal.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblTotal.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTotal.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblTotal.Location = New System.Drawing.Point(232, 44)
        Me.lblTotal.Name = "lblTotal"
        Me.lblTotal.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblTotal.Size = New System.Drawing.Size(19, 14)
        Me.lblTotal.TabIndex = 3
        Me.lblTotal.Text = "10"
        Me.lblTotal.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'ServerLabel
        '
        Me.ServerLabel.AutoSize = True
        Me.ServerLabel.BackColor = System.Drawing.Color.Transparent
        Me.ServerLabel.Cursor = System.Windows.Forms.Cursors.Default
        Me.ServerLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ServerLabel.ForeColor = System.Drawing.SystemColors.WindowText
        Me.ServerLabel.Location = New System.Drawing.Point(20, 22)
        Me.ServerLabel.Name = "ServerLabel"
        Me.ServerLabel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.ServerLabel.Size = New System.Drawing.Size(38, 13)
        Me.ServerLabel.TabIndex = 0
        Me.ServerLabel.Text = "Server"
        '
        'TotalLicensesLabel
        '
        Me.TotalLicensesLabel.AutoSize = True
        Me.TotalLicensesLabel.BackColor = System.Drawing.Color.Transparent
        Me.TotalLicensesLabel.Cursor = System.Windows.Forms.Cursors.Default
        Me.TotalLicensesLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TotalLicensesLabel.ForeColor = System.Drawing.SystemColors.WindowText
        Me.TotalLicensesLabel.Location = New System.Drawing.Point(20, 44)
        Me.TotalLicensesLabel.Name = "TotalLicensesLabel"
        Me.TotalLicensesLabel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.TotalLicensesLabel.Size = New System.Drawing.Size(147, 13)
        Me.TotalLicensesLabel.TabIndex = 2
        Me.TotalLicensesLabel.Text = "Total # of Licenses on Server"
        '
        'LockingGroupBox
        '
        Me.LockingGroupBox.BackColor = System.Drawing.SystemColors.Control
        Me.LockingGroupBox.Controls.Add(Me.lblCode)
        Me.LockingGroupBox.Controls.Add(Me.CodeLabel)
        Me.LockingGroupBox.Controls.Add(Me.lblSelector)
        Me.LockingGroupBox.Controls.Add(Me.lblCriteria)
        Me.LockingGroupBox.Controls.Add(Me.LockingCriteriaLabel)
        Me.LockingGroupBox.Controls.Add(Me.SelectorLabel)
        Me.LockingGroupBox.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LockingGroupBox.ForeColor = System.Drawing.SystemColors.ControlText
        Me.LockingGroupBox.Location = New System.Drawing.Point(14, 114)
        Me.LockingGroupBox.Name = "LockingGroupBox"
        Me.LockingGroupBox.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.LockingGroupBox.Size = New System.Drawing.Size(282, 94)
        Me.LockingGroupBox.TabIndex = 2
        Me.LockingGroupBox.TabStop = False
        Me.LockingGroupBox.Text = "Locking Data "
        '
        'lblCode
        '
        Me.lblCode.AutoSize = True
        Me.lblCode.BackColor = System.Drawing.Color.Transparent
        Me.lblCode.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblCode.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCode.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblCode.Location = New System.Drawing.Point(146, 66)
        Me.lblCode.Name = "lblCode"
        Me.lblCode.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblCode.Size = New System.Drawing.Size(49, 14)
        Me.lblCode.TabIndex = 5
        Me.lblCode.Text = "0x23770"
        Me.lblCode.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'CodeLabel
        '
        Me.CodeLabel.AutoSize = True
        Me.CodeLabel.BackColor = System.Drawing.Color.Transparent
        Me.CodeLabel.Cursor = System.Windows.Forms.Cursors.Default
        Me.CodeLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CodeLabel.ForeColor = System.Drawing.SystemColors.WindowText
        Me.CodeLabel.Location = New System.Drawing.Point(20, 66)
        Me.CodeLabel.Name = "CodeLabel"
        Me.CodeLabel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.CodeLabel.Size = New System.Drawing.Size(32, 13)
        Me.CodeLabel.TabIndex = 4
        Me.CodeLabel.Text = "Code"
        '
        'lblSelector
        '
        Me.lblSelector.AutoSize = True
        Me.lblSelector.BackColor = System.Drawing.Color.Transparent
        Me.lblSelector.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblSelector.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblSelector.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblSelector.Location = New System.Drawing.Point(146, 44)
        Me.lblSelector.Name = "lblSelector"
        Me.lblSelector.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblSelector.Size = New System.Drawing.Size(25, 14)
        Me.lblSelector.TabIndex = 3
        Me.lblSelector.Text = "0x4"
        Me.lblSelector.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblCriteria
        '
        Me.lblCriteria.AutoSize = True
        Me.lblCriteria.BackColor = System.Drawing.Color.Transparent
        Me.lblCriteria.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblCriteria.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCriteria.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblCriteria.Location = New System.Drawing.Point(146, 22)
        Me.lblCriteria.Name = "lblCriteria"
        Me.lblCriteria.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblCriteria.Size = New System.Drawing.Size(47, 14)
        Me.lblCriteria.TabIndex = 1
        Me.lblCriteria.Text = "Disk ID "
        Me.lblCriteria.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'LockingCriteriaLabel
        '
        Me.LockingCriteriaLabel.AutoSize = True
        Me.LockingCriteriaLabel.BackColor = System.Drawing.Color.Transparent
        Me.LockingCriteriaLabel.Cursor = System.Windows.Forms.Cursors.Default
        Me.LockingCriteriaLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LockingCriteriaLabel.ForeColor = System.Drawing.SystemColors.WindowText
        Me.LockingCriteriaLabel.Location = New System.Drawing.Point(20, 22)
        Me.LockingCriteriaLabel.Name = "LockingCriteriaLabel"
        Me.LockingCriteriaLabel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.LockingCriteriaLabel.Size = New System.Drawing.Size(80, 13)
        Me.LockingCriteriaLabel.TabIndex = 0
        Me.LockingCriteriaLabel.Text = "Locking Criteria"
        '
        'SelectorLabel
        '
        Me.SelectorLabel.AutoSize = True
        Me.SelectorLabel.BackColor = System.Drawing.Color.Transparent
        Me.SelectorLabel.Cursor = System.Windows.Forms.Cursors.Default
        Me.SelectorLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.SelectorLabel.ForeColor = System.Drawing.SystemColors.WindowText
        Me.SelectorLabel.Location = New System.Drawing.Point(20, 44)
        Me.SelectorLabel.Name = "SelectorLabel"
        Me.SelectorLabel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.SelectorLabel.Size = New System.Drawing.Size(46, 13)
        Me.SelectorLabel.TabIndex = 2
        Me.SelectorLabel.Text = "Selector"
        '
        'cmdOK
        '
        Me.cmdOK.BackColor = System.Drawing.SystemColors.Control
        Me.cmdOK.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdOK.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdOK.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdOK.Location = New System.Drawing.Point(122, 355)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdOK.Size = New System.Drawing.Size(66, 22)
        Me.cmdOK.TabIndex = 6
        Me.cmdOK.Text = "OK"
        Me.cmdOK.UseVisualStyleBackColor = False
        '
        'LicenseInfoForm
        '
        Me.AcceptButton = Me.cmdOK
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Inherit
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(329, 401)
        Me.Controls.Add(Me.ContentGroupBox)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Location = New System.Drawing.Point(142, 264)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "LicenseInfoForm"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "License Info"
        Me.TopMost = True
        Me.ContentGroupBox.ResumeLayout(False)
        Me.ContentGroupBox.PerformLayout()
        Me.LicenseGroupBox.ResumeLayout(False)
        Me.LicenseGroupBox.PerformLayout()
        Me.LicenseServerGroupBox.ResumeLayout(False)
        Me.LicenseServerGroupBox.PerformLayout()
        Me.LockingGroupBox.ResumeLayout(False)
        Me.LockingGroupBox.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Public WithEvents lblCopyright As System.Windows.Forms.Label
    Public WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents HelpProvider1 As HelpProvider
    Friend WithEvents lblServer As Label
End Class
