' Stand-in for Revit 2019 itself, the host program that starts add-ins. It reads the *.addin manifests in
' <CommonApplicationData>\Autodesk\Revit\Addins\2019 (under Mono /usr/share/Autodesk/Revit/Addins/2019), opens a
' project file (the stand-in document's XML form, stubs/RevitAPI/DocumentXml.vb) and runs one external command on
' it, on an STA thread, as Revit's External Tools menu does. Name project files *.rvt, as Revit does: the export
' writes its report beside the project as <project>.xml.
'
' Usage: mono RevitHost.exe [project.rvt] ["command Text or FullClassName"] [--select id,id,...]
'   without a command   lists the commands of every manifest (menu Text and FullClassName)
'   project.rvt         the project the command runs on; a missing or empty file opens as a new project made
'                       from the default template (Templates/Default.rte: a level, materials, a wall and a floor type);
'                       it is saved back only when the command returns Succeeded
'   --select ids        the element ids selected when the command starts
' Exit code: 0 when the command succeeded (or the list was printed), 1 when it was cancelled or failed,
'            2 for an unknown command, a project file that can't be read, or a bad command line.
Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports System.Xml.Linq
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI

Public Module Program

    ''' <summary>One command entry of a manifest.</summary>
    Private Class AddInCommand
        Public Text As String
        Public FullClassName As String
        Public AssemblyPath As String
    End Class

    Function Main(args As String()) As Integer
        ' Revit is a native program: an add-in in it finds no managed entry assembly, so My.Application.Info names the
        ' add-in's own folder. The host runs in a second application domain, which has none either.
        If AppDomain.CurrentDomain.IsDefaultAppDomain() Then
            Dim revit As AppDomain = AppDomain.CreateDomain("Revit", Nothing, AppDomain.CurrentDomain.SetupInformation)
            revit.SetData("args", args)
            revit.DoCallBack(Sub() AppDomain.CurrentDomain.SetData("exit", Main(DirectCast(AppDomain.CurrentDomain.GetData("args"), String()))))
            Return CInt(revit.GetData("exit"))
        End If
        Dim positional As New List(Of String)
        Dim selected As New List(Of ElementId)
        Dim i As Integer = 0
        While i < args.Length
            If args(i) = "--select" AndAlso i + 1 < args.Length Then
                i += 1
                For Each s In args(i).Split(","c)
                    Dim n As Integer
                    If Not Integer.TryParse(s.Trim(), n) Then Return Fail("Not an element id: '" & s & "'.")
                    selected.Add(New ElementId(n))
                Next
            ElseIf args(i).StartsWith("--") OrElse positional.Count = 2 Then
                Return Fail("Usage: mono RevitHost.exe [project.rvt] [""command Text or FullClassName""] [--select id,id,...]")
            Else
                positional.Add(args(i))
            End If
            i += 1
        End While

        Dim commands As List(Of AddInCommand) = ReadManifests()
        If positional.Count < 2 Then
            ListCommands(commands)
            Return 0
        End If
        Dim wanted As String = positional(1)
        Dim command As AddInCommand = commands.FirstOrDefault(Function(c) String.Equals(c.Text, wanted, StringComparison.OrdinalIgnoreCase) OrElse
                                                                  String.Equals(c.FullClassName, wanted, StringComparison.OrdinalIgnoreCase))
        If command Is Nothing Then
            Console.WriteLine("No add-in command '" & wanted & "' in the manifests.")
            ListCommands(commands)
            Return 2
        End If

        Dim projectPath As String = Path.GetFullPath(positional(0))
        Dim doc As Document
        Try
            doc = OpenProject(projectPath)
        Catch ex As Exception
            Return Fail("Cannot read the project file '" & projectPath & "': " & ex.Message)
        End Try
        Dim uiDoc As New UIDocument(doc)
        uiDoc.Selection.SetElementIds(selected)
        Dim library As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Library")
        Dim data As New ExternalCommandData(New UIApplication(New Autodesk.Revit.ApplicationServices.Application(library), uiDoc))

        Console.WriteLine("Running '" & command.Text & "' (" & command.FullClassName & ") on " & projectPath)
        Dim result As Result = Result.Failed
        Dim message As String = ""
        ' Revit runs external commands on its UI thread, a single-threaded apartment; the add-in's forms need one.
        Dim worker As New Thread(Sub() result = Execute(command, data, message))
        worker.SetApartmentState(ApartmentState.STA)
        worker.Start()
        worker.Join()

        Console.WriteLine("Result: " & result.ToString())
        If Not String.IsNullOrEmpty(message) Then Console.WriteLine("Message: " & message)
        If result <> Result.Succeeded Then
            Console.WriteLine("The project was left unchanged.")
            Return 1
        End If
        Try
            doc.Save(projectPath)
        Catch ex As Exception
            Console.WriteLine("Cannot save the project file '" & projectPath & "': " & ex.Message)
            Return 1
        End Try
        Console.WriteLine("Saved " & projectPath)
        Return 0
    End Function

    ''' <summary>Opens a project file; a missing or empty one is a new project from the default template.</summary>
    Public Function OpenProject(projectPath As String) As Document
        If Directory.Exists(projectPath) OrElse File.Exists(projectPath) AndAlso File.ReadAllText(projectPath).Trim() <> "" Then Return Document.Open(projectPath)
        Dim doc As Document = Document.Open(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Templates", "Default.rte"))
        doc.PathName = projectPath
        Return doc
    End Function

    ''' <summary>Loads the add-in assembly, creates the command's class and calls Execute, as Revit does.</summary>
    Private Function Execute(command As AddInCommand, data As ExternalCommandData, ByRef message As String) As Result
        Dim instance As IExternalCommand
        If Not File.Exists(command.AssemblyPath) Then
            message = "The add-in assembly " & command.AssemblyPath & " does not exist."
            Return Result.Failed
        End If
        Try
            Dim addIn As Assembly = Assembly.LoadFrom(command.AssemblyPath)
            Dim commandType As Type = addIn.GetType(command.FullClassName)
            If commandType Is Nothing Then
                message = "Class " & command.FullClassName & " not found in " & command.AssemblyPath & "."
                Return Result.Failed
            End If
            instance = TryCast(Activator.CreateInstance(commandType), IExternalCommand)
            If instance Is Nothing Then
                message = command.FullClassName & " does not implement IExternalCommand."
                Return Result.Failed
            End If
        Catch ex As Exception
            message = "Cannot load the add-in " & command.AssemblyPath & ": " & ex.Message
            Return Result.Failed
        End Try
        System.Windows.Forms.Application.EnableVisualStyles()
        Try
            Return instance.Execute(data, message, New ElementSet())
        Catch ex As Exception
            ' Revit reports an exception that escapes a command and treats the command as failed.
            message = "The command threw " & ex.ToString()
            Return Result.Failed
        End Try
    End Function

    ''' <summary>The command entries of every *.addin manifest in Revit 2019's shared add-ins folder.</summary>
    Private Function ReadManifests() As List(Of AddInCommand)
        Dim folder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Autodesk", "Revit", "Addins", "2019")
        Dim found As New List(Of AddInCommand)
        If Not Directory.Exists(folder) Then Return found
        For Each manifest In Directory.GetFiles(folder, "*.addin").OrderBy(Function(f) f, StringComparer.Ordinal)
            Dim xml As XDocument
            Try
                ' Read as text first: the byte order mark decides the encoding, whatever the declaration says.
                xml = XDocument.Parse(File.ReadAllText(manifest))
            Catch ex As Exception
                Console.WriteLine("Skipped manifest " & manifest & ": " & ex.Message)
                Continue For
            End Try
            For Each addIn In xml.Root.Elements("AddIn").Where(Function(a) CStr(a.Attribute("Type")) = "Command")
                found.Add(New AddInCommand With {
                    .Text = Trim(CStr(addIn.Element("Text"))),
                    .FullClassName = Trim(CStr(addIn.Element("FullClassName"))),
                    .AssemblyPath = HostPath(Trim(CStr(addIn.Element("Assembly"))), folder)})
            Next
        Next
        Return found
    End Function

    ''' <summary>A manifest's Windows path as this system names it: backslashes become the local separator, and a
    ''' relative path is taken from the manifest's folder.</summary>
    Private Function HostPath(manifestPath As String, folder As String) As String
        If Path.DirectorySeparatorChar <> "\"c Then manifestPath = manifestPath.Replace("\"c, Path.DirectorySeparatorChar)
        Return Path.Combine(folder, manifestPath)
    End Function

    Private Sub ListCommands(commands As List(Of AddInCommand))
        Console.WriteLine("External Tools (" & commands.Count & " commands):")
        For Each c In commands
            Console.WriteLine("  " & c.Text & "   [" & c.FullClassName & "]")
        Next
    End Sub

    Private Function Fail(text As String) As Integer
        Console.WriteLine(text)
        Return 2
    End Function

End Module
