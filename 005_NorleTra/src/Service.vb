''' <summary>
''' Starts, controls and queries Windows services through the Service Control Manager functions in
''' advapi32. SetServiceStatus connects to the local manager, turns the given display name into the
''' service key name, and opens the service. It then either starts the service or sends it a control
''' code, returning whether that call succeeded. GetServiceStatus opens a service by key name and
''' maps its current state to a word such as "Running". Failures are written to WriteLog under
''' LogNum with Err.LastDllError. Handles are opened manager first, then service, and closed in the
''' reverse order.
''' </summary>
Module Service
    ''' <summary>
    ''' Log number passed to every WriteLog call in this module.
    ''' </summary>
    Private Const LogNum As Integer = 1

#Region "SCManager Constants"

    'One of the following constants must be specified in
    'the call to OpenSCManager to determine the actions
    'that can be performed on the specified service
    Public Const SC_MANAGER_CONNECT = &H1 'connect to the Service Control Manager
    Public Const SC_MANAGER_CREATE_SERVICE = &H2 'create any service record
    Public Const SC_MANAGER_ENUMERATE_SERVICE = &H4 'enumerate entries in the database
    Public Const SC_MANAGER_LOCK = &H8 'lock the service database
    Public Const SC_MANAGER_MODIFY_BOOT_CONFIG = &H20 'modify the boot configuration data
    Public Const SC_MANAGER_QUERY_LOCK_STATUS = &H10 'retrieve the lock status information from the specified database
    Public Const STANDARD_RIGHTS_REQUIRED = &HF0000 'combines the following rights in the Win32 SDK...
    Public Const SC_MANAGER_ALL_ACCESS = True 'connect, create service and enumerate services

#End Region

#Region "Constants to query for the status of a particular access to a service"

    Public Const READ_CONTROL = &H20000
    Public Const STANDARD_RIGHTS_READ = READ_CONTROL
    Public Const STANDARD_RIGHTS_EXECUTE = (READ_CONTROL)
    Public Const GENERIC_WRITE = &H40000000
    Public Const GENERIC_READ = &H80000000
    Public Const GENERIC_EXECUTE = &H20000000
    Public Const DELETE = &H10000
    Public Const WRITE_DAC = &H40000
    Public Const WRITE_OWNER = &H80000

#End Region

