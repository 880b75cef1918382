''' <summary>
''' Shows the about box with fixed version and release labels and the build number from
''' RevitDBUtils, opens the license form as a modal dialog, and closes through DoFormOK, while the
''' timer handler steps the form's opacity up and down.
''' </summary>
Public Class frmAbout

    ''' <summary>
    ''' Opacity step in hundredths, so 10 moves opacity by 0.1 per tick.
    ''' </summary>
    Dim increment As Long
    Dim DoingEvent As Long
    Dim totControlsVisible As Long

    Private Sub frmAbout_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        Call CenterForm(Me)
        
        lblVersion.Text = "Version 2019.0"
        lblRelease.Text = "Release 2019.0"
        lblBuild.Text = "Build: " & RevitDBUtils.RevitBuild()

        DoingEvent = False
        If DoingEvent = 1 Then
            InitializeTimer()
            increment = 10
        End If
    End Sub
    Private Sub InitializeTimer()
        timTimer.Interval = 200
        timTimer.Enabled = True
    End Sub
    Private Sub timTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timTimer.Tick
        ' Reverses direction before overshooting, e.g. opacity 0.95 plus 0.1 would exceed 1, so
        ' increment becomes -10 and opacity drops to 0.85.
        If Me.Opacity + increment / 100 > 1 Then increment = -10
        If Me.Opacity + increment / 100 < 0 Then increment = 10
        Me.Opacity = Me.Opacity + increment / 100
    End Sub

    Private Sub cmdOK_Click_1(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOK.Click
        Call DoFormOK(Me)
    End Sub
    Private Sub cmdLicense_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdLicense.Click
        Dim licenseForm As LicenseInfoForm
        licenseForm = New LicenseInfoForm
        ' ShowDialog blocks until the license form closes, and a modal form is not disposed on
        ' close, so Dispose follows.
        licenseForm.ShowDialog()
        licenseForm.Dispose()

    End Sub
End Class
