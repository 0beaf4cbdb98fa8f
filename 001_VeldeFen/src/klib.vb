' Holds Win32 declarations and helpers for process detection, OS version checks and application
' paths used by the launcher form. IsRunning scans the managed process list by name, while
' IsRunning_old does the same through native calls, choosing a Toolhelp snapshot or psapi
' enumeration by the platform ID from getVersion. GetAppPath returns the executable's folder
' without a trailing backslash and AdjustPath adds one.
Option Explicit On
Module klib
	''' <summary>
	''' Layout passed to GetVersionExA: five 4-byte integers plus a 128-character ANSI buffer, 20 +
	''' 128 = 148 bytes, the size getVersion writes into the first field.
	''' </summary>
	Structure OSVERSIONINFO
		Dim dwOSVersionInfoSize As Integer
		Dim dwMajorVersion As Integer
		Dim dwMinorVersion As Integer
		Dim dwBuildNumber As Integer
		Dim dwPlatformId As Integer
		<VBFixedString(128), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=128)> Dim szCSDVersion As String '  Maintenance string for PSS usage
	End Structure

	''' <summary>
	''' Handles are declared as 32-bit Integer, matching the Integer fields of the structures.
	''' </summary>
	Public Declare Function Process32First Lib "kernel32" (ByVal hSnapshot As Integer, ByRef lppe As PROCESSENTRY32) As Integer
	Public Declare Function Process32Next Lib "kernel32" (ByVal hSnapshot As Integer, ByRef lppe As PROCESSENTRY32) As Integer
	Public Declare Function CloseHandle Lib "Kernel32.dll" (ByVal Handle As Integer) As Integer
	Public Declare Function OpenProcess Lib "Kernel32.dll" (ByVal dwDesiredAccessas As Integer, ByVal bInheritHandle As Integer, ByVal dwProcId As Integer) As Integer
	Public Declare Function EnumProcesses Lib "psapi.dll" (ByRef lpidProcess As Integer, ByVal cb As Integer, ByRef cbNeeded As Integer) As Integer
	Public Declare Function GetModuleFileNameExA Lib "psapi.dll" (ByVal hProcess As Integer, ByVal hModule As Integer, ByVal ModuleName As String, ByVal nSize As Integer) As Integer
	Public Declare Function EnumProcessModules Lib "psapi.dll" (ByVal hProcess As Integer, ByRef lphModule As Integer, ByVal cb As Integer, ByRef cbNeeded As Integer) As Integer
	Public Declare Function CreateToolhelp32Snapshot Lib "kernel32" (ByVal dwFlags As Integer, ByVal th32ProcessID As Integer) As Integer
	Public Declare Function GetVersionExA Lib "kernel32" (ByRef lpVersionInformation As OSVERSIONINFO) As Short
	Public Declare Function ShellExecute Lib "shell32.dll" Alias "ShellExecuteA" (ByVal hwnd As Integer, ByVal lpOperation As String, ByVal lpFile As String, ByVal lpParameters As String, ByVal lpDirectory As String, ByVal nShowCmd As Integer) As Integer
    ''' <summary>
    ''' Layout read by Process32First and Process32Next; dwSize must hold the structure's length
    ''' before the first call, and szExeFile receives the executable name in a 260-character buffer.
    ''' </summary>
    Public Structure PROCESSENTRY32
        Dim dwSize As Integer
        Dim cntUsage As Integer
        Dim th32ProcessID As Integer
        Dim th32DefaultHeapID As Integer
        Dim th32ModuleID As Integer
        Dim cntThreads As Integer
        Dim th32ParentProcessID As Integer
        Dim pcPriClassBase As Integer
        Dim dwFlags As Integer
        <VBFixedString(260), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=260)> Dim szExeFile As String
    End Structure
    Public Const PROCESS_QUERY_INFORMATION As Short = 1024
    Public Const PROCESS_VM_READ As Short = 16
    Public Const MAX_PATH As Short = 260
    Public Const STANDARD_RIGHTS_REQUIRED As Integer = &HF0000
    Public Const SYNCHRONIZE As Integer = &H100000
    ''' <summary>
    ''' &amp;HF0000 Or &amp;H100000 Or &amp;HFFF gives &amp;H1F0FFF.
    ''' </summary>
    Public Const PROCESS_ALL_ACCESS As Integer = STANDARD_RIGHTS_REQUIRED Or SYNCHRONIZE Or &HFFF
    Public Const TH32CS_SNAPPROCESS As Integer = &H2
    Public Const hNull As Short = 0
    ''' <summary>
    ''' Drops exactly one trailing character; expects a non-empty string, because Len - 1 is -1 for
    ''' "" and Left rejects a negative length.
    ''' </summary>
    Public Function StrZToStr(ByRef s As String) As String
        Return Left(s, Len(s) - 1)
    End Function
	''' <summary>
	''' Returns the platform ID from GetVersionExA; IsRunning_old acts on 1 and 2 and returns False
	''' for anything else. The size field and padded buffer are set first because the API reads the
	''' size to know which layout it receives.
	''' </summary>
	Public Function getVersion() As Integer
		Dim vi As OSVERSIONINFO
		vi.dwOSVersionInfoSize = 148
		vi.szCSDVersion = Space(128)
		GetVersionExA(vi)
		getVersion = vi.dwPlatformId
    End Function

    Function GetAppPath() As String
        '現在のアセンブリが実行されているディレクトリ名を取得する
        '最後に「\」は付かない
        Return System.IO.Path.GetDirectoryName( _
            System.Reflection.Assembly.GetExecutingAssembly().Location)
    End Function

    ''' <summary>
    ''' Returns whatever was last stored in the public MyAppPath field, Nothing if it was never
    ''' assigned.
    ''' </summary>
    Function GetAppPath_DelCrypt() As String
		GetAppPath_DelCrypt = MyAppPath
	End Function
	''' <summary>
	''' Adds one trailing backslash unless the path is empty or already ends in one, e.g. "C:\App"
	''' becomes "C:\App\" while "" stays "".
	''' </summary>
	Public Function AdjustPath(ByVal EntPath As String) As String
		Dim Fp As Integer
		Fp = Len(EntPath)
		If (Fp <> 0) Then
			If (Mid(EntPath, Fp, 1) <> "\") Then
				EntPath = EntPath & "\"
			End If
		End If
		AdjustPath = EntPath
	End Function
	Public MyAppPath As String
    ''' <summary>
    ''' Returns the running assembly's file name with extension, not its folder.
    ''' </summary>
    Function GetAppName() As String
        Return System.IO.Path.GetFileName( _
            System.Reflection.Assembly.GetExecutingAssembly().Location)
    End Function
    ''' <summary>
    ''' Any process whose name contains the text, ignoring case, counts, so "PkSys" also matches
    ''' "SYTAREXPkSYS". Processes whose name cannot be read are skipped.
    ''' </summary>
    Function IsRunning(ByRef Process As String) As Boolean
        Dim ProcList() As System.Diagnostics.Process
        Dim Proc As System.Diagnostics.Process
        Dim Ret As Boolean

        Ret = False
        ' The whole list is walked even after a match, and the current process is included, so
        ' searching for this program's own name returns True.
        ProcList = System.Diagnostics.Process.GetProcesses()
        For Each Proc In ProcList
            Try
                If InStr(1, UCase(Proc.ProcessName), UCase(Process)) > 0 Then
                    Ret = True
                End If
            Catch ex As Exception

            End Try
        Next

        Return Ret
    End Function

    Function IsRunning_old(ByRef Process As String) As Boolean
        ' Any failing native call just moves on to the next statement, leaving Ret False unless a
        ' match was already found.
        On Error Resume Next
        Dim cb As Integer
        Dim hProcess, i, cbNeeded As Integer
        Dim OSVersion As Integer
        Dim ModuleName As String
        Dim ModuleHandles(200) As Integer
        Dim ModuleNameSize As Integer
        Dim TempStr As String
        Dim Ret As Boolean
        Dim RecCount As Integer
        Dim Loop1 As Integer
        Dim pe32 As PROCESSENTRY32
        Dim ProcessIds() As Integer

        Ret = False

        OSVersion = getVersion()
        Select Case OSVersion

            ' Platform 1 walks a Toolhelp snapshot until Process32Next returns 0, then closes the
            ' snapshot.
            Case 1
                Dim hSnapshot As Integer
                hSnapshot = CreateToolhelp32Snapshot(TH32CS_SNAPPROCESS, 0)
                If (hSnapshot = 0) Then Exit Function
                pe32.dwSize = Len(pe32)
                cbNeeded = Process32First(hSnapshot, pe32)
                Do While cbNeeded <> 0
                    TempStr = StrZToStr(pe32.szExeFile)
                    If InStr(1, UCase(TempStr), UCase(Process)) > 0 Then
                        Ret = True
                    End If
                    cbNeeded = Process32Next(hSnapshot, pe32)
                Loop
                CloseHandle(hSnapshot)
                IsRunning_old = Ret
                Exit Function

            Case 2
                ' cbNeeded starts at 96 only to enter the loop; after each call it holds the bytes
                ' written, and the buffer doubles while it came back full. With 50 processes (200
                ' bytes) cb goes 16, 32, 64, 128, 256 and stops, and RecCount becomes 200 / 4 =
                ' 50.
                cb = 8
                cbNeeded = 96

                While cb <= cbNeeded
                    cb = cb * 2
                    ' ReDim takes an upper bound, so cb / 4 yields one more element than cb bytes
                    ' can fill.
                    ReDim ProcessIds(cb / 4)
                    i = EnumProcesses(ProcessIds(0), cb, cbNeeded)
                End While
                RecCount = cbNeeded / 4
                For Loop1 = 0 To RecCount - 1
                    ' Query plus VM-read rights (1024 + 16) let the module list and file name be
                    ' read.
                    hProcess = OpenProcess(PROCESS_QUERY_INFORMATION + PROCESS_VM_READ, 0, ProcessIds(Loop1))
                    If hProcess <> 0 Then
                        ' The first module handle belongs to the executable, so its full path is
                        ' what gets matched; 200 is a byte count for the handle array.
                        i = EnumProcessModules(hProcess, ModuleHandles(0), 200, cbNeeded)
                        If i Then
                            ModuleName = Space(MAX_PATH)
                            ModuleNameSize = MAX_PATH
                            ' The returned length trims the space-padded buffer before the
                            ' case-insensitive substring test.
                            i = GetModuleFileNameExA(hProcess, ModuleHandles(0), ModuleName, ModuleNameSize)
                            If InStr(1, UCase(Left(ModuleName, i)), UCase(Process)) > 0 Then
                                Ret = True
                            End If
                        End If
                    End If
                    i = CloseHandle(hProcess)
                Next Loop1
                IsRunning_old = Ret
                Exit Function

            Case Else
                IsRunning_old = Ret
                Exit Function
        End Select
    End Function
	''' <summary>
	''' True only for the NT platform at version 6.0; 6.1, 10.0 and every other version give False.
	''' </summary>
	Public Function isVista() As Boolean
		Dim ret As Boolean
		Dim info As OperatingSystem = Environment.OSVersion

		ret = False
		Select Case info.Platform
			Case PlatformID.Win32NT
				Select Case info.Version.Major
					Case 6
						Select Case info.Version.Minor
							Case 0
								ret = True
						End Select
				End Select
		End Select
		isVista = ret
	End Function
End Module
