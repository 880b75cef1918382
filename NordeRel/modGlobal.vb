' Holds process-wide state and helpers shared across the add-in: the Revit UI application, the
' add-in folder path, the form-cancel flag and unit axis vectors. SetRevitApplication stores the
' application and hooks assembly resolution. InitializeLevel fills the folder path that LoadDLL
' puts in front of every library name, so it must run first. CheckOnLicense reads license state
' gathered elsewhere and may show a reminder dialog, while OverAllGlobalError shuts down logging,
' XML output and the license after a failure. The dialog helpers return an empty string when the
' user cancels.
Option Strict Off
Option Explicit On

Imports Autodesk.Revit.DB

Module modGlobal


    ''' <summary>
    ''' Passed by reference to the kernel32 GlobalMemoryStatus routine, which fills it by position,
    ''' so the order and 32-bit width of these fields must not change.
    ''' </summary>
    Structure MEMORYSTATUS

        Dim dwLength As Integer ' sizeof(MEMORYSTATUS)
        Dim dwMemoryLoad As Integer ' percent of memory in use
        Dim dwTotalPhys As Integer ' bytes of physical memory
        Dim dwAvailPhys As Integer ' free physical memory bytes
        Dim dwTotalPageFile As Integer  ' bytes of paging file
        Dim dwAvailPageFile As Integer  ' free bytes of paging file
        Dim dwTotalVirtual As Integer ' user bytes of address space
        Dim dwAvailVirtual As Integer ' free user bytes

    End Structure

    Declare Sub GlobalMemoryStatus Lib "kernel32" (ByRef lpmstMemStat As MEMORYSTATUS)
    ''' <summary>
    ''' Has no Unicode or Auto modifier, so the path is marshalled as an ANSI string to match the
    ''' LoadLibraryA entry point; a zero handle means the load failed.
    ''' </summary>
    Declare Function LoadLibrary Lib "kernel32" Alias "LoadLibraryA" (ByVal lpLibFileName As String) As IntPtr
    Declare Function FreeLibrary Lib "kernel32" (ByVal hLibModule As IntPtr) As Integer


    Friend Const VER_PLATFORM_WIN32_NT As Integer = 2
    Friend Const VER_PLATFORM_WIN32_WINDOWS As Integer = 1

    Friend Const ZENLELIX_Name As String = "Sample Engineering Software"


    ''' <summary>
    ''' Set by InitializeLevel to the application folder with a trailing backslash, so a bare file
    ''' name can be appended directly; it stays Nothing until then.
    ''' </summary>
    Friend ExecutableFilePath As String

    Friend FormCancelled As Boolean
    Friend DoRevitSelectedItemsOnly As Boolean

    'Make available a progamlevel global variable
    Friend Const LEVEL_NONLINEAR As Short = 1
    Friend Const NumberProgramLevels As Short = 1
    Friend ProgramLevel As Long
    ''' <summary>
    ''' The upper bound is NumberProgramLevels, so the array has slots 0 and 1; InitializeLevel
    ''' fills only slot 1.
    ''' </summary>
    Friend ProgramLevelName(NumberProgramLevels) As String

    Friend VendorAns As Double = 1321
    Friend ProgramCode As Double = 597

    Friend globXAxis As XYZ = New XYZ(1.0, 0.0, 0.0)
    Friend globYAxis As XYZ = New XYZ(0.0, 1.0, 0.0)
    Friend globZAxis As XYZ = New XYZ(0.0, 0.0, 1.0)

    Friend Function GetFormCancelled() As Boolean
        GetFormCancelled = FormCancelled
    End Function

    Friend Sub SetFormCancelled(ByVal b As Boolean)
        FormCancelled = b
    End Sub

    Friend Function OnAssemblyResolve(ByVal sender As Object, ByVal args As System.ResolveEventArgs) As System.Reflection.Assembly
        Dim thisAssembly As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()

        ' Sends every failed assembly lookup in the AppDomain to the REX framework resolver, with
        ' the fixed version string "2019" and this assembly; whatever that resolver returns
        ' becomes the result.
        Return Autodesk.REX.Framework.REXAssemblies.Resolve(sender, args, "2019", thisAssembly)   'updated to "2019"


    End Function

    Friend pApplication As Autodesk.Revit.UI.UIApplication

    Friend Sub SetRevitApplication(ByRef pApp As Autodesk.Revit.UI.UIApplication)

        pApplication = pApp

        ' Each call adds another subscription to the domain-wide AssemblyResolve event, and this
        ' module has no matching RemoveHandler, so calling it again registers the resolver again.
        AddHandler AppDomain.CurrentDomain.AssemblyResolve, New ResolveEventHandler(AddressOf OnAssemblyResolve)

    End Sub
    Friend Sub InitializeLevel()

        ExecutableFilePath = My.Application.Info.DirectoryPath
        ' The backslash is added only when it is missing, so C:\Addin and C:\Addin\ both end up as
        ' C:\Addin\ and LoadDLL can append Foo.dll directly.
        If Right(ExecutableFilePath, 1) <> "\" Then
            ExecutableFilePath = ExecutableFilePath & "\"
        End If

        ProgramLevelName(1) = " "

        MainLM()

    End Sub

    ''' <summary>
    ''' Returns True with the handle in hDLL, or False with a critical message unless bSilent is
    ''' set. If InitializeLevel has not run, ExecutableFilePath is Nothing and only the bare DLL
    ''' name is passed to LoadLibrary.
    ''' </summary>
    Friend Function LoadDLL(ByVal DLL As String, ByRef hDLL As IntPtr, Optional ByVal bSilent As Boolean = False) As Boolean
        Dim DLLPath As String = ""
        LoadDLL = False
        DLLPath = ExecutableFilePath & DLL
        hDLL = LoadLibrary(DLLPath)
        If (hDLL = IntPtr.Zero) Then
            If Not bSilent Then MsgBox("File " & DLLPath & " Not Found!!", MsgBoxStyle.Critical)
        Else
            LoadDLL = True
        End If
    End Function
    Friend Sub CheckOnLicense()

        Dim retVal As Integer

        ' check on how many days we have left and see if we need to allow access
        ' or resort to pulling out cards for password
        On Error GoTo dErr:

        ' Any runtime error inside this block jumps to dErr, which exits without reporting, so a
        ' failed check never stops the program.
        With LMLicense

            ' A zero handle or a set LMError exits with KeyFound left untouched, while ErrorNum 50
            ' clears KeyFound before exiting.
            If LMHandle = 0 Then
                ' we have a problem so allow program to continue..
                Exit Sub
            End If

            If .LMError = True Then
                ' we have a problem so allow program to continue..
                Exit Sub
            End If

            If .ErrorNum = 50 Then
                KeyFound = False
                'is the trial license
                Exit Sub
            End If

            ' A day count outside 0 to 750 is treated as bad data: ErrorNum becomes 30 and
            ' KeyFound is cleared, so no dialog is shown.
            If .NumberDaysLeft < 0 Or .NumberDaysLeft > 750 Then
                ' necomm failed somehow or some kind of error
                .ErrorNum = 30
                KeyFound = False
                Exit Sub
            End If

            If .TypeOfLicense <> 1 And .Locked = False Then
                .ErrorNum = 40
                KeyFound = False
                Exit Sub
            End If

            ' Trial names show the dialog on every call. Network and Standalone show it below 30
            ' days, and Commuter below 5 days, but only while ShowMessage is True; at or above the
            ' threshold ShowMessage is set True again. Example: Standalone with 12 days left and
            ' ShowMessage True shows the dialog, but with 45 days left it only resets the flag.
            Select Case TypeOfLicense
                Case "Trial Standalone", "Trial Network"
                    Dim msgForm As MiscMsgForm = New MiscMsgForm()
                    msgForm.ShowDialog()
                    msgForm.Dispose()
                Case "Network", "Standalone"
                    If .NumberDaysLeft >= 30 Then
                        ' set message display back to go once we roll past the 30 day time
                        ' frame..
                        .ShowMessage = True
                    Else
                        ' we have less than 30 days left. Show us some messages...
                        If .ShowMessage = True Then
                            Dim msgForm As MiscMsgForm = New MiscMsgForm()
                            msgForm.ShowDialog()
                            msgForm.Dispose()
                        End If
                    End If
                Case "Commuter"
                    If .NumberDaysLeft >= 5 Then
                        ' set message display back to go once we roll past the 5 day time
                        ' frame..
                        .ShowMessage = True
                    Else
                        ' we have less than 5 days left. Show us some messages...
                        If .ShowMessage Then
                            Dim msgForm As MiscMsgForm = New MiscMsgForm()
                            msgForm.ShowDialog()
                            msgForm.Dispose()
                        End If
                    End If
            End Select

        End With
        Exit Sub
dErr:
        ' we have a problem so allow program to continue..
        Exit Sub
    End Sub

    ''' <summary>
    ''' Returns the executing assembly's folder without a trailing separator, unlike
    ''' ExecutableFilePath.
    ''' </summary>
    Friend Function GetThisDLLPath() As String
        '[10-20-2017]
        Dim returnPath = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)

        Return returnPath
    End Function
    ''' <summary>
    ''' Path.GetTempPath returns a folder ending in a separator. If that call throws, a message is
    ''' shown and the assembly folder is returned without one, so callers should join with
    ''' Path.Combine rather than plain concatenation.
    ''' </summary>
    Friend Function GetTempPath() As String
        Dim tempFolderPath As String
        Try
            tempFolderPath = System.IO.Path.GetTempPath
        Catch ex As Exception
            MsgBox("Unable to get path to the temporary folder. The caller does not have the required permissions.")
            GoTo SimpleCase
        End Try
        Return tempFolderPath
