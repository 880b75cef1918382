''' <summary>
''' Declares the frmOpenFile class; its body defines no members or logic.
''' </summary>
Public Class frmOpenFile

End Class
