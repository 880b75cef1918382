Friend Class LicenseInfoForm
    ''' <summary>
    ''' Passes this form to DoFormOK when OK is clicked.
    ''' </summary>
    Private Sub cmdOK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOK.Click
        DoFormOK(Me)

    End Sub
    Private Sub LicenseInfoForm_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed
    End Sub
    ''' <summary>
    ''' Cancels the title-bar Help button's default handling and sends an F1 keystroke, so help is
    ''' reached through the same path as pressing F1.
    ''' </summary>
    Private Sub Me_HelpButtonClicked(sender As System.Object, e As System.ComponentModel.CancelEventArgs) Handles MyBase.HelpButtonClicked
        e.Cancel = True
        System.Windows.Forms.SendKeys.Send("{f1}")
    End Sub
''' <summary>
''' The order matters: DoControlsTranslation first fills every label with sample text, and the steps
''' below then overwrite the value labels with the real license data. Calling the translation last
''' would leave the sample values on screen.
''' </summary>
Private Sub LicenseInfoForm_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        DoControlsTranslation()

        CenterForm(Me)

        lblLicense.Text = FeatureName
        lblVersion.Text = LicenseVersion

        ' The type label depends on StandaloneLicense and TypeOfLicense. Standalone maps 1 to
        ' Trial Standalone, 2 to Commuter, and any other value to Normal Standalone. Network maps
        ' 1 to Trial Network, and anything else, including 2, to Normal Network.
        With LMLicense
            If .StandaloneLicense = True Then
                'Standalone
                If .TypeOfLicense = 1 Then
                    lblType.Text = GetTranslation("Trial Standalone", "LicenseInfo2")
                ElseIf .TypeOfLicense = 2 Then
                    lblType.Text = GetTranslation("Commuter", "LicenseInfo2")
                Else
                    lblType.Text = GetTranslation("Normal Standalone", "LicenseInfo2")
                End If
            Else
                'Network
                If .TypeOfLicense = 1 Then
                    lblType.Text = GetTranslation("Trial Network", "LicenseInfo2")
                Else
                    lblType.Text = GetTranslation("Normal Network", "LicenseInfo2")
                End If
            End If

            lblDays.Text = CStr(.NumberDaysLeft)

            ' When TypeOfLicense is 1, the locking fields are blanked. The code label gets a
            ' single space rather than an empty string.
            If .TypeOfLicense = 1 Then
                lblCriteria.Text = ""
                lblSelector.Text = ""
                lblCode.Text = " "
            Else
                ' Only the seven listed locking_crit values replace the criteria and selector
                ' labels. Any other value, for example 8, leaves the sample texts "Disk ID " and
                ' "0x4" set by DoControlsTranslation.
                If .locking_crit = 4 Then
                    lblCriteria.Text = GetTranslation("Disk ID", "LicenseInfo2")
                    lblSelector.Text = GetTranslation("0x4", "LicenseInfo2")
                ElseIf .locking_crit = 80 Then
                    lblCriteria.Text = GetTranslation("Computer ID Key", "LicenseInfo2")
                    lblSelector.Text = GetTranslation("0x80", "LicenseInfo2")
                ElseIf .locking_crit = 2 Then
                    lblCriteria.Text = GetTranslation("IP Address", "LicenseInfo2")
                    lblSelector.Text = GetTranslation("0x2", "LicenseInfo2")
                ElseIf .locking_crit = 1010 Then
                    lblCriteria.Text = GetTranslation("Custom", "LicenseInfo2")
                    lblSelector.Text = GetTranslation("0x1010", "LicenseInfo2")
                ElseIf .locking_crit = 2010 Then
                    lblCriteria.Text = GetTranslation("Custom", "LicenseInfo2")
                    lblSelector.Text = GetTranslation("0x2010", "LicenseInfo2")
                ElseIf .locking_crit = 3010 Then
                    lblCriteria.Text = GetTranslation("Custom", "LicenseInfo2")
                    lblSelector.Text = GetTranslation("0x3010", "LicenseInfo2")
                ElseIf .locking_crit = 3014 Then
                    lblCriteria.Text = GetTranslation("Custom", "LicenseInfo2")
                    lblSelector.Text = GetTranslation("0x3014", "LicenseInfo2")
                End If
                ' The locking code is shown for every license whose TypeOfLicense is not 1,
                ' whether or not locking_crit matched a listed value.
                lblCode.Text = .locking_code
            End If
        End With

        'Hide Network options if standalone
        If LMLicense.StandaloneLicense = True Then
            lblServer.Text = ""
            lblTotal.Text = ""

            LicenseServerGroupBox.Enabled = False
            ServerLabel.Enabled = False
            TotalLicensesLabel.Enabled = False
            Exit Sub
        End If

        ' Only network licenses reach this point, so the server name and license count are shown
        ' only for them.
        lblServer.Text = LMLicense.ServerName
        lblTotal.Text = CStr(LMLicense.num_licenses)

    End Sub

    ''' <summary>
    ''' Sets the captions, and sample values for the data labels, from fixed text passed through
    ''' GetTranslation. When called from Load, the data labels are replaced afterwards.
    ''' </summary>
    Public Sub DoControlsTranslation()
        LicenseGroupBox.Text = GetTranslation("License", "LicenseInfoForm1")
        lblDays.Text = GetTranslation("364", "LicenseInfoForm1")
        lblVersion.Text = GetTranslation("9.5", "LicenseInfoForm1")
        lblLicense.Text = GetTranslation("EtabNL ", "LicenseInfoForm1")
        LicenseVersionLabel.Text = GetTranslation("License Version", "LicenseInfoForm1")
        FeatureLabel.Text = GetTranslation("Feature", "LicenseInfoForm1")
        DaysLeftLabel.Text = GetTranslation("Number of days left on License", "LicenseInfoForm1")
        lblType.Text = GetTranslation("Normal Network", "LicenseInfoForm1")
        TypeLabel.Text = GetTranslation("Type", "LicenseInfoForm1")
        LicenseServerGroupBox.Text = GetTranslation("License Server", "LicenseInfoForm1")
        lblTotal.Text = GetTranslation("10", "LicenseInfoForm1")
        ServerLabel.Text = GetTranslation("Server", "LicenseInfoForm1")
        TotalLicensesLabel.Text = GetTranslation("Total # of Licenses on Server", "LicenseInfoForm1")
        LockingGroupBox.Text = GetTranslation("Locking Data ", "LicenseInfoForm1")
        lblCode.Text = GetTranslation("0x23770", "LicenseInfoForm1")
        CodeLabel.Text = GetTranslation("Code", "LicenseInfoForm1")
        lblSelector.Text = GetTranslation("0x4", "LicenseInfoForm1")
        lblCriteria.Text = GetTranslation("Disk ID ", "LicenseInfoForm1")
        LockingCriteriaLabel.Text = GetTranslation("Locking Criteria", "LicenseInfoForm1")
        SelectorLabel.Text = GetTranslation("Selector", "LicenseInfoForm1")
        cmdOK.Text = GetTranslation("OK", "LicenseInfoForm1")

    End Sub

    ''' <summary>
    ''' Returns s1 exactly as given, so each caption is the literal English text passed in.
    ''' </summary>
    Private Function GetTranslation(ByVal s1 As String, ByVal s2 As String) As String
        Dim s As String

        s = s1

        Return s
    End Function

End Class
