''' <summary>
''' These are wrappers over the ANSI advapi32 registry calls, with handles held as Integer.
''' </summary>
Module modRegistry

    '====================================================================
    '====================================================================
    '======================== REGISTRY ROUTINES =========================
    '====================================================================
    '====================================================================
    Public RegistryName As String
    ''' <summary>
    ''' These hex literals exceed Integer's positive range, so VB types them as negative Integers.
    ''' That is the bit pattern the API takes for the predefined root keys.
    ''' </summary>
    Public Const HKEY_CLASSES_ROOT = &H80000000
    Public Const HKEY_CURRENT_USER = &H80000001
    Public Const HKEY_LOCAL_MACHINE = &H80000002
    Public Const HKEY_USERS = &H80000003
    Public Const REGISTRY_VALUE_STRING = 1
    Public Const REGISTRY_VALUE_LONG = 4
    Public Const ERROR_NONE As Short = 0
    Public Const ERROR_SUCCESS As Short = 0
    Public Const KEY_ALL_ACCESS As Short = &H3F
    Public Const REG_OPTION_NON_VOLATILE As Short = 0
    Public Const REG_CREATED_NEW_KEY As Short = &H1
    Public Const REG_OPENED_EXISTING_KEY As Short = &H2

    ''' <summary>
    ''' Read-only access is used for the lookups in GetProgramPath.
    ''' </summary>
    Public Const KEY_READ = &H20019 'Security flag for use in RegOpenKeyEx

    Public Const REG_SZ As Integer = 1 'String type for use in RegQueryValueEx


    ''' <summary>
    ''' The ProgId is resolved to its CLSID under HKLM\Software\Classes, and then that CLSID's
    ''' LocalServer32 default value is read as the program path. Returns True only when both keys
    ''' open. On failure, spath is cleared only when ShowMsg is set.
    ''' </summary>
    Public Function GetProgramPath _
    (
        ByRef sProgId As String,
        ByRef fname As String,
        ByRef spath As String,
        ByRef ShowMsg As Boolean
    ) As Boolean
        Dim RegKey As Integer
        Dim strValue As String
        Dim lDataBufferSize As Integer
        GetProgramPath = False

        If RegOpenKeyEx(HKEY_LOCAL_MACHINE, "Software\Classes\" _
        & sProgId & "\CLSID", 0, KEY_READ, RegKey) = ERROR_NONE Then

            ' The first call, with an empty buffer, returns the required size including the
            ' terminating null. The second call fills a buffer of that size, and Left drops the
            ' null. A 38-character CLSID reports 39 and is cut back to 38.
            Call RegQueryValueEx(RegKey, "", 0, REG_SZ, "", lDataBufferSize)
            strValue = Space(lDataBufferSize)
            If RegQueryValueEx(RegKey, "", 0, REG_SZ, strValue, lDataBufferSize) <> ERROR_NONE _
            Or lDataBufferSize < 1 Then
                Call RegCloseKey(RegKey)
                Exit Function
            End If
            strValue = Left(strValue, lDataBufferSize - 1)
            Call RegCloseKey(RegKey)

        Else
            If ShowMsg Then
                Call MsgBox("Can't find " & fname & " on this computer.")
                spath = ""
            End If
            Exit Function
        End If


        'we got the program id, let's get its path
        If RegOpenKeyEx(HKEY_LOCAL_MACHINE, "Software\Classes\" _
        & "CLSID\" & strValue & "\LocalServer32", 0, KEY_READ, RegKey) = ERROR_NONE Then

            lDataBufferSize = 0
            Call RegQueryValueEx(RegKey, "", 0, REG_SZ, "", lDataBufferSize)
            spath = Space(lDataBufferSize)
            Call RegQueryValueEx(RegKey, "", 0, REG_SZ, spath, lDataBufferSize)
            spath = Left(spath, lDataBufferSize - 1)
            Call RegCloseKey(RegKey)
            ' A trailing 11-character "/AUTOMATION" switch, compared through UCASEX, is removed so
            ' only the command path remains.
            If UCASEX(Right(spath, 11)) = "/AUTOMATION" Then
                spath = Left(spath, Len(spath) - 11)
            End If
        Else
            If ShowMsg Then
                MsgBox("Can't find " & fname & " on this computer.")
                spath = ""
            End If
            Exit Function
        End If


    lExit:
        GetProgramPath = True
        Exit Function

    End Function


    ' Creates the specified registry key. Using the return 
    ' value you can also determine whether the key was created
    ' or opened (if it already exists).
    Public Function RegistryCreateNewKey(ByRef rootkey As Integer, ByRef newkey As String) As Integer
        Dim hNewKey As Integer 'handle to the newly created key
        Dim lRetVal As Integer 'result of the RegCreateKeyEx function
        Dim lDisposition As Integer 'result (created or opened) of the RegCreateKeyEx function
        ' Returns 0 on failure, REG_CREATED_NEW_KEY (1) when the key was made, or
        ' REG_OPENED_EXISTING_KEY (2) when it already existed. The handle is closed at once, so
        ' nothing stays open.
        RegistryCreateNewKey = 0
        lRetVal = RegCreateKeyEx(rootkey, newkey, 0, vbNullString, _
           REG_OPTION_NON_VOLATILE, KEY_ALL_ACCESS, 0, hNewKey, lDisposition)
        If lRetVal = 0 Then
            If lDisposition = REG_CREATED_NEW_KEY Then
                RegistryCreateNewKey = REG_CREATED_NEW_KEY
            Else
                RegistryCreateNewKey = REG_OPENED_EXISTING_KEY
            End If
            ' note that if you are creating a Registry key
            ' but do not wish to modify it after this call, 
            ' you can close hNewKey here.
            RegCloseKey(hNewKey)
        End If
    End Function

    ' Returns the string associated with the specified value. If
    ' the value is not found, it returns an empty string.
    Public Function RegistryQueryValue(ByRef rootkey As Integer, _
    ByRef qkey As String, ByRef vname As String, ByRef value As String) As Boolean
        Dim hKey As Integer 'handle to the desired key
        Dim lDataTypeValue As Integer 'data type of the retrieved value
        Dim lRetVal As Integer 'result of the RegQueryValueEx function
        Dim lBytesRequired As Integer 'value size, in bytes
        Dim sBuffer As String 'buffer for a string value
        Dim X As Integer 'loop control variable
        RegistryQueryValue = False
        ' open the specified key
        If RegOpenKeyEx(rootkey, qkey, _
            0, KEY_READ, hKey) = 0 Then
            ' The buffer is fixed at 512 bytes, and lBytesRequired goes in as its size. A longer
            ' value makes the call fail, so False is returned.
            sBuffer = Space(512) 'allocate a 512-char buffer
            lBytesRequired = 512 'and inform the DLL function
            ' call the API
            lRetVal = RegQueryValueEx(hKey, vname, 0, _
                lDataTypeValue, sBuffer, lBytesRequired)
            ' check for success and valid data type
            If lRetVal = ERROR_SUCCESS Then
                ' make sure we got a REG_SZ value
                If lDataTypeValue = REG_SZ Then
                    ' search for the Null character that
                    ' marks the end of the requested string
                    For X = 1 To 512
                        ' If no null is found within 512 characters, X ends at 513 and the whole
                        ' buffer is returned.
                        If Mid(sBuffer, X, 1) = vbNullChar Then
                            Exit For
                        End If
                    Next X
                    ' return only the string portion of the
                    ' allocated buffer
                    value = Left(sBuffer, X - 1)
                    ' True only for REG_SZ data. Any other type leaves value untouched and returns
                    ' False.
                    RegistryQueryValue = True
                End If
            End If
            ' always close the open key
            RegCloseKey(hKey)
        End If
    End Function

    ' Modifies the value of the specified value. This function
    ' defaults to a string value.

    Public Function RegistryEditValue(ByRef rootkey As Integer, _
    ByRef ekey As String, ByRef vname As String, ByRef value As String) As Boolean
        Dim hKey As Integer 'handle to the desired key
        ' Returns True only when the key opens and the value is set.
        RegistryEditValue = False
        ' open the specified key
        If RegOpenKeyEx(rootkey, ekey, _
            0, KEY_ALL_ACCESS, hKey) = 0 Then
            ' modify the value. Value is passed as a string,
            ' use the ANSI byte count of Value plus its null as last
            ' argument if you are not storing a numeric value
            If RegSetValueEx(hKey, vname, 0, REG_SZ, value, System.Text.Encoding.Default.GetByteCount(value) + 1) = 0 Then
                RegistryEditValue = True
            End If
            ' always close the open key
            RegCloseKey(hKey)
        End If
    End Function

    ' Deletes the specified key and all its values.
    '
    ' Win95/98: Deletes the key and each of its subkeys 
    ' Windows NT: Deletes the key only if it has no subkeys

    Public Function RegistryDeleteKey(ByRef rootkey As Integer, ByRef delkey As String) As Boolean
        Dim hKey As Integer 'handle to the parent key
        ' delkey is taken relative to rootkey. Opening rootkey with a null subkey gives a handle
        ' to the root itself.
        RegistryDeleteKey = False
        ' we need to open the parent key
        If RegOpenKeyEx(rootkey, vbNullString, _
            0, KEY_ALL_ACCESS, hKey) = 0 Then
            ' delete the desired key
            If RegDeleteKey(hKey, delkey) = 0 Then
                RegistryDeleteKey = True
            End If
            ' always close the open key
            RegCloseKey(hKey)
        End If
    End Function
    ''' <summary>
    ''' The "A" entry points marshal strings as ANSI. A ByVal String lpData buffer receives the data
    ''' in place, which is why callers pre-fill it with spaces.
    ''' </summary>
    Public Declare Function RegOpenKeyEx Lib "advapi32.dll" Alias "RegOpenKeyExA" (ByVal hKey As Integer, ByVal lpSubKey As String, ByVal ulOptions As Integer, ByVal samDesired As Integer, ByRef phkResult As Integer) As Integer
    Public Declare Function RegCloseKey Lib "advapi32.dll" (ByVal hKey As Integer) As Integer
    Public Declare Function RegCreateKeyEx Lib "advapi32.dll" Alias "RegCreateKeyExA" (ByVal hKey As Integer, ByVal lpSubKey As String, ByVal Reserved As Integer, ByVal lpClass As String, ByVal dwOptions As Integer, ByVal samDesired As Integer, ByVal lpSecurityAttributes As Integer, ByRef phkResult As Integer, ByRef lpdwDisposition As Integer) As Integer
    Public Declare Function RegDeleteKey Lib "advapi32.dll" Alias "RegDeleteKeyA" (ByVal hKey As Integer, ByVal lpSubKey As String) As Integer
    Public Declare Function RegQueryValueEx Lib "advapi32.dll" Alias "RegQueryValueExA" (ByVal hKey As Integer, ByVal lpValueName As String, ByVal lpReserved As Integer, ByRef lpType As Integer, ByVal lpData As String, ByRef lpcbData As Integer) As Integer
    Public Declare Function RegSetValueEx Lib "advapi32.dll" Alias "RegSetValueExA" (ByVal hKey As Integer, ByVal lpValueName As String, ByVal Reserved As Integer, ByVal dwType As Integer, ByVal lpValue As String, ByVal cbData As Integer) As Integer
    ''' <summary>
    ''' This is the edit-control message for the line count, sent through SendMessage.
    ''' </summary>
    Public Const EM_GETLINECOUNT As Short = &HBA
    Public Declare Function SendMessage Lib "USER32" Alias "SendMessageA" (ByVal hWnd As Integer, ByVal Wmsg As Integer, ByVal wParam As Integer, ByRef lParam As Object) As Integer
End Module
