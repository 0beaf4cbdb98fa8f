''' <summary>
''' Lists the subkey names directly under one registry path using the ANSI advapi32 functions, and
''' keeps them for later lookup by position. Init opens the path under the given root handle and
''' asks RegEnumKey for index 0, 1, 2 and so on. It stops at the first result other than success,
''' storing each name, and then closes the key. GetNumOfKeys and GetKeyValue only read that stored
''' list, so Init must run before either gives a meaningful answer.
''' </summary>
Friend Class RegistryEntry
#Region "variables and declarations"

    Private Declare Function RegCloseKey Lib "advapi32.dll" (ByVal hKey As Integer) As Integer
    Private Declare Function RegCreateKey Lib "advapi32.dll" Alias "RegCreateKeyA" (ByVal hKey As Integer, ByVal lpSubKey As String, ByRef phkResult As Integer) As Integer
    Private Declare Function RegOpenKey Lib "advapi32.dll" Alias "RegOpenKeyA" (ByVal hKey As Integer, ByVal lpSubKey As String, ByRef phkResult As Integer) As Integer
    Private Declare Function RegQueryValueEx Lib "advapi32.dll" Alias "RegQueryValueExA" (ByVal hKey As Integer, ByVal lpValueName As String, ByVal lpReserved As Integer, ByRef lpType As Integer, ByRef lpData As Integer, ByRef lpcbData As Integer) As Integer

    Const HKEY_CLASSES_ROOT = &H80000000
    Const HKEY_CURRENT_USER = &H80000001
    Const HKEY_LOCAL_MACHINE = &H80000002
    Const HKEY_USERS = &H80000003
    Const HKEY_PERFORMANCE_DATA = &H80000004
    Const ERROR_SUCCESS As Short = 0
    Const REG_SZ As Short = 1
    Const REG_DWORD As Short = 4

    Private Declare Function RegEnumKey Lib "advapi32.dll" Alias "RegEnumKeyA" (ByVal hKey As Integer, ByVal dwIndex As Integer, ByVal lpName As String, ByVal cbName As Integer) As Integer

    ''' <summary>
    ''' Result of the last RegOpenKey call made by Init.
    ''' </summary>
    Private r As Integer
    ''' <summary>
    ''' Subkey names run from index 1 to NumOfKeys. Slot 0 is never filled because the count is
    ''' raised before each store.
    ''' </summary>
    Private SubKeys As Object()
    ''' <summary>
    ''' Count of names stored by the latest Init. It is reset to 0 both on open failure and before
    ''' enumeration starts.
    ''' </summary>
    Private NumOfKeys As Short

#End Region

#Region "INIT"

    ''' <summary>
    ''' Returns -1 with a count of 0 when the key cannot be opened, otherwise 0.
    ''' </summary>
    Public Function Init(ByRef hKey As Integer, ByRef strPath As String) As Integer

        Dim lrc As Integer
        Dim lKeyValue As Integer
        Dim RetStrLen As Integer
        Dim RetStr As String
        r = RegOpenKey(hKey, strPath, lKeyValue)

        If r <> 0 Then
            NumOfKeys = 0
            Init = -1
            Exit Function
        End If

        NumOfKeys = 0
        Do
            ' A new 256-space buffer is built for each index before RegEnumKey writes the next
            ' name into it.
            RetStrLen = 256
            RetStr = Space(RetStrLen)

            lrc = RegEnumKey(lKeyValue, NumOfKeys, RetStr, RetStrLen)

            If lrc <> ERROR_SUCCESS Then Exit Do

            ' Keeps only the text before the first null. For example, a buffer holding "Sub1", a
            ' null and padding becomes "Sub1".
            RetStr = Left$(RetStr, InStr(RetStr, Chr(0)) - 1)

            NumOfKeys = CShort(NumOfKeys + 1)

            ' Each pass grows the array by one while keeping earlier names, so index NumOfKeys
            ' exists before the store.
            ReDim Preserve SubKeys(NumOfKeys)

            SubKeys(NumOfKeys) = RetStr

        Loop
        RegCloseKey(lKeyValue)

        Init = 0
    End Function

#End Region

#Region "get Key Count"

    ReadOnly Property GetNumOfKeys() As Short
        Get
            GetNumOfKeys = NumOfKeys
        End Get
    End Property

#End Region

#Region "Get Key's Value"

    ''' <summary>
    ''' KeyNum is 1-based and valid from 1 to GetNumOfKeys, matching how Init stores the names.
    ''' </summary>
    Function GetKeyValue(ByRef KeyNum As Short) As String
        GetKeyValue = CStr(SubKeys(KeyNum))
    End Function

#End Region

End Class