#Region "Desired Service State Constants"
    ''' <summary>
    ''' Access rights, control codes and state codes reuse the same numbers. For example,
    ''' SERVICE_RUNNING and SERVICE_QUERY_STATUS are both 4, so each constant belongs only to the
    ''' API argument or field of its own group.
    ''' </summary>
    Public Const SERVICE_CHANGE_CONFIG = &H2
    Public Const SERVICE_CONTINUE_PENDING = &H5
    Public Const SERVICE_CONTROL_CONTINUE = &H3
    Public Const SERVICE_CONTROL_INTERROGATE = &H4
    Public Const SERVICE_CONTROL_PAUSE = &H2
    Public Const SERVICE_CONTROL_SHUTDOWN = &H5
    Public Const SERVICE_CONTROL_STOP = &H1

    Public Const SERVICE_ENUMERATE_DEPENDENTS = &H8

    Public Const SERVICE_INACTIVE = &H2
    Public Const SERVICE_INTERROGATE = &H80
    Public Const SERVICE_NO_CHANGE = &HFFFFFFFF ' No change done
    Public Const SERVICE_PAUSE_CONTINUE = &H40
    Public Const SERVICE_PAUSE_PENDING = &H6
    Public Const SERVICE_PAUSED = &H7
    Public Const SERVICE_QUERY_CONFIG = &H1
    Public Const SERVICE_QUERY_STATUS = &H4
    Public Const SERVICE_RUNNING = &H4
    Public Const SERVICE_START = &H10
    Public Const SERVICE_START_PENDING = &H2
    Public Const SERVICE_STOP = &H20
    Public Const SERVICE_STOP_PENDING = &H3
    Public Const SERVICE_STOPPED = &H1
    Public Const SERVICE_USER_DEFINED_CONTROL = &H100

#End Region

#Region "Service Manager Access Types"

    Public Const SERVER_ACCESS_ADMINISTER = &H1
    Public Const SERVER_ACCESS_ENUMERATE = &H2
    Public Const SERVER_ALL_ACCESS = True

#End Region

#Region "Service Enumeration Types"

    Public Const SERVICE_ACTIVE = &H1
    Public Const SERVICE_STATE_ALL = True

#End Region

#Region "Service Type Types"

    Public Const SERVICE_WIN32 = &H10
    Public Const SERVICE_WIN32_OWN_PROCESS = &H10    'added per Microsoft Q285443
    Public Const SERVICE_WIN32_SHARE_PROCESS = &H20
    Public Const SERVICE_INTERACTIVE_PROCESS = &H100

#End Region

#Region "Service Start Types"

    Public Const SERVICE_BOOT_START = &H0
    Public Const SERVICE_SYSTEM_START = &H1
    Public Const SERVICE_AUTO_START = &H2 'started automatically by the service control manager during system startup
    Public Const SERVICE_DEMAND_START = &H3 'a service is started by the service control manager when a process calls the StartService function
    Public Const SERVICE_DISABLED = &H4

#End Region

#Region "Service Error Types"

    Public Const SERVICE_ERROR_IGNORE = &H0
    Public Const SERVICE_ERROR_NORMAL = &H1
    Public Const SERVICE_ERROR_SEVERE = &H2
    Public Const SERVICE_ERROR_CRITICAL = &H3

#End Region

#Region "API Declarations"

    Public Declare Function OpenSCManager Lib "advapi32.dll" Alias "OpenSCManagerA" (ByVal lpMachineName As String, ByVal lpDatabaseName As String, ByVal dwDesiredAccess As Integer) As Integer
    Public Declare Function CloseServiceHandle Lib "advapi32.dll" (ByVal hSCObject As Integer) As Integer
    Public Declare Function OpenService Lib "advapi32.dll" Alias "OpenServiceA" (ByVal hSCManager As Integer, ByVal lpServiceName As String, ByVal dwDesiredAccess As Integer) As Integer
    Public Declare Function QueryServiceStatus Lib "advapi32.dll" (ByVal hService As Integer, ByRef lpServiceStatus As SERVICE_STATUS) As Integer
    Public Declare Function ControlService Lib "advapi32.dll" (ByVal hService As Integer, ByVal dwControl As Integer, ByRef lpServiceStatus As SERVICE_STATUS) As Integer
    Public Declare Function GetServiceKeyName Lib "advapi32.dll" Alias "GetServiceKeyNameA" (ByVal hSCManager As Integer, ByVal lpDisplayName As String, ByVal lpServiceName As String, ByRef lpcchBuffer As Integer) As Integer
    Public Declare Function StartService Lib "advapi32.dll" Alias "StartServiceA" (ByVal hService As Integer, ByVal dwNumServiceArgs As Integer, ByVal lpServiceArgVectors As Integer) As Integer
    Public Declare Sub CopyMemory Lib "KERNEL32" Alias "RtlMoveMemory" (ByRef hpvDest As Integer, ByRef hpvSource As Integer, ByVal cbCopy As Integer)

#End Region


    ''' <summary>
    ''' Matches the Win32 SERVICE_STATUS record of seven 32-bit fields that QueryServiceStatus and
    ''' ControlService fill, so field order and types must stay as declared.
    ''' </summary>
    Public Structure SERVICE_STATUS
        Dim dwServiceType As Integer
        Dim dwCurrentState As Integer
        Dim dwControlsAccepted As Integer
        Dim dwWin32ExitCode As Integer
        Dim dwServiceSpecificExitCode As Integer
        Dim dwCheckPoint As Integer
        Dim dwWaitHint As Integer
    End Structure

    ''' <summary>
    ''' The lp fields hold raw string addresses as Integer, the same form lstrcpy below accepts as
    ''' its source.
    ''' </summary>
    Public Structure QUERY_SERVICE_CONFIG
        Dim dwServiceType As Integer
        Dim dwStartType As Integer
        Dim dwErrorControl As Integer
        Dim lpBinaryPathName As Integer
        Dim lpLoadOrderGroup As Integer
        Dim dwTagId As Integer
        Dim lpDependencies As Integer
        Dim lpServiceStartName As Integer
        Dim lpDisplayName As Integer
    End Structure

    Public Declare Function QueryServiceConfig Lib "advapi32.dll" Alias "QueryServiceConfigA" (ByVal hService As Integer, ByRef lpServiceConfig As Byte, ByVal cbBufSize As Integer, ByRef pcbBytesNeeded As Integer) As Integer
    Public Declare Function lstrcpy Lib "kernel32" Alias "lstrcpyA" (ByVal lpString1 As String, ByVal lpString2 As Integer) As Integer
    Public Const FORMAT_MESSAGE_FROM_SYSTEM As Short = &H1000S
    Public Const LANG_NEUTRAL As Short = &H0S

    Public Declare Function FormatMessage Lib "KERNEL32" Alias "FormatMessageA" (ByVal dwFlags As Integer, ByVal lpSource As Integer, ByVal dwMessageId As Integer, ByVal dwLanguageId As Integer, ByVal lpBuffer As String, ByVal nSize As Integer, ByRef Arguments As Integer) As Integer

    Public Declare Function RegisterServiceProcess Lib "KERNEL32" (ByVal myProcId As Integer, ByVal RegMeth As Integer) As Long


    ''' <summary>
    ''' ServiceName is a display name. NewStatus is SERVICE_START or a SERVICE_CONTROL_ code. The
    ''' result is True only when the start or control call succeeded, and False after any earlier
    ''' failure.
    ''' </summary>
    Public Function SetServiceStatus(ByRef ServiceName As String, ByRef NewStatus As Integer) As Boolean
        Dim hSCManager As Integer
        Dim hService As Integer
        Dim ServiceStatus As SERVICE_STATUS
        Dim ServiceIsRunning As Boolean

        ServiceIsRunning = False

        Dim ErrTmp As String
        Dim tmp As Integer
        Dim MessageString As String

        ' Null machine and database names select the active database on the local computer.
        ' Connect access is enough here because the service itself is opened later with its own
        ' rights.
        hSCManager = OpenSCManager(vbNullString, vbNullString, SC_MANAGER_CONNECT)

        If hSCManager = 0 Then
            MessageString = "The Service Control Manager could not be opened." & vbCrLf & vbCrLf & _
                            " An error has occurred:[" & Err.LastDllError & "]["
            MessageString = MessageString & (FormatSystemMessage(Err.LastDllError) & "]")
            WriteLog(LogNum, MessageString)
            GoTo ExitRoutine
        End If

        ' tmp keeps the manager handle because hSCManager is reused to hold each later call's
        ' return value. Every later close of the manager uses tmp.
        tmp = hSCManager
        ' A 255-character buffer filled with nulls receives the key name, and Len(ErrTmp) gives
        ' its size as the in/out length.
        ErrTmp = New String(Chr(0), 255)

        hSCManager = GetServiceKeyName(tmp, ServiceName, ErrTmp, Len(ErrTmp))

        If hSCManager = 0 Then
            MessageString = "Could not retrieve the key name of the service '" & ServiceName & "'." & vbCrLf & vbCrLf & _
                            " An error has occurred:[" & Err.LastDllError & "]["
            MessageString = MessageString & (FormatSystemMessage(Err.LastDllError) & "]")
            WriteLog(LogNum, MessageString)
            CloseServiceHandle(CInt(tmp))
            GoTo ExitRoutine
        End If

        ' Cuts the key name at its first null. For example, "Spooler" followed by nulls becomes
        ' "Spooler" before it is passed to OpenService.
        ErrTmp = Left(ErrTmp, InStr(ErrTmp, vbNullChar) - 1)


        ' On a service handle, GENERIC_EXECUTE covers the start, stop, pause/continue and
        ' user-defined control rights that the calls below need.
        hSCManager = OpenService(CInt(tmp), ErrTmp, GENERIC_EXECUTE)

        If hSCManager = 0 Then
            MessageString = "Could not open the service '" & ServiceName & "'." & vbCrLf & vbCrLf & _
                            " An error has occurred:[" & Err.LastDllError & "]["
            MessageString = MessageString & (FormatSystemMessage(Err.LastDllError) & "]")
            WriteLog(LogNum, MessageString)
            CloseServiceHandle(CInt(tmp))
            GoTo ExitRoutine

        Else

            hService = hSCManager
            ' Only SERVICE_START (&H10) leads to StartService. Every other value is sent as a
            ' control code, so SERVICE_CONTROL_STOP (1) stops the service and
            ' SERVICE_CONTROL_PAUSE (2) pauses it.
            If NewStatus = SERVICE_START Then
                ' No arguments are passed to the started service, as the argument count is 0.
                hSCManager = StartService(hService, 0, 1)
                If hSCManager = 0 Then
                    MessageString = "Could not start the service '" & ServiceName & "'." & vbCrLf & vbCrLf & _
                                    " An error has occurred:[" & Err.LastDllError & "]["
                    MessageString = MessageString & (FormatSystemMessage(Err.LastDllError) & "]")
                    WriteLog(LogNum, MessageString)
                    CloseServiceHandle(CInt(hService))
                    CloseServiceHandle(CInt(tmp))
                    GoTo ExitRoutine
                End If

            Else
                ' On success, ServiceStatus receives the latest status the service reported in
                ' answer to this control.
                hSCManager = ControlService(hService, NewStatus, ServiceStatus)
                If hSCManager = 0 Then
                    MessageString = "Could not alter the status of the service '" & ServiceName & "'." & vbCrLf & vbCrLf & _
                                    " An error has occurred:[" & Err.LastDllError & "]["
                    MessageString = MessageString & (FormatSystemMessage(Err.LastDllError) & "]")
                    WriteLog(LogNum, MessageString)
                    CloseServiceHandle(CInt(hService))
                    CloseServiceHandle(CInt(tmp))
                    GoTo ExitRoutine

                End If

            End If

            ' Success path: the service handle is closed before the manager handle, and the result
            ' is then marked True.
            CloseServiceHandle(CInt(hService))
            CloseServiceHandle(CInt(tmp))

            ServiceIsRunning = True

        End If

