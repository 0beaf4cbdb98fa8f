' Gathers Win32 declarations and small helpers for checking the Windows version, locating the
' application directory, and finding or killing processes by name. GetAppPath only returns
' MyAppPath, so MyAppPath must be assigned before logging or anything else builds paths from it.
' Version checks read either GetVersionExA into OSVERSIONINFO or Environment.OSVersion. Process
' checks use System.Diagnostics, while IsRunning_old walks the native toolhelp or psapi lists
' depending on the platform id.
Imports Microsoft.Win32
Imports System.Runtime.InteropServices
Module klib

    ''' <summary>
    ''' ANSI toolhelp and psapi entry points used by IsRunning_old; handles and ids are passed as
    ''' 32-bit Integer.
    ''' </summary>
    Public Declare Function Process32First Lib "kernel32" (ByVal hSnapshot As Integer, ByRef lppe As PROCESSENTRY32) As Integer
    Public Declare Function Process32Next Lib "kernel32" (ByVal hSnapshot As Integer, ByRef lppe As PROCESSENTRY32) As Integer
    Public Declare Function CloseHandle Lib "Kernel32.dll" (ByVal Handle As Integer) As Integer
    Public Declare Function OpenProcess Lib "Kernel32.dll" (ByVal dwDesiredAccessas As Integer, ByVal bInheritHandle As Integer, ByVal dwProcId As Integer) As Integer
    Public Declare Function EnumProcesses Lib "psapi.dll" (ByRef lpidProcess As Integer, ByVal cb As Integer, ByRef cbNeeded As Integer) As Integer
    Public Declare Function GetModuleFileNameExA Lib "psapi.dll" (ByVal hProcess As Integer, ByVal hModule As Integer, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef ModuleName As String, ByVal nSize As Integer) As Integer
    Public Declare Function EnumProcessModules Lib "psapi.dll" (ByVal hProcess As Integer, ByRef lphModule As Integer, ByVal cb As Integer, ByRef cbNeeded As Integer) As Integer

    ''' <summary>
    ''' Five Integers take 20 bytes and the 128-character ANSI buffer 128 more, which is the 148
    ''' each caller in this module puts in dwOSVersionInfoSize before GetVersionExA.
    ''' </summary>
    Structure OSVERSIONINFO
        Dim dwOSVersionInfoSize As Integer
        Dim dwMajorVersion As Integer
        Dim dwMinorVersion As Integer
        Dim dwBuildNumber As Integer
        Dim dwPlatformId As Integer
        <VBFixedString(128), MarshalAs(UnmanagedType.ByValTStr, sizeconst:=128)> Dim szCSDVersion As String
    End Structure

    ''' <summary>
    ''' Nine Integers plus the 260-character name; IsRunning_old sets dwSize from Len of the
    ''' structure before Process32First.
    ''' </summary>
    Structure PROCESSENTRY32
        Dim dwSize As Integer
        Dim cntUsage As Integer
        Dim th32ProcessID As Integer
        Dim th32DefaultHeapID As Integer
        Dim th32ModuleID As Integer
        Dim cntThreads As Integer
        Dim th32ParentProcessID As Integer
        Dim pcPriClassBase As Integer
        Dim dwFlags As Integer
        <VBFixedString(260), MarshalAs(UnmanagedType.ByValTStr, sizeconst:=260)> Dim szExeFile As String
    End Structure

    Public Const PROCESS_QUERY_INFORMATION As Short = 1024
    Public Const PROCESS_VM_READ As Short = 16
    Public Const MAX_PATH As Short = 260
    Public Const STANDARD_RIGHTS_REQUIRED As Integer = &HF0000
    Public Const SYNCHRONIZE As Integer = &H100000
    ''' <summary>
    ''' Combines to &amp;H1F0FFF: &amp;HF0000 Or &amp;H100000 Or &amp;HFFF.
    ''' </summary>
    Public Const PROCESS_ALL_ACCESS As Integer = _
            (STANDARD_RIGHTS_REQUIRED Or SYNCHRONIZE Or &HFFF)
    Public Const TH32CS_SNAPPROCESS As Integer = 2
    Public Const hNull As Short = 0

    Public Declare Function CreateToolhelp32Snapshot Lib "kernel32" (ByVal dwFlags As Integer, ByVal th32ProcessID As Integer) As Integer
    Public Declare Function GetVersionExA Lib "kernel32" (ByRef lpVersionInformation As OSVERSIONINFO) As Short

    ''' <summary>
    ''' Removes the last character, so "abc" gives "ab"; an empty string asks Left for length -1,
    ''' which raises an error.
    ''' </summary>
    Function StrZToStr(ByRef s As String) As String
        StrZToStr = Left(s, Len(s) - 1)
    End Function


    ''' <summary>
    ''' Returns the platform id; GetVersionExA's result is ignored, so a failed call leaves the
    ''' zeroed field at 0.
    ''' </summary>
    Function getVersion() As Integer
        Dim osinfo As OSVERSIONINFO

        osinfo.dwOSVersionInfoSize = 148
        osinfo.szCSDVersion = Space(128)
        GetVersionExA(osinfo)
        getVersion = osinfo.dwPlatformId
    End Function

    ''' <summary>
    ''' Like getVersion but also hands back the major version through OsExt.
    ''' </summary>
    Function getVersion_Ex(ByRef OsExt As Integer) As Integer
        Dim osinfo As OSVERSIONINFO

        osinfo.dwOSVersionInfoSize = 148
        osinfo.szCSDVersion = Space(128)
        GetVersionExA(osinfo)
        getVersion_Ex = osinfo.dwPlatformId
        OsExt = osinfo.dwMajorVersion
    End Function


    ''' <summary>
    ''' Directory holding the executing assembly's file.
    ''' </summary>
    Function GetAppPath_init() As String
        Return System.IO.Path.GetDirectoryName( _
            System.Reflection.Assembly.GetExecutingAssembly().Location)
    End Function

    Public MyAppPath As String

    Function GetAppPath() As String
        Return MyAppPath
    End Function

    ''' <summary>
    ''' Appends a backslash unless one already ends the path, so "abc" gives "abc\" and "abc\"
    ''' stays; an empty string is returned unchanged.
    ''' </summary>
    Function AdjustPath(ByVal EntPath As String) As String
        Dim i As Integer
        i = Len(EntPath)
        If i = 0 Then Return EntPath
        If Mid(EntPath, i, 1) <> "\" Then EntPath = EntPath & "\"
        Return EntPath
    End Function

    Function GetAppName() As String
        Return System.IO.Path.GetFileName( _
            System.Reflection.Assembly.GetExecutingAssembly().Location)
    End Function

    ''' <summary>
    ''' Returns 1 or 0 from the major and minor version: 5.0 gives 0, 5.1 or 5.2 gives 1, 6 or later
    ''' gives 1, and anything below 5 stays 0.
    ''' </summary>
    Public Function isWinXPUpper() As Integer
        Dim osinfo As OSVERSIONINFO
        osinfo.dwOSVersionInfoSize = 148
        osinfo.szCSDVersion = Space(128)
        GetVersionExA(osinfo)
        isWinXPUpper = 0
        If osinfo.dwMajorVersion >= 5 Then
            isWinXPUpper = 1
            If osinfo.dwMinorVersion = 0 Then
                'win2000
                isWinXPUpper = 0
            Else
                isWinXPUpper = 1
            End If
        End If
        If osinfo.dwMajorVersion >= 6 Then
            isWinXPUpper = 1
        End If
    End Function

    ''' <summary>
    ''' True when the major version is at least 10 and the build at least 22000.
    ''' </summary>
    Function isWindows11() As Boolean
        Dim rtn As Boolean
        rtn = False
        Dim os As OperatingSystem = Environment.OSVersion
        If os.Version.Major >= 10 AndAlso os.Version.Build >= 22000 Then
            rtn = True
        End If
        Return rtn
    End Function

    ''' <summary>
    ''' True only for Win32NT version 6.1; every other platform or version returns False.
    ''' </summary>
    Function isWindows7() As Boolean
        Dim rtn As Boolean
        rtn = False

        Dim os As OperatingSystem = Environment.OSVersion
        Select Case os.Platform
            Case PlatformID.Win32NT
                Select Case os.Version.Major
                    Case 6
                        Select Case os.Version.Minor
                            Case 0
                                'Windows Vista    '6.0
                                ' Returns False.
                            Case 1
                                'Windows 7        '6.1
                                rtn = True
                            Case 2
                                'Windows 8        '6.2
                        End Select
                End Select
        End Select
        Return rtn
    End Function

    ''' <summary>
    ''' True only for Win32NT version 6.0.
    ''' </summary>
    Function isVista() As Boolean

        Dim rtn As Boolean
        rtn = False

        Dim os As OperatingSystem = Environment.OSVersion
        Select Case os.Platform
            Case PlatformID.Win32NT
                Select Case os.Version.Major
                    Case 6
                        Select Case os.Version.Minor
                            Case 0
                                'Windows Vista    '6.0
                                rtn = True
                            Case 1
                                'Windows 7        '6.1
                                ' Return False.
                            Case 2
                                'Windows 8        '6.2
                        End Select
                End Select
        End Select
        Return rtn
    End Function

    '   Return process stopped

    Function ProcessKill(ByRef Process As String) As Boolean
        ' Kills every process whose name contains Process, ignoring case, so a short string can
        ' match several processes. Errors for each process are swallowed, so the result is True
        ' whenever a name matched, even if the kill failed.
        Dim bRunning As Boolean
        Dim p As System.Diagnostics.Process
        bRunning = False
        'この配列にシステム上で実行されているすべてのプロセスが
        '格納される
        'Processオブジェクト(IDisposableインターフェイスを実装)

        For Each p In System.Diagnostics.Process.GetProcesses()

            Try

                If InStr(1, UCase(p.ProcessName), UCase(Process)) > 0 Then
                    bRunning = True
                    System.Diagnostics.Process.GetProcessById(p.Id).Kill()
                End If

            Catch ex As Exception
            End Try
        Next p
        Return bRunning
    End Function


    '   Return process is running
    Function IsRunning(ByRef Process As String) As Boolean
        ' Substring search over all process names; UCase on both sides makes the binary comparison
        ' ignore case, and errors for a single process are ignored.
        Dim p As System.Diagnostics.Process
        Dim IsRunningFlag As Boolean = False
        For Each p In System.Diagnostics.Process.GetProcesses()

            Try
                If InStr(1, UCase(p.ProcessName), UCase(Process), CompareMethod.Binary) > 0 Then
                    IsRunningFlag = True
                End If
            Catch ex As Exception
            End Try
        Next p
        Return IsRunningFlag
    End Function

    ''' <summary>
    ''' Platform id 1 walks a toolhelp snapshot of exe names; 2 enumerates process ids through psapi
    ''' and reads each main module's path. Any other id returns False, and On Error Resume Next
    ''' carries on past any failing call.
    ''' </summary>
    Function IsRunning_old(ByRef Process As String) As Boolean
        On Error Resume Next

        Dim hSnapshot As Integer
        Dim ProcessEntry As PROCESSENTRY32
        Dim r As Integer

        Dim FilePath As String
        Dim OsVer As Integer

        Dim IsRunningFlag As Boolean
        IsRunningFlag = False

        OsVer = getVersion()

        Select Case OsVer
            Case 1
                hSnapshot = CreateToolhelp32Snapshot(TH32CS_SNAPPROCESS, 0)
                If hSnapshot = 0 Then Return IsRunningFlag
                ProcessEntry.dwSize = Len(ProcessEntry)
                r = Process32First(hSnapshot, ProcessEntry)

                While r <> 0
                    ' Drops one trailing character from the fixed 260-character name field.
                    FilePath = StrZToStr(ProcessEntry.szExeFile)
                    If InStr(1, UCase(FilePath), UCase(Process), CompareMethod.Binary) > 0 Then
                        IsRunningFlag = True
                    End If
                    'get next record
                    r = Process32Next(hSnapshot, ProcessEntry)
                End While

                r = CloseHandle(hSnapshot)

            Case 2
                Const ARRAY_SIZE As Integer = 256
                Const MODULE_SIZE As Integer = 200

                Dim i, j, hProcess, dwSize As Integer
                Dim ProcessCount As Integer
                Dim length As Integer

                Dim cbNeeded As Integer
                Dim szModuleFile As String
                Dim ModuleHandles(MODULE_SIZE) As Integer

                cbNeeded = 0
                ' The buffer is 256 ids, 1024 bytes, starting at index 1 of a 257-slot array;
                ' cbNeeded is in bytes, so 400 bytes means 100 processes read from indices 1 to
                ' 100.
                dwSize = ARRAY_SIZE * 4
                Dim ProcessIds(ARRAY_SIZE) As Integer
                r = EnumProcesses(ProcessIds(1), dwSize, cbNeeded)
                ProcessCount = cbNeeded / 4
                For i = 1 To ProcessCount
                    hProcess = OpenProcess(PROCESS_QUERY_INFORMATION + PROCESS_VM_READ, 0, ProcessIds(i))
                    If hProcess Then
                        ' The 200-byte limit holds 50 module handles, but only the first, the
                        ' process's executable, is used to get the path.
                        r = EnumProcessModules(hProcess, ModuleHandles(1), MODULE_SIZE, j)
                        If r Then
                            szModuleFile = Space(MAX_PATH)
                            ' length is the number of characters copied, so Left trims the space
                            ' padding before the match.
                            length = GetModuleFileNameExA(hProcess, ModuleHandles(1), szModuleFile, MAX_PATH)
                            If InStr(1, UCase(Left(szModuleFile, length)), UCase(Process), CompareMethod.Binary) > 0 Then
                                IsRunningFlag = True
                            End If
                        End If
                    End If
                    r = CloseHandle(hProcess)
                Next
        End Select
        Return IsRunningFlag
    End Function

End Module
