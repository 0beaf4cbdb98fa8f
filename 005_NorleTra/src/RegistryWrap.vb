''' <summary>
''' Reads and writes registry data in two styles. WriteRegistry, DeleteRegistry,
''' DeleteRegistrySubKey and ReadRegistry work through Microsoft.Win32.RegistryKey objects opened
''' under a caller-supplied parent key. getstring and getdword call the ANSI advapi32 functions
''' directly on a raw root handle such as HKEY_LOCAL_MACHINE. Each routine opens its key, does one
''' operation and closes it again. Failures are mostly swallowed and show up only as a default
''' result: an empty string, Nothing or 0. DeleteRegistrySubKey alone shows a message box.
''' </summary>
Module RegistryWrap
    Public Declare Function RegCloseKey Lib "advapi32.dll" (ByVal hKey As Integer) As Integer
    Public Declare Function RegCreateKey Lib "advapi32.dll" Alias "RegCreateKeyA" (ByVal hKey As Integer, ByVal lpSubKey As String, ByRef phkResult As Integer) As Integer
    Public Declare Function RegOpenKey Lib "advapi32.dll" Alias "RegOpenKeyA" (ByVal hKey As Integer, ByVal lpSubKey As String, ByRef phkResult As Integer) As Integer
    Public Declare Function RegQueryValueEx Lib "advapi32.dll" Alias "RegQueryValueExA" (ByVal hKey As Integer, ByVal lpValueName As String, ByVal lpReserved As Integer, ByRef lpType As Integer, ByRef lpData As Integer, ByRef lpcbData As Integer) As Integer
    ''' <summary>
    ''' Second binding of RegQueryValueExA whose data argument is a String passed ByVal, so the API
    ''' writes text into a preallocated VB string rather than an Integer.
    ''' </summary>
    Private Declare Function RegQueryValueExString Lib "advapi32.dll" Alias "RegQueryValueExA" (ByVal hKey As Integer, ByVal lpValueName As String, ByVal lpReserved As Integer, ByRef lpType As Integer, ByVal lpData As String, ByRef lpcbData As Integer) As Integer

    Public Const HKEY_CLASSES_ROOT = &H80000000
    Public Const HKEY_CURRENT_USER = &H80000001
    Public Const HKEY_LOCAL_MACHINE = &H80000002
    Public Const HKEY_USERS = &H80000003
    Public Const HKEY_PERFORMANCE_DATA = &H80000004
    Public Const ERROR_SUCCESS As Short = 0
    Public Const REG_SZ As Short = 1
    Public Const REG_DWORD As Short = 4

    Private Declare Function RegEnumKey Lib "advapi32.dll" Alias "RegEnumKeyA" (ByVal hKey As Integer, ByVal dwIndex As Integer, ByVal lpName As String, ByVal cbName As Integer) As Integer

    ''' <summary>
    ''' Holds the RegOpenKey result of the latest getstring call and is shared module state.
    ''' </summary>
    Private r As Integer

    Sub WriteRegistry(ByVal ParentKey As Microsoft.Win32.RegistryKey, ByVal SubKey As String, ByVal ValueName As String, ByVal Value As Object)
        Try
            ' Opens for writing. When the subkey does not exist it is created, so writing under a
            ' new path makes the key first.
            Dim key As Microsoft.Win32.RegistryKey = ParentKey.OpenSubKey(SubKey, True)
            If key Is Nothing Then
                key = ParentKey.CreateSubKey(SubKey)
            End If
            ' SetValue picks the registry type from the runtime type of Value. Any exception, such
            ' as missing access rights, is discarded and nothing is reported.
            key.SetValue(ValueName, Value)
            key.Close()
        Catch e As Exception
            'nothing
        End Try
    End Sub

    Sub DeleteRegistry(ByVal ParentKey As Microsoft.Win32.RegistryKey, ByVal SubKey As String, ByVal ValueName As String)
        Try
            ' A missing subkey returns quietly. DeleteValue throws on a missing value name, and
            ' that exception is discarded as well.
            Using key As Microsoft.Win32.RegistryKey = ParentKey.OpenSubKey(SubKey, True)
                If key Is Nothing Then
                    Return
                End If
                key.DeleteValue(ValueName)
            End Using
        Catch e As Exception
            'nothing
        End Try
    End Sub

    Sub DeleteRegistrySubKey(ByVal ParentKey As Microsoft.Win32.RegistryKey, ByVal SubKey As String)
        Try
            Dim key As Microsoft.Win32.RegistryKey = ParentKey.OpenSubKey(SubKey, True)
            If key Is Nothing Then
                Return
            End If
            ' The probe handle is closed first, then DeleteSubKeyTree removes the subkey together
            ' with all of its descendants.
            key.Close()
            ParentKey.DeleteSubKeyTree(SubKey)
        Catch ex As Exception
            MsgBox("Error Deleting the SUB key " & ParentKey.ToString & "/" & SubKey & " Err=" & ex.Message & " " & ex.StackTrace)
        End Try
    End Sub

    Sub ReadRegistry(ByVal ParentKey As Microsoft.Win32.RegistryKey, ByVal SubKey As String, ByVal ValueName As String, ByRef Value As Object)
        Try
            ' Opened read-only. A missing key or any exception sets Value to an empty string,
            ' while a missing value name leaves Value as Nothing from GetValue.
            Using key As Microsoft.Win32.RegistryKey = ParentKey.OpenSubKey(SubKey, False)
                If key Is Nothing Then
                    Value = ""
                    Return
                End If
                Value = key.GetValue(ValueName)
            End Using
        Catch e As Exception
            Value = ""
        End Try
    End Sub

    ''' <summary>
    ''' hKey is a root handle such as HKEY_CURRENT_USER, strPath the subkey path and strValue the
    ''' value name. Only REG_SZ data is returned; any other type or failure gives Nothing.
    ''' </summary>
    Public Function getstring(ByRef hKey As Integer, ByRef strPath As String, ByRef strValue As String) As Object
        Dim hKey2 As Integer
        Dim lpcbData As Integer
        Dim lResult As Integer
        Dim temp As String
        Dim tmp As Short ' string temporary store
        Dim Kind As Object

        getstring = Nothing ' If the key is not present we will return the default value, Nothing
        ' Open the key, exit if not found.
        r = RegOpenKey(hKey, strPath, hKey2)
        If r <> 0 Then Exit Function
        ' Get the data type
        lResult = RegQueryValueEx(hKey2, strValue, 0, Kind, 0, lpcbData)
        If Kind <> REG_SZ Then RegCloseKey(hKey2) : Exit Function ' If the key is not of type REG_SZ then exit this function

        ' The buffer is sized from that first query. For example, "hello" with its null needs 6
        ' bytes, so the second call fits exactly.
        temp = Space(lpcbData)

        lResult = RegQueryValueExString(hKey2, strValue, 0, 0, temp, lpcbData)
        RegCloseKey(hKey2)

        If lResult <> 0 Then Exit Function

        ' InStr is 1-based. With "hello" followed by a null at position 6, Left keeps the 5
        ' characters before it.
        tmp = InStr(temp, Microsoft.VisualBasic.vbNullChar)
        If tmp > 0 Then
            getstring = Left(temp, tmp - 1)  ' Remove any extraneous chars at the end of string.
        Else
            getstring = temp ' no need to remove.
        End If

    End Function

    ''' <summary>
    ''' Returns 0 when the key cannot be opened, the query fails or the value is not REG_DWORD,
    ''' because lResult starts at 0 and is set only on full success.
    ''' </summary>
    Public Function getdword(ByVal hKey As Integer, ByVal strPath As String, ByVal strValueName As String) As Integer
        Dim lResult As Integer
        Dim lValueType As Integer
        Dim lBuffer As Integer
        Dim lDataBufferSize As Integer
        Dim lhKey As Integer
        Dim lRegResult As Integer

        lRegResult = RegOpenKey(hKey, strPath, lhKey)

        If lRegResult = 0 Then

            ' A DWORD is 4 bytes, so this is the most that RegQueryValueEx may write into lBuffer.
            lDataBufferSize = 4

            lRegResult = RegQueryValueEx(lhKey, strValueName, 0&, _
                                         lValueType, lBuffer, lDataBufferSize)

            If lRegResult = 0 Then
                If lValueType = REG_DWORD Then
                    lResult = lBuffer
                End If
            End If

            lRegResult = RegCloseKey(lhKey)

        End If


        getdword = lResult

    End Function

End Module