' Every failure branch arrives here after closing the handles it had opened, leaving the result
' False.
ExitRoutine:

        SetServiceStatus = ServiceIsRunning
    End Function


    ''' <summary>
    ''' FormatMessage returns the number of characters it wrote into the 255-character buffer, and
    ''' Left keeps exactly that many. When it returns 0, the result stays Nothing.
    ''' </summary>
    Public Function FormatSystemMessage(ByRef MESSAGEID As Integer) As String
        Dim Temp As String
        Dim Ret As Integer
        Temp = New String(Chr(0), 255)

        Ret = FormatMessage(FORMAT_MESSAGE_FROM_SYSTEM, 1, MESSAGEID, 0, Temp, Len(Temp), 1)
        If Ret Then
            FormatSystemMessage = Left(Temp, Ret)
        End If

    End Function

    ''' <summary>
    ''' Starts the fixed service name set below through SetServiceStatus. The Boolean result is
    ''' ignored, so a failure shows only in the log.
    ''' </summary>
    Private Sub btnStart_Click()
        Dim ServiceName As String
        Dim SvcStat As Integer

        ServiceName = "SYTAREXPowerMonitor"

        SvcStat = SERVICE_START

        SetServiceStatus(ServiceName, SvcStat)
    End Sub

    ''' <summary>
    ''' Stops the same fixed service by sending SERVICE_CONTROL_STOP. As with starting, the result
    ''' is ignored.
    ''' </summary>
    Private Sub btnStop_Click()
        Dim ServiceName As String
        Dim SvcStat As Integer

        ServiceName = "SYTAREXPowerMonitor"

        SvcStat = SERVICE_CONTROL_STOP

        SetServiceStatus(ServiceName, SvcStat)
    End Sub

    ''' <summary>
    ''' OpenService receives ServiceName unchanged, so this needs the service key name rather than
    ''' the display name. It returns "Error" when any step fails or the state code is not listed
    ''' below.
    ''' </summary>
    Public Function GetServiceStatus(ByRef ServiceName As String) As String
        Dim hSCManager As Integer
        Dim hService As Integer
        Dim lRET As Integer
        Dim ServiceStatus As SERVICE_STATUS

        Dim strStatus As String
        strStatus = "Error"

        hSCManager = OpenSCManager(vbNullString, vbNullString, SC_MANAGER_CONNECT)

        ' A failure here is only logged. The calls below still run with the zero handle, and the
        ' result stays "Error".
        If hSCManager = 0 Then
            WriteLog(LogNum, "OpenSCManager Error - " & LTrim(RTrim(Str(Err.LastDllError))))
        End If

        ' GENERIC_READ on a service includes the query-status right that QueryServiceStatus needs.
        hService = OpenService(hSCManager, ServiceName, GENERIC_READ)
        If hService = 0 Then
            WriteLog(LogNum, "OpenService Error - " & LTrim(RTrim(Str(Err.LastDllError))))

        Else

            lRET = QueryServiceStatus(hService, ServiceStatus)
            If lRET = 0 Then
                WriteLog(LogNum, "QueryServiceStatus - " & LTrim(RTrim(Str(Err.LastDllError))))

            Else
                Dim tempTst As Integer
                tempTst = ServiceStatus.dwCurrentState
                ' Compares dwCurrentState with the SERVICE_ state codes. For example, 4 gives
                ' "Running" and 7 gives "Paused", and a state of 0 is reported as "Stopped" like
                ' 1.
                If (tempTst = SERVICE_STOPPED) Then
                    strStatus = "Stopped"
                ElseIf (tempTst = SERVICE_START_PENDING) Then
                    strStatus = "StartPendign"
                ElseIf (tempTst = SERVICE_STOP_PENDING) Then
                    strStatus = "StopPending"
                ElseIf (tempTst = SERVICE_RUNNING) Then
                    strStatus = "Running"
                ElseIf (tempTst = SERVICE_CONTINUE_PENDING) Then
                    strStatus = "ContinuePending"
                ElseIf (tempTst = SERVICE_PAUSE_PENDING) Then
                    strStatus = "PausePending"
                ElseIf (tempTst = SERVICE_PAUSED) Then
                    strStatus = "Paused"
                ElseIf (tempTst = 0) Then
                    strStatus = "Stopped"
                End If
            End If

        End If

        ' Both handles are closed on every path, including failure paths where either may be 0.
        CloseServiceHandle(hService)
        CloseServiceHandle(hSCManager)

        GetServiceStatus = strStatus
    End Function

End Module
