' Stand-in for Revit 2019's application and UI layer: Autodesk.Revit.ApplicationServices (Application, LanguageType),
' Autodesk.Revit.Creation.Application, Autodesk.Revit.UI (UIApplication, UIDocument, ExternalCommandData, IExternalCommand,
' Result), Autodesk.Revit.UI.Selection.Selection and Autodesk.Revit.Attributes. The host stand-in builds these objects.
Imports Autodesk.Revit.DB

Namespace Autodesk.Revit.ApplicationServices

    Public Enum LanguageType
        English_USA = 0
        German = 1
        Chinese_Simplified = 6
    End Enum

    ''' <summary>The running Revit 2019 session: version facts, content library folders and the shared-parameter file.</summary>
    Public Class Application
        Private ReadOnly m_libraryPaths As New Dictionary(Of String, String)

        ''' <summary>libraryFolder is the content library (families and type catalogs) that GetLibraryPaths names.</summary>
        Public Sub New(libraryFolder As String)
            If Not String.IsNullOrEmpty(libraryFolder) Then m_libraryPaths("Imperial Library") = libraryFolder
        End Sub

        Public ReadOnly Property VersionNumber As String = "2019"
        Public ReadOnly Property VersionBuild As String = "20180216_1515(x64)"
        Public ReadOnly Property VersionName As String = "Autodesk Revit 2019"
        Public ReadOnly Property Language As LanguageType = LanguageType.English_USA
        Public ReadOnly Property Create As New Autodesk.Revit.Creation.Application()
        Public Property SharedParametersFilename As String = ""

        ''' <summary>A copy of the library name to folder map.</summary>
        Public Function GetLibraryPaths() As IDictionary(Of String, String)
            Return New Dictionary(Of String, String)(m_libraryPaths)
        End Function

        ''' <summary>Reads the file named by SharedParametersFilename; Nothing when no such file exists.</summary>
        Public Function OpenSharedParameterFile() As DefinitionFile
            If String.IsNullOrEmpty(SharedParametersFilename) OrElse Not IO.File.Exists(SharedParametersFilename) Then Return Nothing
            Return DefinitionFile.Load(SharedParametersFilename)
        End Function
    End Class
End Namespace

Namespace Autodesk.Revit.Creation

    ''' <summary>Factory for application-level objects (Application.Create).</summary>
    Public Class Application
        Public Function NewCategorySet() As CategorySet
            Return New CategorySet()
        End Function

        Public Function NewCurveArray() As CurveArray
            Return New CurveArray()
        End Function

        Public Function NewInstanceBinding(categories As CategorySet) As InstanceBinding
            Return New InstanceBinding(categories)
        End Function
    End Class
End Namespace

Namespace Autodesk.Revit.UI

    Public Enum Result
        Failed = -1
        Succeeded = 0
        Cancelled = 1
    End Enum

    Public Interface IExternalCommand
        Function Execute(commandData As ExternalCommandData, ByRef message As String, elements As ElementSet) As Result
    End Interface

    Public Class UIApplication
        Public Sub New(application As Autodesk.Revit.ApplicationServices.Application, activeUIDocument As UIDocument)
            Me.Application = application
            Me.ActiveUIDocument = activeUIDocument
        End Sub

        Public ReadOnly Property Application As Autodesk.Revit.ApplicationServices.Application
        Public ReadOnly Property ActiveUIDocument As UIDocument
    End Class

    Public Class UIDocument
        Public Sub New(document As Document)
            Me.Document = document
        End Sub

        Public ReadOnly Property Document As Document
        Public ReadOnly Property Selection As New Autodesk.Revit.UI.Selection.Selection()
    End Class

    ''' <summary>What Revit hands an external command.</summary>
    Public Class ExternalCommandData
        Public Sub New(application As UIApplication)
            Me.Application = application
        End Sub

        Public ReadOnly Property Application As UIApplication
    End Class
End Namespace

Namespace Autodesk.Revit.UI.Selection

    ''' <summary>The ids of the elements the user has selected.</summary>
    Public Class Selection
        Private m_ids As New List(Of ElementId)

        Public Function GetElementIds() As ICollection(Of ElementId)
            Return New List(Of ElementId)(m_ids)
        End Function

        Public Sub SetElementIds(ids As ICollection(Of ElementId))
            m_ids = New List(Of ElementId)(ids)
        End Sub
    End Class
End Namespace

Namespace Autodesk.Revit.Attributes

    Public Enum TransactionMode
        Manual = 1
    End Enum

    Public Enum RegenerationOption
        Manual = 1
    End Enum

    <AttributeUsage(AttributeTargets.Class)>
    Public Class TransactionAttribute
        Inherits Attribute
        Public Sub New(mode As TransactionMode)
            Me.Mode = mode
        End Sub
        Public ReadOnly Property Mode As TransactionMode
    End Class

    <AttributeUsage(AttributeTargets.Class)>
    Public Class RegenerationAttribute
        Inherits Attribute
        Public Sub New(regenerationOption As RegenerationOption)
            Me.Option = regenerationOption
        End Sub
        Public ReadOnly Property [Option] As RegenerationOption
    End Class
End Namespace
