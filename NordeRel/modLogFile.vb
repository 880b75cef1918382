' Writes a per-run text log of an import or export and gathers element changes to print as a
' summary when the log closes. OpenLogFile resets all state and opens the writer, prompting for
' another path if the default cannot be written. AddWarning, LogMove, LogChange and
' LogDeletedElements then record activity while the run proceeds. CloseLogFile writes the grouped
' change summary, closes the file and reports the warning count. Every write is skipped while
' LogFileOpened is False, so calls made before a successful open, or after closing, add nothing to
' the file.
Imports System.Windows.Forms
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI

Friend Module modLogFile
    Friend LogFileName As String
    Private LogWriter As System.IO.StreamWriter
    Private TotalWarnings As Long
    Private LogFileOpened As Boolean
    ''' <summary>
    ''' Maps each change description to the elements it applies to, keyed by integer element id,
    ''' with an optional detail string per element; both levels are sorted, so the summary lists
    ''' descriptions alphabetically and ids in ascending order.
    ''' </summary>
    Private mChanges As Generic.SortedDictionary(Of String, _
        Generic.SortedDictionary(Of Integer, String))

    Friend Sub WrapUpEXRImport()
        If StatusForm IsNot Nothing Then StatusForm.Close()
        ' The log is closed before the XML elements are written and the XML file is closed, so the
        ' warning popup shown on closing appears before those XML steps.
        CloseLogFile()
        WriteXMLElements()
        Call CloseXMLFile()
        Call ReleaseLicense()
    End Sub

    '--------OK-------- 01
    Friend Sub OpenLogFile _
    (
        ByVal AutoDeskModel As S_AutoDeskModel?,
        ByVal aFilename As String,
        ByVal importOrExport As String
    )
        ' Resets the counters and change table on every open, so each run's warning numbering and
        ' change summary start empty.
        TotalWarnings = 0
        LogFileOpened = False
        mChanges = New Generic.SortedDictionary _
                (Of String, Generic.SortedDictionary(Of Integer, String))
        Dim dateNow As DateTime = DateTime.Now
        Dim dateForLogFile As String = dateNow.ToString("yyyy-MM-dd HH\:mm\:ss")

        LogWriter = CreateLogStreamWriter()

        ' If the user cancelled the path dialog or every attempt failed, no header is written and
        ' the Revit version check is skipped.
        If LogFileOpened Then
            LogWriter.WriteLine()
            Dim fileNameOnly As String = System.IO.Path.GetFileName(aFilename)
            Dim logMsg As String = "File """ & fileNameOnly & """ " & importOrExport & " at " & dateForLogFile
            WriteLogFileLine(logMsg)
            LogWriter.WriteLine()
            If AutoDeskModel.HasValue Then
                logMsg = "File written by " & AutoDeskModel.Value.originatingProgramName & _
                    " version " & AutoDeskModel.Value.originatingProgramVersion
                If AutoDeskModel.Value.SelectedObjectOnly Then logMsg += " for selected objects"
                WriteLogFileLine(logMsg)
            End If

            RevitDBUtils.CheckCurrentRevitVersionAndRevitBuild()
        End If
    End Sub

    '--------OK-------- 02
    Private Function CreateLogStreamWriter() As System.IO.StreamWriter
        'Attempts to open LogFileName for Write. If want a different LogFileName, does SaveFileDialog.
        'Returns logWriter.
        Dim logWriter As System.IO.StreamWriter = Nothing
        Try
            ' Opens in append mode, so repeated runs against the same log file add new sections
            ' instead of replacing the earlier ones.
            logWriter = New System.IO.StreamWriter(LogFileName, True, New System.Text.UTF8Encoding())
            LogFileOpened = True
            Return logWriter
        Catch ex As Exception
            MessageBox.Show("The file " & LogFileName & " cannot be written out. " & vbCrLf & _
            "Please select a diferent location.")
        End Try
        Dim tryCount As Integer = 0
        Dim trySuccess As Boolean = False
        Do
            tryCount += 1
            Dim dlg As New SaveFileDialog
            With dlg
                .OverwritePrompt = False
                .FileName = LogFileName
                .InitialDirectory = System.IO.Path.GetDirectoryName(LogFileName)
                .Filter = ".EXRlog files (*.EXRlog)|*.EXRlog|All files (*.*)|*.*"
                .RestoreDirectory = True
            End With
            If dlg.ShowDialog() <> System.Windows.Forms.DialogResult.OK Then
                Return Nothing
            End If
            Try
                ' LogFileName takes the chosen path before the open is tried, so a path that then
                ' fails still replaces the original name.
                LogFileName = dlg.FileName
                logWriter = New System.IO.StreamWriter(LogFileName, True, New System.Text.UTF8Encoding())
                trySuccess = True
            Catch ex As Exception
                MessageBox.Show("The file " & LogFileName & " cannot be written out." _
                & vbCrLf & "Please select a diferent location.")
            End Try
        Loop Until trySuccess Or tryCount > 4

        LogFileOpened = trySuccess
        Return logWriter
    End Function

    '--------OK-------- 03
    Friend Sub CloseLogFile()

        If LogFileOpened = True Then

            ' The changes must be written while the writer is still open and LogFileOpened is
            ' True, because WriteLogFileLine discards its text otherwise.
            WriteChanges()
            LogWriter.Close()
            LogFileOpened = False

            ShowWarningMessage()
        End If
    End Sub

    '--------OK-------- 04
    Friend Sub WriteLogFileLine _
    (
        ByVal InString As String
    )

        If LogFileOpened = True Then
            LogWriter.WriteLine(InString)
        End If
    End Sub

    '--------OK-------- 05
    Friend Sub SetLogFileName _
    (
        ByVal inString As String
    )
        LogFileName = inString
    End Sub

    '--------OK-------- 30
    Friend Sub AddWarning _
    (
        ByVal ExMsg As String,
        Optional ByVal elementIDNo As Integer = 0,
        Optional ByVal OperationName As String = ""
    )
        Try

            Dim Msg As String

            ' Str leaves a leading space before positive numbers, and Trim removes it. The number
            ' shown is always TotalWarnings + 1.
            Msg = "Warning (" & Trim(Str(TotalWarnings + 1)) & ") "
            If Not String.IsNullOrEmpty(ExMsg) Then
                Msg = Msg & "Unable to " & OperationName
            Else
                Msg = Msg & OperationName
            End If


            If Not String.IsNullOrEmpty(ExMsg) Then
                Msg = Msg & " due to: " & ExMsg
            End If


            If elementIDNo > 0 Then
                Msg = Msg & " while processing element " & elementIDNo.ToString()
            End If
            ' Without a log file, the warning only appears in a message box and the counter does
            ' not advance, so each such popup shows the same number.
            If Not LogFileOpened Then
                MsgBox(Msg)

            Else


                ' Example: ExMsg "bad geometry", OperationName "create wall", elementIDNo 42 and
                ' TotalWarnings 2 give "Warning (3) Unable to create wall due to: bad geometry
                ' while processing element 42". The XML node is a Message when ExMsg is given and
                ' an Issue otherwise.
                WriteLogFileLine(Msg)
                TotalWarnings = TotalWarnings + 1
                If Not String.IsNullOrEmpty(ExMsg) Then
                    XMLAddChildNode("Message", "Unable to " & OperationName & " due to: " & ExMsg, elementIDNo)
                Else

                    XMLAddChildNode("Issue", OperationName, elementIDNo)
                End If
            End If


        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub

    '--------OK-------- 31
    Friend Sub AddOmittedMemberWarning _
    (
        ByVal csiName As String,
        ByVal reasonWhy As String
    )
        Try
            Dim Msg As String
            Msg = "Warning (" & Trim(Str(TotalWarnings + 1)) & ") "
            Msg = Msg & "Omitted line object "
            Msg = Msg & csiName
            Msg = Msg & " "
            Msg = Msg & reasonWhy

            If Not LogFileOpened Then
                MsgBox(Msg)

            Else


                WriteLogFileLine(Msg)
                TotalWarnings = TotalWarnings + 1
            End If


        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub

    '--------OK-------- 40
    Friend Sub LogMove(ByVal what As String, ByVal movedId As ElementId, ByVal displacement As XYZ)
        Dim descrMove As String = ""
        If displacement IsNot Nothing Then
            ' A move counts as horizontal when X or Y exceeds 0.01 ft, and Z is added only if it
            ' is also above that limit. Example: (0, 0, -0.5) fails this test and gives "down
            ' 0.50ft". A displacement inside the limit on every axis still gets logged, but with
            ' an empty detail string.
            If Math.Abs(displacement.X) > 0.01 Or Math.Abs(displacement.Y) > 0.01 Then
                descrMove = String.Format("by {0:F2} ft, {1:F2}ft", displacement.X, displacement.Y)
                If Math.Abs(displacement.Z) > 0.01 Then
                    descrMove &= String.Format(", {0:F2}ft", displacement.Z)
                End If
            ElseIf displacement.Z > 0.01 Then
                descrMove = String.Format("up {0:F2}ft", displacement.Z)
            ElseIf displacement.Z < -0.01 Then
                descrMove = String.Format("down {0:F2}ft", Math.Abs(displacement.Z))
            End If
        End If
        LogChange("Moved " & what, movedId, descrMove)
    End Sub

    '--------OK-------- 41
    Friend Sub LogChange(ByVal description As String, ByVal eId As ElementId, Optional ByVal changeValue As String = "")
        If (Not LogFileOpened) Or (mChanges Is Nothing) Then Return
        If Not mChanges.ContainsKey(description) Then
            'Add key with value being a new collection
            mChanges(description) = New Generic.SortedDictionary(Of Integer, String)
        End If
        ' Logging the same description and element again overwrites the earlier detail, so only
        ' the last value per element is kept.
        mChanges(description)(eId.IntegerValue) = changeValue
    End Sub

    '--------OK-------- 42
    Private Sub WriteChanges()
        For Each changeEntry As Generic.KeyValuePair(Of String, Generic.SortedDictionary(Of Integer, String)) In mChanges
            Dim logOutput As String
            Dim changeDescription As String = changeEntry.Key
            Dim changeDic As Generic.SortedDictionary(Of Integer, String) = changeEntry.Value
            ' Descriptions that have no elements produce no output. Every group that is written
            ' starts with a blank line.
            If changeDic.Count = 0 Then Continue For
            LogWriter.WriteLine()

            logOutput = changeDescription
            ' Example: "Moved wall" with only element 7 and "by 1.00 ft, 0.00ft" becomes one line,
            ' "Moved wall for element 7 by 1.00 ft, 0.00ft". With several elements, a header line
            ' comes first, followed by one "id detail" line for each element.
            If changeDic.Count = 1 Then
                Dim eIdNo As Integer = changeDic.First.Key
                Dim changeVal As String = changeDic.First.Value
                logOutput = logOutput & " for element " & eIdNo.ToString() & " " & changeVal
                WriteLogFileLine(logOutput)
            Else
                logOutput = logOutput & " for the following elements:"
                WriteLogFileLine(logOutput)
                For Each changeOfElement As Generic.KeyValuePair(Of Integer, String) In changeDic
                    Dim eIdNo As Integer = changeOfElement.Key
                    Dim changeVal As String = changeOfElement.Value
                    logOutput = eIdNo.ToString() & " " & changeVal
                    WriteLogFileLine(logOutput)
                Next
            End If
        Next
    End Sub

    '--------OK-------- 50
    Friend Sub LogDeletedElements(ByVal nature As String, ByVal elementIds As Generic.List(Of ElementId))
        If (Not LogFileOpened) Or (mChanges Is Nothing) Then Return
        If elementIds Is Nothing OrElse elementIds.Count = 0 Then Return
        ' Deletions share the change table with the other change types, so they are printed in the
        ' same sorted summary under "Deleted " plus the nature text, with an empty detail for each
        ' element.
        Dim changeCaption As String = "Deleted " & nature
        If Not mChanges.ContainsKey(changeCaption) Then
            'Add key with value being a new collection
            mChanges(changeCaption) = New Generic.SortedDictionary(Of Integer, String)
        End If
        Dim changeDic As Generic.SortedDictionary(Of Integer, String) = mChanges(changeCaption)
        For Each EId As ElementId In elementIds
            changeDic(EId.IntegerValue) = ""
        Next
    End Sub
    '--------OK-------- 51
    Private Sub ShowWarningMessage()
        ' The count is read from the XML warnings, not from TotalWarnings, so it can include
        ' entries that never reached this log. No popup appears when the count is zero.
        Dim nrWarnings As Integer = GetTotalWarningsInXML()
        Dim msg As String
        If nrWarnings = 1 Then
            msg = "There is a warning." & vbCrLf
        Else
            msg = "There are " & Trim(Str(nrWarnings)) & " warnings." & vbCrLf
        End If
        If nrWarnings > 0 Then
            msg = msg & "Please check XML file(" & Trim(XMLFileName) _
                & ") for details."
            MsgBox(msg)
        End If
    End Sub
End Module
