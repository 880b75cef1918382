Imports Autodesk.Revit.UI

Public Class CountElementsCommand
        Implements Autodesk.Revit.UI.IExternalCommand
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Both counters run in turn. Their Boolean results are ignored, and the command always
        ''' returns Succeeded.
        ''' </summary>
        Public Function Execute(ByVal commandData As Autodesk.Revit.UI.ExternalCommandData, ByRef message As String, ByVal elements As Autodesk.Revit.DB.ElementSet) As Autodesk.Revit.UI.Result Implements Autodesk.Revit.UI.IExternalCommand.Execute

            ' The order of these two calls does not change the outcome, since each counter returns
            ' True whatever document it receives, Nothing included.
            CountWalls(commandData.Application.ActiveUIDocument)
            CountBeamsAndBraces(commandData.Application.ActiveUIDocument)

            Return Autodesk.Revit.UI.Result.Succeeded
        End Function

        ''' <summary>
        ''' Assigning to the function name sets its return value, so CountWalls gives True for every
        ''' input.
        ''' </summary>
        Private Function CountWalls(ByVal m_revit As UIDocument) As Boolean
        CountWalls = True
    End Function

    ''' <summary>
    ''' Like CountWalls, the assignment to the function name makes the result True for any document
    ''' passed in.
    ''' </summary>
    Private Function CountBeamsAndBraces(ByVal m_revit As UIDocument) As Boolean

        CountBeamsAndBraces = True

    End Function


End Class
