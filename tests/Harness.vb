Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI

''' <summary>
''' Runs an add-in command as the host stand-in does (an STA thread, the real ExternalCommandData on a project
''' opened from its XML form, the content library beside the tests) and answers the windows it opens, as a user
''' would: an answer waits for a window with the given title, then acts on it; a message box that no answer
''' expects is noted in Messages and closed with its first button.
''' </summary>
Friend Class CommandRun
    Friend ReadOnly Messages As New List(Of String)
    Friend Result As Result = Result.Failed
    Friend Message As String = ""
    Private ReadOnly mAnswers As New Queue(Of KeyValuePair(Of String, Func(Of Form, Boolean)))

    ''' <summary>The folder of a test's own copy of a project.</summary>
    Friend Shared Function NewFolder() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), "NordeRelTests", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ''' <summary>Copies the host stand-in's sample project into a new folder and returns its path.</summary>
    Friend Shared Function CopySample() As String
        Dim target As String = Path.Combine(NewFolder(), "Sample.rvt")
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Samples", "Sample.rvt"), target)
        Return target
    End Function

    ''' <summary>Exports the document with ExportEtabsCommand to exr, answering its windows with OK; edit, when given, changes
    ''' the records just before they are written.</summary>
    Friend Shared Sub Export(doc As Document, exr As String, Optional edit As Action = Nothing)
        Dim run = New CommandRun().
            Answer("Export to Update Existing ETABS SAFE or SAP2000 Model", Click("cmdOK")).
            Answer("Exporting to Create New ETABS SAFE or SAP2000 Model", Click("cmdOK")).
            Answer("Save EXR File", Function(f)
                                        edit?.Invoke()
                                        Return ChooseFile(exr)(f)
                                    End Function).
            Run(New NordeRel.ExportEtabsCommand(), doc)
        Xunit.Assert.Equal(Result.Succeeded, run.Result)
    End Sub

    ''' <summary>When a window titled <paramref name="title"/> shows, runs <paramref name="act"/> on it (on its
    ''' thread); the answer is used up when it returns True, else tried again.</summary>
    Friend Function Answer(title As String, act As Func(Of Form, Boolean)) As CommandRun
        mAnswers.Enqueue(New KeyValuePair(Of String, Func(Of Form, Boolean))(title, act))
        Return Me
    End Function

    ''' <summary>Clicks the named (or captioned) button once it is enabled.</summary>
    Friend Shared Function Click(name As String) As Func(Of Form, Boolean)
        Return Function(f)
                   Dim b As Button = FindControl(Of Button)(f, name)
                   If b Is Nothing OrElse Not b.Enabled Then Return False
                   b.PerformClick()
                   Return True
               End Function
    End Function

    ''' <summary>Fills a file dialog's file name and confirms it.</summary>
    Friend Shared Function ChooseFile(fileName As String) As Func(Of Form, Boolean)
        Return Function(f)
                   f.Controls.OfType(Of ComboBox).Where(Function(c) c.GetType() Is GetType(ComboBox)).ElementAt(1).Text = fileName
                   f.Controls.OfType(Of Button).First(Function(b) b.Text = "Save" OrElse b.Text = "Open").PerformClick()
                   Return True
               End Function
    End Function

    Friend Shared Function FindControl(Of T As Control)(parent As Control, name As String) As T
        For Each c As Control In parent.Controls
            If TypeOf c Is T AndAlso (c.Name = name OrElse c.Text = name) Then Return DirectCast(c, T)
            Dim inner As T = FindControl(Of T)(c, name)
            If inner IsNot Nothing Then Return inner
        Next
        Return Nothing
    End Function

    ''' <summary>Runs the command on the document with the given selection; fails the test after two minutes.</summary>
    Friend Function Run(command As IExternalCommand, doc As Document, ParamArray selection() As Integer) As CommandRun
        Dim uiDoc As New UIDocument(doc)
        uiDoc.Selection.SetElementIds(selection.Select(Function(i) New ElementId(i)).ToList())
        Dim library As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Library")
        Dim data As New ExternalCommandData(New UIApplication(New Autodesk.Revit.ApplicationServices.Application(library), uiDoc))
        Dim worker As New Thread(Sub()
                                     Dim text As String = ""
                                     Result = command.Execute(data, text, New ElementSet())
                                     Message = text
                                 End Sub)
        worker.SetApartmentState(ApartmentState.STA)
        worker.Start()
        Dim deadline As Date = Now.AddMinutes(2)
        While Not worker.Join(100)
            If Now > deadline Then
                worker.Abort()
                Throw New TimeoutException("The command did not finish; open windows: " &
                    String.Join(", ", Application.OpenForms.Cast(Of Form).Select(Function(f) f.Text)) & "; messages: " & String.Join(" | ", Messages))
            End If
            For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
                ' A window is answered once it has shown (loaded, with its Shown handler started), as a user sees it.
                If Not f.Visible OrElse f.IsDisposed OrElse Not CBool(GetType(Form).GetField("shown_raised", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(f)) Then Continue For
                If mAnswers.Count > 0 AndAlso f.Text = mAnswers.Peek().Key Then
                    Dim act = mAnswers.Peek().Value
                    If CBool(f.Invoke(Function() act(f))) Then mAnswers.Dequeue()
                ElseIf f.GetType().FullName = "System.Windows.Forms.MessageBox+MessageBoxForm" Then
                    Messages.Add(CStr(f.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(f)))
                    f.Invoke(Sub() f.Controls.OfType(Of Button).First().PerformClick())
                End If
            Next
        End While
        Return Me
    End Function
End Class
