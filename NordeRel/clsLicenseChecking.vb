''' <summary>
''' Shows a fixed message box when TrySomeCodeHere is called.
''' </summary>
Public Class clsLicenseChecking

    Public Sub TrySomeCodeHere()

        MsgBox("Inside code now")

    End Sub

End Class
