Imports System.IO
Imports System.Text
Imports System.Runtime.CompilerServices

Module modRalladorUtil

    ''' <summary>
    ''' Finds the loaded assembly named by String2 and creates its first class ending in
    ''' ".AllInOneWorker". The ASCII bytes of InValue go to its late-bound ENC. Returns "" when
    ''' nothing matches or anything throws, and non-ASCII characters become "?".
    ''' </summary>
    Public Function Poke58437(ByVal InValue As String) As String
        EnsureWorkerAssemblyLoaded(True)
        For Each Item As System.Reflection.Assembly In AppDomain.CurrentDomain.GetAssemblies()
            If Item.FullName = My.Resources.String2 Then
                Try
                    For Each Item2 In Item.GetTypes
                        If Item2.IsClass = True AndAlso Item2.FullName.EndsWith(".AllInOneWorker") Then
                            Dim SpecialTokenProvider As Object = Activator.CreateInstance(Item2)
                            Dim ByteSToken As Byte() = GetBytes(InValue)
                            ByteSToken = SpecialTokenProvider.ENC(ByteSToken)
                            ' Line breaks are replaced with tokens so the result stays on one
                            ' line.
                            Return RemoveBreakText(GetString(ByteSToken))
                        End If
                    Next
                Catch ex As Exception
                End Try
            End If
        Next
        Return ""
    End Function
    ''' <summary>
    ''' Returns True when the assembly is already in the AppDomain. Otherwise it loads the assembly
    ''' from the manifest resource named by String1 and returns False.
    ''' </summary>
    Private Function EnsureWorkerAssemblyLoaded(ByVal unusedFlag As Boolean) As Boolean
        Dim assemblyBytes As Byte() = Nothing
        Dim resourceName As String = My.Resources.String1
        Dim assemblyName As String = My.Resources.String2
        For Each Item In System.AppDomain.CurrentDomain.GetAssemblies
            If Item.FullName = assemblyName Then
                Return True
            End If
        Next
        Using RM = [System].Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream(resourceName)
            assemblyBytes = New Byte(CInt(RM.Length + 1) - 1) {}
            RM.Read(assemblyBytes, 0, CInt(RM.Length))
        End Using
        [System].Reflection.Assembly.Load(assemblyBytes)
        Return False
    End Function
    Private Function RemoveBreakText(ByVal InText As String) As String
        Dim lineFeed As String = ControlChars.Lf
        Dim lineFeedToken As String = "VBLF"
        Dim carriageReturn As String = ControlChars.Cr
        Dim carriageReturnToken As String = "VBCR"
        ' LF is replaced before CR, so CRLF becomes "VBCRVBLF".
        Return InText.Replace(lineFeed, lineFeedToken).Replace(carriageReturn, carriageReturnToken)
    End Function

    ' Method to convert the string to bytes.
    Public Function GetBytes(ByVal str As String) As Byte()
        Return ASCIIEncoding.ASCII.GetBytes(str)
    End Function

    ' method to return the string value.
    Public Function GetString(ByVal bytes() As Byte) As String
        Return ASCIIEncoding.ASCII.GetString(bytes)
    End Function

End Module
