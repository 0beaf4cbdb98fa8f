''' <summary>
''' Reads the names of a registry key's immediate subkeys and exposes them by count and position.
''' Init opens the key under a root handle and path, enumerates the subkeys into SubKeys and sets
''' NumOfKeys, then closes the key; GetNumOfKeys and GetKeyValue only read that state, so Init must
''' run first.
''' </summary>
Friend Class RegistryEntry

    ' Reserved Key Handles.
    Private Const HKEY_CLASSES_ROOT As Int32 = &H80000000
    Private Const HKEY_CURRENT_USER As Int32 = &H80000001
    Private Const HKEY_LOCAL_MACHINE As Int32 = &H80000002
    Private Const HKEY_USERS As Int32 = &H80000003
    Private Const HKEY_PERFORMANCE_DATA As Int32 = &H80000004

    Private Const ERROR_SUCCESS As Short = 0
    ' RegSetValue types
    Private Const REG_SZ As Short = 1                         '  Unicode nul terminated string
    Private Const REG_DWORD As Short = 4                      '  32-bit number

    Private r As Int32
    Private SubKeys() As Object
    Private NumOfKeys As Short

    ' RegOpenKey Declaration
    Private Declare Function RegOpenKey Lib "advapi32.dll" Alias "RegOpenKeyA" (ByVal hKey As Int32, ByVal lpSubKey As String, ByRef phkResult As Int32) As Int32

    ' RegQueryValueEx Declaration
    Private Declare Function RegQueryValueEx Lib "advapi32.dll" Alias "RegQueryValueExA" (ByVal hKey As Int32, ByVal lpValueName As String, ByVal lpReserved As Int32, ByRef lpType As Int32, ByRef lpData As Int32, ByRef lpcbData As Int32) As Int32

    ' RegCreateKey Declaration
    Private Declare Function RegCreateKey Lib "advapi32.dll" Alias "RegCreateKeyA" (ByVal hKey As Int32, ByVal lpSubKey As String, ByRef phkResult As Int32) As Int32

    ' RegCloseKey Declaration
    Private Declare Function RegCloseKey Lib "advapi32.dll" (ByVal hKey As Int32) As Int32

    Private Declare Function RegEnumKey Lib "advapi32.dll" Alias "RegEnumKeyA" (ByVal hKey As Int32, ByVal dwIndex As Int32, ByVal lpName As String, ByVal cbName As Int32) As Int32

    Public Function Init(ByRef hKey As Int32, ByRef strPath As String) As Int32
        Const sz As Int32 = 256
        Dim strKeyEnumName As String
        Dim KeyIndex As Int32
        Dim GetKN As Int32

        ' On success, KeyIndex receives the open key handle, which is used for enumeration and
        ' closing.
        r = RegOpenKey(hKey, strPath, KeyIndex)

        If r Then    '// RegOpenKey returned an error
            NumOfKeys = 0

            ' The count is reset to zero and -1 is returned.
            Init = -1
            Exit Function
        End If

        NumOfKeys = 0
        Do
            strKeyEnumName = Space(sz)
            ' NumOfKeys doubles as the zero-based enumeration index. The loop stops at the first
            ' nonzero return. With three subkeys, indices 0 to 2 succeed, index 3 fails, and
            ' NumOfKeys ends at 3.
            GetKN = RegEnumKey(KeyIndex, NumOfKeys, strKeyEnumName, sz)
            If GetKN Then Exit Do

            ' Cuts the fixed 256-space buffer at the first NUL to leave just the name.
            strKeyEnumName = Left(strKeyEnumName, InStr(strKeyEnumName, Chr(0), CompareMethod.Binary) - 1)
            NumOfKeys = NumOfKeys + 1
            ' Element 0 is never filled, so names sit at 1 through NumOfKeys.
            ReDim Preserve SubKeys(NumOfKeys)
            SubKeys(NumOfKeys) = strKeyEnumName
        Loop
        RegCloseKey(KeyIndex)

        Init = 0
    End Function


    Public ReadOnly Property GetNumOfKeys() As Short
        Get
            GetNumOfKeys = NumOfKeys
        End Get
    End Property


    ''' <summary>
    ''' KeyNum should be between 1 and GetNumOfKeys.
    ''' </summary>
    Public Function GetKeyValue(ByRef KeyNum As Short) As String
        GetKeyValue = SubKeys(KeyNum)
    End Function

End Class
