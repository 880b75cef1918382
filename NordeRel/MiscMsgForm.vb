' Shows a license-expiry warning when the form loads. The first label gives the license type and
' the days left, and the second label gets a follow-up message for that license type. Closing the
' form goes through the shared OK handler.
Option Strict Off
Option Explicit On

Friend Class MiscMsgForm
	Inherits System.Windows.Forms.Form

    Private Sub Me_Load(ByVal eventSender As Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        CenterForm(Me)
        lblX0.Text = "Your CydeRen " & TypeOfLicense & " License will expire in " & LMLicense.NumberDaysLeft
        ' Exactly 1 gives "day."; any other count, including 0, gives "days."
        If LMLicense.NumberDaysLeft = 1 Then
            lblX0.Text = lblX0.Text & " day."
        Else
            lblX0.Text = lblX0.Text & " days."
        End If
        ' A license type that matches none of the five cases leaves lblX1's text and lblX2's
        ' visibility as they were set in the designer.
        Select Case TypeOfLicense
            Case "Trial Standalone"
                lblX1.Text = "Contact sales@vendor.example to purchase the software."
                lblX2.Visible = False
            Case "Standalone"
                lblX1.Text = "You can renew your license by running StandAloneKey.exe"
                lblX2.Visible = False
            Case "Commuter"
                lblX1.Text = ""
                lblX2.Visible = False
            Case "Trial Network"
                lblX1.Text = "Contact sales@vendor.example to purchase the software"
                lblX2.Visible = False
            Case "Network"
                lblX1.Text = "Contact your IT manager to renew your Network license."
                lblX2.Visible = False
        End Select
        Beep()
        Beep()
    End Sub

    Private Sub cmdOK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOK.Click
        DoFormOK(Me)
    End Sub
End Class
