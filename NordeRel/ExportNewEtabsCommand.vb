''' <summary>
''' Export to Create New ETABS SAFE or SAP2000 Model: the flow of ExportEtabsCommand, writing a
''' model to be created rather than updated.
''' </summary>
<System.Runtime.InteropServices.Guid("CB874490-D764-4B85-8A5F-D5C5B9D1107A"), _
    Autodesk.Revit.Attributes.TransactionAttribute(Autodesk.Revit.Attributes.TransactionMode.Manual), _
    Autodesk.Revit.Attributes.RegenerationAttribute(Autodesk.Revit.Attributes.RegenerationOption.Manual)> _
Public Class ExportNewEtabsCommand
    Inherits ExportEtabsCommand

    Protected Overrides ReadOnly Property UpdateEtabsModel As Boolean
        Get
            Return False
        End Get
    End Property
End Class
