''' <summary>
''' Name and text helpers: checking whether a name already appears in a list and proposing a
''' numbered variant, stripping trailing digits from a string, and formatting a length in feet as a
''' feet-and-inches label.
''' </summary>
Public Module CydeRenStrings
    ''' <summary>
    ''' Returns True only for a trimmed match using the = operator. Any name that starts with
    ''' InName, ignoring case, still feeds the suggestion. The rest of that name is read with Val
    ''' and taken as an absolute value, and the largest such value plus one becomes the suffix.
    ''' Example: InName Beam with names Beam and Beam-2 gives the values 0 and 2, so the suggestion
    ''' is Beam-3. names is only read.
    ''' </summary>
    Public Function CheckIfNamePresentInList(ByVal InName As String, ByRef names As List(Of String), ByRef SuitableNewName As String) As Boolean
        Dim i As Integer
        Dim OldValue As Integer
        Dim NewValue As Double
        Dim ReturnValue As Boolean
        Dim subt As String
        Dim CurrentName As String
        Dim iSub As Integer
        Dim MaxVal As Integer
        Dim ExistingName() As Integer
        Dim diffs() As Double
        Dim MaxDiff As Double
        ReturnValue = False
        iSub = 0
        subt = ""
        CurrentName = ""
        subt = Trim(InName)
        For i = 0 To names.Count - 1
            CurrentName = Trim(names.Item(i))
            If subt = CurrentName Then ReturnValue = True
            OldValue = InStr(CurrentName, subt, CompareMethod.Text)
            If (OldValue = 1) Then
                iSub = iSub + 1
                ReDim Preserve ExistingName(iSub)
                ReDim Preserve diffs(iSub)
                ExistingName(iSub) = i
                If (Len(subt) < Len(CurrentName)) Then
                    NewValue = Math.Abs(Val(Mid(CurrentName, Len(subt) + 1, Len(CurrentName) - Len(subt))))
                    diffs(iSub) = NewValue
                Else
                    diffs(iSub) = 0
                End If
                If (iSub = 1) Then
                    MaxDiff = diffs(iSub)
                    MaxVal = ExistingName(iSub)
                Else
                    If (MaxDiff < diffs(iSub)) Then
                        MaxDiff = diffs(iSub)
                        MaxVal = ExistingName(iSub)
                    End If
                End If
            End If
        Next i
        If (ReturnValue = True) Or (iSub > 0) Then
            SuitableNewName = subt & "-" & Trim(Str(MaxDiff + 1))
        Else
            ' Without any match the suggestion is InName untrimmed.
            SuitableNewName = InName
        End If
        CheckIfNamePresentInList = ReturnValue
    End Function
    Private Function RemoveEndNumeric(ByVal InString As String) As String
        Dim i As Integer
        Dim subt As String
        Dim ReturnString As String
        Dim counter As Integer
        Dim iLen As Integer
        ReturnString = ""
        subt = ""
        counter = 0
        ' An empty input returns Untitled. An input that is entirely digits, or whose only
        ' non-digit is the first character, returns its first character. Example: ab12 gives ab.
        If (InString = "") Then RemoveEndNumeric = "Untitled" : Exit Function
        iLen = Len(InString)
        For i = iLen To 1 Step -1
            counter = counter + 1
            If i = 1 Then RemoveEndNumeric = Mid(InString, 1, 1) : Exit Function
            If Not IsNumeric(Mid(InString, i, 1)) Then
                ReturnString = Mid(InString, 1, iLen - counter + 1)
                Exit For
            End If
        Next i
        If (ReturnString = "") Then ReturnString = InString
        RemoveEndNumeric = ReturnString
    End Function

    Public Function ConvertToArchitectUnits(ByVal InValueInFt As Double) As String
        Dim ift As Integer = 0 : Dim iin As Double = 0.0 : Dim str As String = ""
        ' Truncation splits off whole feet and the remainder becomes inches rounded to 2 places.
        ' Example: 5.5 gives 5' - 6". Zero feet omits the feet part, and exactly zero gives "0".
        ift = CInt(Math.Truncate(InValueInFt))
        iin = (InValueInFt - ift) * 12
        iin = Math.Round(iin, 2)
        str = ""
        If ift > 0 Then str = CInt(ift) & "' - "
        str = str & iin & """"
        If iin = 0.0 And ift = 0 Then str = "0"
        ConvertToArchitectUnits = str
    End Function
End Module