SimpleCase:
        tempFolderPath = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)
        Return tempFolderPath
    End Function

    Friend Function UCASEX(ByVal name As String) As String
        ' Uses the invariant culture so comparisons do not depend on the user's locale; VB's Trim
        ' turns Nothing into an empty string.
        UCASEX = Trim(name).ToUpper(Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Uses integer division on the primary screen only: a 1920-pixel screen and an 800-pixel form
    ''' give Left = 560.
    ''' </summary>
    Friend Sub CenterForm(ByRef X As Form)
        '[10-1-2017]
        X.Left = (Screen.PrimaryScreen.Bounds.Width - X.Width) \ 2
        X.Top = (Screen.PrimaryScreen.Bounds.Height - X.Height) \ 2
    End Sub

    ''' <summary>
    ''' The form is closed before the flag is cleared, so GetFormCancelled returns False after the
    ''' dialog returns.
    ''' </summary>
    Friend Sub DoFormOK(ByRef FormName As Form)
        FormName.Close()
        FormCancelled = False
    End Sub

    Friend Sub LoadAboutForm()
        Dim aForm As frmAbout = New frmAbout()
        aForm.ShowDialog()
        aForm.Dispose()
    End Sub
    ''' <summary>
    ''' Each cleanup step has its own empty Catch, so a failure does not skip later steps: log the
    ''' warning, close the log, write and close the XML, then release the license.
    ''' </summary>
    Friend Sub OverAllGlobalError(ByVal e As System.Exception, ByVal operationName As String)
        'try to write to log and xml file  [5/2019]

        Try
            Call modLogFile.AddWarning(e.Message, 0, operationName)
        Catch ex As Exception

        End Try

        Try
            modLogFile.CloseLogFile()
        Catch ex As Exception

        End Try


        Try
            modXMLWriter.WriteXMLElements()
        Catch ex As Exception

        End Try

        Try
            modXMLWriter.CloseXMLFile()
        Catch ex As Exception

        End Try
        Try
            modLMInterface.ReleaseLicense()
        Catch ex As Exception

        End Try

    End Sub
    Friend Function SetExportEXRDialog(ByVal revitProjectFilename As String) As String
        'added , default exr directory
        Dim result As String
        Dim saveDialog As New SaveFileDialog
        ' When a project file is known, the dialog opens in its folder and proposes a matching
        ' .exr name; a cancelled dialog gives an empty string.
        If Not String.IsNullOrEmpty(revitProjectFilename) Then
            saveDialog.InitialDirectory = System.IO.Path.GetDirectoryName(revitProjectFilename)
            saveDialog.FileName = GuessExrFileName(revitProjectFilename)
        End If


        saveDialog.DefaultExt = ""
        saveDialog.Title = "Save EXR File"
        saveDialog.Filter = "Etabs Revit Exchange Files (*.exr)|*.exr"
        If saveDialog.ShowDialog <> Windows.Forms.DialogResult.OK Then
            saveDialog.Dispose()
            result = ""
        Else
            Dim returnFilename = saveDialog.FileName
            saveDialog.Dispose()
            result = returnFilename
        End If
        Return result
    End Function
    Private Function GuessExrFileName(ByVal revitmodelFilename As String) As String
        'suggest default file name based on Revit project name
        If (UCASEX(Right(revitmodelFilename, 4)) = ".RVT") Then
            ' Drops the last four characters, so ...\Tower.rvt becomes ...\Tower.exr; the .rvt
            ' test ignores case, and any other name gives Untitled.
            Return Mid(revitmodelFilename, 1, Len(revitmodelFilename) - 4) + ".exr"
        Else
            Return "Untitled"
        End If
    End Function

    Friend Function ImportEXRDialog(ByVal revitModelFilename As String) As String
        '[04.04.2019]

        Dim returnFilename As String
        Dim openDialog As New OpenFileDialog
        openDialog.DefaultExt = ""
        openDialog.Title = "Open EXR File"
        openDialog.Filter = "Etabs Revit Exchange Files (*.EXR)|*.EXR"
        If Not String.IsNullOrEmpty(revitModelFilename) Then
            openDialog.InitialDirectory = System.IO.Path.GetDirectoryName(revitModelFilename)
        End If
        ' The dialog result is kept before Dispose and FileName is read after it; Cancel gives an
        ' empty string.
        Dim succeded = openDialog.ShowDialog
        openDialog.Dispose()
        If succeded = Windows.Forms.DialogResult.OK Then
            returnFilename = openDialog.FileName
        Else
            returnFilename = ""
        End If

        Return returnFilename
    End Function


End Module
