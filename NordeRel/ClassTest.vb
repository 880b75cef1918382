' Checks that the active Revit selection holds exactly one element and that this element is a
' Rebar. It returns Cancelled otherwise, and Succeeded without opening a transaction or changing
' the document when the check passes.
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Structure
Imports Autodesk.Revit.Attributes
Imports Autodesk.Revit.DB.Visual
Imports System.Collections.Generic


<Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual), System.Runtime.InteropServices.Guid("8c0dee78-9b10-4b01-b85f-d1f933a8d6b8")> _
Public Class ClassTest
    Implements Autodesk.Revit.UI.IExternalCommand

    Public Function Execute(commandData As Autodesk.Revit.UI.ExternalCommandData, ByRef message As String, unused As Autodesk.Revit.DB.ElementSet) As Autodesk.Revit.UI.Result Implements Autodesk.Revit.UI.IExternalCommand.Execute

        Dim pDoc As Document = commandData.Application.ActiveUIDocument.Document
        Dim hostIds As List(Of ElementId) = New List(Of ElementId)
        hostIds.AddRange(commandData.Application.ActiveUIDocument.Selection.GetElementIds)

        SetRevitApplication(commandData.Application)
        ' Zero or several selected elements cancel silently, with no message shown.
        If (hostIds.Count() <> 1) Then
            Return Autodesk.Revit.UI.Result.Cancelled
        ElseIf ((TypeOf (pDoc.GetElement(hostIds.First)) Is Autodesk.Revit.DB.Structure.Rebar) = Nothing) Then
            ' Reached when the element is not a Rebar, because comparing the Boolean from TypeOf
            ' with Nothing compares it with False.
            MsgBox("Not a  valid host")
            Return Autodesk.Revit.UI.Result.Cancelled
        End If

        Return Autodesk.Revit.UI.Result.Succeeded
    End Function


End Class
