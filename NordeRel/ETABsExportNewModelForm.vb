''' <summary>
''' Centers this form on screen when it loads.
''' </summary>
Public Class ETABsExportNewModelForm

    Private Sub ETABsExportNewModelForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        CenterForm(Me)
    End Sub
End Class
