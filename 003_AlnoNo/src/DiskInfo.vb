' Lists the drive letters A to Z and fills a module-level array of DriveInfo records with each
' drive's type, byte counts, formatted size strings and a display label. LoadDisksInfo drives the
' flow: GetDriveString builds a null-separated list of roots, StripNulls takes one root off the
' front per pass, and GetDiskSpace fills the array slot at the current TotalNumDrives index.
' Network mappings are detected through WNetGetConnection before GetDriveType is consulted.
' GetDiskInfo and GetNumOfDisks read the results and only make sense after LoadDisksInfo has run.
' GetUniversalName separately resolves a local path to its UNC form through WNetGetUniversalName.
Option Explicit On 
Imports System.Runtime.InteropServices

Module DiskInfo
    ''' <summary>
    ''' No CharSet is given, so the path is marshalled as ANSI; a nonzero return means success, and
    ''' the three ByRef ULongs receive the byte counts.
    ''' </summary>
    <DllImport("Kernel32.dll", EntryPoint:="GetDiskFreeSpaceEx")> _
    Public Function GetDiskFreeSpaceEx(ByVal directory As String, ByRef lpFreeBytesAvailableToCaller As ULong, ByRef lpTotalNumberOfBytes As ULong, ByRef lpTotalNumberOfFreeBytes As ULong) As Integer
    End Function
    Private Const NERR_SUCCESS As Integer = 0
    Private Const MAX_PREFERRED_LENGTH As Integer = -1
    Private Const RESOURCETYPE_ANY As Short = 0
    Private Const RESOURCE_CONNECTED As Short = 1
    Private Enum INFO_LEVEL
        UNIVERSAL_NAME_INFO_LEVEL = 1
        REMOTE_NAME_INFO_LEVEL = 2
    End Enum

    Private Structure NETRESOURCE
        Dim dwScope As Integer
        Dim dwType As Integer
        Dim dwDisplayType As Integer
        Dim dwUsage As Integer
        Dim lpLocalName As Integer
        Dim lpRemoteName As Integer
        Dim lpComment As Integer
        Dim lpProvider As Integer
    End Structure
    ''' <summary>
    ''' Field order must match the native structure, because PtrToStructure reads the three string
    ''' pointers from the buffer in order.
    ''' </summary>
    Private Structure REMOTE_NAME_INFO
        <MarshalAs(UnmanagedType.LPTStr)> Public lpUniversalName As String
        <MarshalAs(UnmanagedType.LPTStr)> Public lpConnectionName As String
        <MarshalAs(UnmanagedType.LPTStr)> Public lpRemainingPath As String
    End Structure

    ''' <summary>
    ''' lpBufferSize is ByRef so that on ERROR_MORE_DATA the API can report the size it needs, which
    ''' GetUniversalName reuses for its next allocation.
    ''' </summary>
    <DllImport("mpr.dll", EntryPoint:="WNetGetUniversalName", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Private Function WNetGetUniversalName(<MarshalAs(UnmanagedType.LPTStr)> ByVal lpLocalPath As String, ByVal dwInfoLevel As INFO_LEVEL, ByVal lpBuffer As IntPtr, ByRef lpBufferSize As Int32) As Integer
    End Function
    Private Const NO_ERROR As Integer = 0
    Private Const ERROR_MORE_DATA As Integer = 234
    ''' <summary>
    ''' VBByRefStr lets the API write the remote name into the caller's preallocated string, so the
    ''' caller must pass a string at least as long as the size it declares.
    ''' </summary>
    <DllImport("mpr.dll", EntryPoint:="WNetGetConnection", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Private Function WNetGetConnection(<MarshalAs(UnmanagedType.LPTStr)> ByVal lpLocalPath As String, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpStatBuf As String, ByRef lpBufferSize As Integer) As Integer
    End Function
    ''' <summary>
    ''' Win32 codes that WNetGetConnection can return; Check_NetDrv sorts them into connected (1) or
    ''' not (0).
    ''' </summary>
    Private Const ERROR_SUCCESS As Integer = 0
    Private Const ERROR_BAD_DEVICE As Integer = 1200
    Private Const ERROR_NOT_CONNECTED As Integer = 2250
    Private Const ERROR_CONNECTION_UNAVAIL As Integer = 1201
    Private Const ERROR_NO_NETWORK As Integer = 1222
    Private Const ERROR_EXTENDED_ERROR As Integer = 1208
    Private Const ERROR_NO_NET_OR_BAD_PATH As Integer = 1203

    'Win32API function and types used
    Declare Function GetLogicalDriveStrings Lib "kernel32" Alias "GetLogicalDriveStringsA" (ByVal nBufferLength As Integer, ByVal lpBuffer As String) As Integer
    Declare Function GetDriveType Lib "kernel32" Alias "GetDriveTypeA" (ByVal nDrive As String) As Integer
    Private Const MAX_PATH As Integer = 260
    ''' <summary>
    ''' These are GetDriveType return codes; the codes 0 (unknown) and 1 (no root directory) get
    ''' their own handling in GetDriveString.
    ''' </summary>
    Const DRIVE_REMOVABLE As Short = 2
    Const DRIVE_FIXED As Short = 3
    Const DRIVE_REMOTE As Short = 4
    Const DRIVE_CDROM As Short = 5
    Const DRIVE_RAMDISK As Short = 6
    'API related Constants               
    Private DisksInfo() As DriveInfo
    Private TotalNumDrives As Short

    ''' <summary>
    ''' Rebuilds the whole table from scratch; for a list "C:\" nul "D:\" nul nul it makes two
    ''' passes, filling slots 1 and 2, and leaves TotalNumDrives = 2.
    ''' </summary>
    Public Sub LoadDisksInfo()
        Dim DriveList As String
        Dim drivepath As String

        TotalNumDrives = 0
        DriveList = GetDriveString()
        'using null to terminate string
        Do While DriveList <> vbNullChar
            TotalNumDrives = TotalNumDrives + 1
            ' The counter must go up and the array must grow before GetDiskSpace runs, because
            ' that routine indexes DisksInfo(TotalNumDrives) directly.
            ReDim Preserve DisksInfo(TotalNumDrives)
            ' StripNulls takes DriveList ByRef and removes the returned root from it, which is
            ' what moves the loop towards the final lone null.
            drivepath = StripNulls(DriveList)
            GetDiskSpace(drivepath)
        Loop
    End Sub
    ''' <summary>
    ''' Same body as LoadDisksInfo.
    ''' </summary>
    Public Sub LoadDisksInfo_old()
        Dim DriveList As String
        Dim drivepath As String

        TotalNumDrives = 0
        DriveList = GetDriveString()
        'using null to terminate string
        Do While DriveList <> vbNullChar
            TotalNumDrives = TotalNumDrives + 1
            ReDim Preserve DisksInfo(TotalNumDrives)
            drivepath = StripNulls(DriveList)
            GetDiskSpace(drivepath)
        Loop
    End Sub

    ''' <summary>
    ''' Classifies one root, queries its size where allowed, and stores the results in the current
    ''' slot; RootPath is ByRef, so the caller's string comes back uppercased.
    ''' </summary>
    Public Sub GetDiskSpace(ByRef RootPath As [String])
        Dim Total, FreeS As Object, RAM As Double
        Dim result As Integer
        Dim DrvType As Integer
        Dim NetPath As String

        'Init local integers to unsigned integers
        Dim lpFreeBytesAvailableToCaller As ULong = CULng(0)
        Dim lpTotalNumberOfBytes As ULong = CULng(0)
        Dim lpTotalNumberOfFreeBytes As ULong = CULng(0)
        Dim DriveInfoOK As Boolean

        ' The later "A:\" and "B:\" comparisons depend on this uppercasing.
        RootPath = UCase(RootPath)
        DisksInfo(TotalNumDrives).DriveLetter = RootPath
        ' A letter with a network connection is marked remote whatever GetDriveType reports, which
        ' also covers letters GetDriveString kept only because Check_NetDrv reported them.
        If Check_NetDrv(RootPath, NetPath) = 1 Then
            DrvType = DRIVE_REMOTE
        Else
            DrvType = GetDriveType(RootPath)
        End If
        DisksInfo(TotalNumDrives).DriveType = DrvType
        ' Removable, remote and CD-ROM drives are never sized and keep 0 bytes; other types are
        ' sized only when their root directory exists.
        If DisksInfo(TotalNumDrives).DriveType = DRIVE_REMOVABLE _
        Or DisksInfo(TotalNumDrives).DriveType = DRIVE_REMOTE _
        Or DisksInfo(TotalNumDrives).DriveType = DRIVE_CDROM Then
            DriveInfoOK = False
        Else
            DriveInfoOK = (System.IO.Directory.Exists(RootPath))
        End If
        If DriveInfoOK Then
            If Not (DisksInfo(TotalNumDrives).DriveType = DRIVE_CDROM) Then
                ' FreeBytes takes the bytes available to the caller, which respects per-user
                ' quotas, not the drive's total free bytes.
                result = (GetDiskFreeSpaceEx(RootPath, lpFreeBytesAvailableToCaller, lpTotalNumberOfBytes, lpTotalNumberOfFreeBytes))
                If (result = 0) Then
                    DisksInfo(TotalNumDrives).TotalBytes = 0
                    DisksInfo(TotalNumDrives).FreeBytes = 0
                Else
                    ' Convert.ToInt64 raises OverflowException for a ULong above Int64.MaxValue.
                    DisksInfo(TotalNumDrives).TotalBytes = Convert.ToInt64(lpTotalNumberOfBytes)
                    DisksInfo(TotalNumDrives).FreeBytes = Convert.ToInt64(lpFreeBytesAvailableToCaller)
                End If
            Else
                DisksInfo(TotalNumDrives).TotalBytes = 0
                DisksInfo(TotalNumDrives).FreeBytes = 0
            End If
        Else
            DisksInfo(TotalNumDrives).TotalBytes = 0
            DisksInfo(TotalNumDrives).FreeBytes = 0
        End If
        DisksInfo(TotalNumDrives).DrivePath = ""
        DisksInfo(TotalNumDrives).UsedBytes = DisksInfo(TotalNumDrives).TotalBytes - DisksInfo(TotalNumDrives).FreeBytes

        DisksInfo(TotalNumDrives).StrFree = HFormat(DisksInfo(TotalNumDrives).FreeBytes, 1)
        ' Total and FreeS are both Object, so this subtraction is late-bound; StrUsed is formatted
        ' from the difference of the MyRound results, not from UsedBytes.
        Total = MyRound(DisksInfo(TotalNumDrives).TotalBytes, 1)
        FreeS = MyRound(DisksInfo(TotalNumDrives).FreeBytes, 1)
        RAM = Total - FreeS
        DisksInfo(TotalNumDrives).StrUsed = HFormat(RAM, 1)
        DisksInfo(TotalNumDrives).StrTotal = HFormat(DisksInfo(TotalNumDrives).TotalBytes, 1)
        ' Labels, in English: A:\ or B:\ as removable gives "3.5-inch FD", other removables give
        ' "Removable disk", fixed gives "Local disk"; types such as RAM disk keep the empty
        ' DrivePath.
        If DisksInfo(TotalNumDrives).DriveType = DRIVE_REMOVABLE Then
            If RootPath = "A:\" Or RootPath = "B:\" Then
                'I think that there would not be 8-inch FD and 5-inch HD on updated PCs.
                DisksInfo(TotalNumDrives).DrivePath = "3.5 インチ FD"
            Else
                DisksInfo(TotalNumDrives).DrivePath = "リムーバブル　ディスク"
            End If
        End If
        If DisksInfo(TotalNumDrives).DriveType = DRIVE_REMOTE Then
            ' Repeats the lookup so that NetPath holds the remote name, such as \\server\share,
            ' for the label.
            Check_NetDrv(RootPath, NetPath)
            DisksInfo(TotalNumDrives).DrivePath = NetPath
        End If
        If DisksInfo(TotalNumDrives).DriveType = DRIVE_FIXED Then
            DisksInfo(TotalNumDrives).DrivePath = "ローカルディスク"
        End If
        If DisksInfo(TotalNumDrives).DriveType = DRIVE_CDROM Then
            DisksInfo(TotalNumDrives).DrivePath = "CD-ROM"
        End If
    End Sub

    ''' <summary>
    ''' Unlike GetDiskSpace: the type comes from GetDriveType alone, B:\ is forced to removable with
    ''' zero sizes and no query, existence is checked for every other type, and remote drives are
    ''' labelled through GetUniversalName.
    ''' </summary>
    Public Sub GetDiskSpace_Old(ByRef RootPath As [String])
        Dim Total, FreeS As Object, RAM As Double
        Dim result As Integer
        Dim InternalShareName, UniversalShareName, RemainingPath As String

        'Init local integers to unsigned integers
        Dim lpFreeBytesAvailableToCaller As ULong = CULng(0)
        Dim lpTotalNumberOfBytes As ULong = CULng(0)
        Dim lpTotalNumberOfFreeBytes As ULong = CULng(0)

        RootPath = UCase(RootPath)
        DisksInfo(TotalNumDrives).DriveLetter = RootPath
        If RootPath = "r:\" Or RootPath = "B:\" Then
            DisksInfo(TotalNumDrives).TotalBytes = 0
            DisksInfo(TotalNumDrives).FreeBytes = 0
            DisksInfo(TotalNumDrives).DriveType = DRIVE_REMOVABLE
        Else
            DisksInfo(TotalNumDrives).DriveType = GetDriveType(RootPath)
            Dim DriveInfoOK As Boolean
            DriveInfoOK = (System.IO.Directory.Exists(RootPath))
            If DriveInfoOK Then
                If Not (DisksInfo(TotalNumDrives).DriveType = DRIVE_CDROM) Then
                    result = (GetDiskFreeSpaceEx(RootPath, lpFreeBytesAvailableToCaller, lpTotalNumberOfBytes, lpTotalNumberOfFreeBytes))
                    If (result = 0) Then
                        DisksInfo(TotalNumDrives).TotalBytes = 0
                        DisksInfo(TotalNumDrives).FreeBytes = 0
                    Else
                        DisksInfo(TotalNumDrives).TotalBytes = Convert.ToInt64(lpTotalNumberOfBytes)
                        DisksInfo(TotalNumDrives).FreeBytes = Convert.ToInt64(lpFreeBytesAvailableToCaller)
                    End If
                Else
                    DisksInfo(TotalNumDrives).TotalBytes = 0
                    DisksInfo(TotalNumDrives).FreeBytes = 0
                End If
            Else
                DisksInfo(TotalNumDrives).TotalBytes = 0
                DisksInfo(TotalNumDrives).FreeBytes = 0
            End If
        End If
        DisksInfo(TotalNumDrives).DrivePath = ""
        DisksInfo(TotalNumDrives).UsedBytes = DisksInfo(TotalNumDrives).TotalBytes - DisksInfo(TotalNumDrives).FreeBytes

        DisksInfo(TotalNumDrives).StrFree = HFormat(DisksInfo(TotalNumDrives).FreeBytes, 1)
        Total = MyRound(DisksInfo(TotalNumDrives).TotalBytes, 1)
        FreeS = MyRound(DisksInfo(TotalNumDrives).FreeBytes, 1)
        RAM = Total - FreeS
        DisksInfo(TotalNumDrives).StrUsed = HFormat(RAM, 1)
        DisksInfo(TotalNumDrives).StrTotal = HFormat(DisksInfo(TotalNumDrives).TotalBytes, 1)
        If DisksInfo(TotalNumDrives).DriveType = DRIVE_REMOVABLE Then
            If RootPath = "A:\" Or RootPath = "B:\" Then
                'I think that there would not be 8-inch FD and 5-inch HD on updated PCs.
                DisksInfo(TotalNumDrives).DrivePath = "3.5 インチ FD"
            Else
                DisksInfo(TotalNumDrives).DrivePath = "リムーバブル　ディスク"
            End If
        End If
        If DisksInfo(TotalNumDrives).DriveType = DRIVE_REMOTE Then
            ' UniversalShareName stays empty if the lookup fails.
            GetUniversalName(RootPath.ToUpper, UniversalShareName, InternalShareName, RemainingPath)
            DisksInfo(TotalNumDrives).DrivePath = UniversalShareName
        End If
        If DisksInfo(TotalNumDrives).DriveType = DRIVE_FIXED Then
            DisksInfo(TotalNumDrives).DrivePath = "ローカルディスク"
        End If
        If DisksInfo(TotalNumDrives).DriveType = DRIVE_CDROM Then
            DisksInfo(TotalNumDrives).DrivePath = "CD-ROM"
        End If
    End Sub

    ''' <summary>
    ''' Returns roots in the form "X:\" each followed by a null, with one extra null at the end,
    ''' which is the format LoadDisksInfo and StripNulls expect.
    ''' </summary>
    Private Function GetDriveString() As String
        Dim DriveNum As Integer
        Dim retval As Integer
        Dim result As Integer
        Dim UniversalShareName As String
        Dim Temp As String
        Dim DLList As String

        DLList = ""
        For DriveNum = 0 To 25
            ' DriveNum 0 to 25 maps to "A" to "Z" through its character code.
            Temp = Chr(DriveNum + Asc("A"))
            retval = GetDriveType(Temp & ":\")
            result = 0
            Select Case retval
                ' Drive types 2 to 6 are kept as they are; the empty case leaves result at 0.
                Case 2, 3, 4, 5, 6
                ' Any other code, such as 0 unknown or 1 no root directory, is kept only when
                ' WNetGetConnection reports a connection for the letter.
                Case Else
                        Dim TDrv As String
                        result = 1
                        TDrv = Temp & ":"
                        If Check_NetDrv(TDrv, UniversalShareName) = 1 Then
                            result = 0
                        End If
            End Select
            If result = 0 Then
                DLList = DLList & Temp & ":\" & vbNullChar
            End If
           
        Next

        ' The closing null makes the remainder equal vbNullChar once the last root is stripped; an
        ' empty list is just this single null, so LoadDisksInfo runs no passes.
        DLList = DLList & vbNullChar
        GetDriveString = DLList
    End Function
    ''' <summary>
    ''' Returns 1 when the letter has a network connection and always sets NetPath to the remote
    ''' name text, which is empty when none was written.
    ''' </summary>
    Private Function Check_NetDrv(ByVal DrvLet As String, ByRef NetPath As String) As Integer
        Const BUFFERSIZE = 512
        Dim DrvName As String
        Dim ConnResult As Integer
        Dim ConnDrvName As String
        ' Only the first character is used, so "C", "C:" and "C:\" all query "C:".
        DrvName = Mid(DrvLet, 1, 1) & ":"
        Check_NetDrv = 0

        ' The string holds 1024 characters but the API is told 512, so it writes at most that
        ' many.
        ConnDrvName = Space$(1024)
        Try
            ConnResult = WNetGetConnection(DrvName, ConnDrvName, BUFFERSIZE)
        Catch ex As Exception
            ConnResult = ERROR_BAD_DEVICE
            ConnDrvName = ""
        End Try
        ' Success, more data and connection unavailable (a remembered mapping that is not
        ' currently connected) count as networked; every other code leaves 0.
        Select Case ConnResult
            Case ERROR_SUCCESS
                Check_NetDrv = 1
            Case ERROR_BAD_DEVICE, ERROR_NOT_CONNECTED
            Case ERROR_MORE_DATA
                Check_NetDrv = 1
            Case ERROR_CONNECTION_UNAVAIL
                Check_NetDrv = 1
            Case ERROR_NO_NETWORK, ERROR_EXTENDED_ERROR, ERROR_NO_NET_OR_BAD_PATH
        End Select
        Dim ConDrvTrim As String
        Dim s As String
        Dim y As Integer
        ' The API ends the name with a null followed by leftover padding, so the copy stops at the
        ' first null; a buffer still all spaces trims to an empty NetPath.
        ConDrvTrim = Trim(ConnDrvName)
        NetPath = ""
        For y = 1 To Len(ConDrvTrim)
            s = Mid(ConDrvTrim, y, 1)
            If s = vbNullChar Then
                Exit For
            Else
                NetPath = NetPath + s
            End If
        Next
    End Function
    ''' <summary>
    ''' Asks Windows for the root strings in a single call; it returns Nothing when the call reports
    ''' 0.
    ''' </summary>
    Private Function GetDriveString_old() As String
        Dim DLList As String
        ' Four characters per letter ("X:\" plus a null) is enough for all 26 letters.
        DLList = Space(26 * 4)
        If GetLogicalDriveStrings(Len(DLList), DLList) Then
            GetDriveString_old = Trim(DLList)
        End If

    End Function
    ''' <summary>
    ''' Splits at the first null: it returns the text before it and leaves startstr holding what
    ''' follows, so "C:\" nul "D:\" nul nul gives "C:\" and leaves "D:\" nul nul.
    ''' </summary>
    Private Function StripNulls(ByRef startstr As String) As String
        Dim pos As Integer
        pos = InStr(startstr, vbNullChar)
        ' With no null present it returns Nothing and leaves startstr unchanged.
        If pos Then
            StripNulls = Mid(startstr, 1, pos - 1)
            startstr = Mid(startstr, pos + 1, Len(startstr))
        End If
    End Function


    ''' <summary>
    ''' Returns True and the three parts of REMOTE_NAME_INFO for a path on a network drive; on any
    ''' failure it returns False with all three outputs empty.
    ''' </summary>
    Public Function GetUniversalName(ByVal Path As String, ByRef UniversalName As String, ByRef ConnectionName As String, ByRef RemainingPath As String) As Boolean
        Dim bufferlength As Int32
        Dim buffer As IntPtr
        Dim remotenameinfo As REMOTE_NAME_INFO
        Dim AllocateBuffer As Integer = 0

        UniversalName = ""
        ConnectionName = ""
        RemainingPath = ""

        bufferlength = 1024
        buffer = Marshal.AllocHGlobal(bufferlength)

        Dim retval As Integer = WNetGetUniversalName(Path, INFO_LEVEL.REMOTE_NAME_INFO_LEVEL, buffer, bufferlength)

        Do
            Select Case retval
                Case NO_ERROR
                    ' PtrToStructure copies the strings into managed strings, so the buffer can be
                    ' freed right after.
                    remotenameinfo = DirectCast(Marshal.PtrToStructure(buffer, GetType(REMOTE_NAME_INFO)), REMOTE_NAME_INFO)
                    UniversalName = remotenameinfo.lpUniversalName
                    ConnectionName = remotenameinfo.lpConnectionName
                    RemainingPath = remotenameinfo.lpRemainingPath
                    GetUniversalName = True
                    Marshal.FreeHGlobal(buffer)
                    Exit Do
                Case ERROR_MORE_DATA
                    ' The check happens before the increment, so after the first call there are at
                    ' most four reallocations (five calls in all); a fifth ERROR_MORE_DATA gives
                    ' False.
                    If AllocateBuffer > 3 Then
                        'We have already tried several times to reallocate the buffer
                        GetUniversalName = False
                        Marshal.FreeHGlobal(buffer)
                        Exit Do
                    End If
                    'increment the reallocate flag
                    AllocateBuffer += 1
                    'free up the allocated buffer memory
                    Marshal.FreeHGlobal(buffer)
                    'reuse bufferlength for the actual buffer length (in units of bytes)
                    buffer = Marshal.AllocHGlobal(bufferlength)
                    'retry with bigger buffer
                    retval = WNetGetUniversalName(Path, INFO_LEVEL.REMOTE_NAME_INFO_LEVEL, buffer, bufferlength)
                ' Every exit frees the buffer exactly once, whichever branch ends the loop.
                Case Else
                    GetUniversalName = False
                    Marshal.FreeHGlobal(buffer)
                    Exit Do
            End Select
        Loop
    End Function

    ''' <summary>
    ''' Valid indexes are 1 to GetNumOfDisks; slot 0 is never filled, and before LoadDisksInfo the
    ''' array is Nothing.
    ''' </summary>
    Public Function GetDiskInfo(ByRef ind As Short) As DriveInfo
        GetDiskInfo = DisksInfo(ind)
    End Function
    ''' <summary>
    ''' Counts the roots handled by the last LoadDisksInfo, including drives whose sizes were left
    ''' at 0.
    ''' </summary>
    Public Function GetNumOfDisks() As Short
        GetNumOfDisks = TotalNumDrives
    End Function

End Module
