Imports System
Imports System.Text
Imports System.Runtime.InteropServices
Imports System.Diagnostics

Public Class ExtModComm

    Private Declare Function SendMessage Lib "User32.dll" Alias "SendMessageA" _
                                    (ByVal hwnd As IntPtr, ByVal wMsg As Integer, _
                                     ByVal wParam As Integer, ByVal lParam As Integer) As Integer

    Private Declare Function EnumWindows Lib "user32" _
     (ByVal lpEnumFunc As EnumerateWindowsCallback, ByVal lParam As Integer) As Integer

    Private Declare Auto Function GetWindowText Lib "user32" ( _
        ByVal hWnd As IntPtr, _
        ByVal lpString As StringBuilder, _
        ByVal nMaxCount As Integer) As Integer

    Private Declare Function IsWindowVisible Lib "user32" (ByVal hWnd As IntPtr) As Integer

    Private Declare Auto Function GetWindowThreadProcessId Lib "user32" ( _
        ByVal hWnd As IntPtr, ByRef lpdwProcessId As Integer) As Integer

    ''' <summary>
    ''' Shared fields carry data into the EnumWindows callback, which gets only a handle and lParam
    ''' 0: SearchExternMod fills ProIDs and WinCaption and clears ExhWnd, and EnumerateWindows sets
    ''' ExhWnd on a match.
    ''' </summary>
    Private Delegate Function EnumerateWindowsCallback(ByVal hWnd As IntPtr, ByVal lParam As Integer) As Integer
    Private Shared ProIDs As New List(Of Integer)
    Private Shared WinCaption As String
    Private Shared ExhWnd As IntPtr
    Const LogNum As Integer = 1


    ''' <summary>
    ''' Sends message &amp;H111 with Cmd as wParam and Param as lParam to the window SearchExternMod
    ''' finds; returns -1 when none is found, otherwise 0 whatever SendMessage returns.
    ''' </summary>
    Public Shared Function SendCommandExtMod(ByVal Cmd As Integer, ByVal Param As Integer) As Integer
        Dim hWnd As IntPtr
        'ターゲットウインドウを検索する
        hWnd = SearchExternMod("CryptSet", "持ち出し禁止")

        If hWnd.ToInt32 = 0 Then
            Return -1
        End If

        SendMessage(hWnd, &H111, Cmd, Param)
        Return 0
    End Function


    ''' <summary>
    ''' Two passes: a process snapshot collects the IDs of processes whose exe name contains
    ''' ModName, ignoring case; then all top-level windows are enumerated for one titled exactly
    ''' WCaption and owned by a collected ID. Returns IntPtr.Zero when the snapshot fails or nothing
    ''' matches.
    ''' </summary>
    Public Shared Function SearchExternMod(ByVal ModName As String, ByVal WCaption As String) As IntPtr
        Dim result As Integer
        Dim MainWnd As IntPtr
        Dim hWnd As Integer

        Dim FileName As String

        '   第２引数に「プロセスの一覧を提供する」値を指定して呼び出し
        Dim hProcessSnap As Integer = CreateToolhelp32Snapshot(TH32CS_SNAPPROCESS, 0)

        If hProcessSnap <> 0 Then

            '   「PROCESSENTRY32」構造体を定義する
            Dim uProcess As PROCESSENTRY32
            '   使用する前にdwSize要素を初期化しておかないとエラーになる
            uProcess.dwSize = Len(uProcess)
            ProIDs.Clear()

            '   システムの最初のプロセスに関する情報を取得する
            result = Process32First(hProcessSnap, uProcess)

            '   システムの次のプロセスを取得できる間、ループする
            While (result <> 0)

                WriteLog(LogNum, uProcess.szExeFile & " PID=" & uProcess.th32ProcessID.ToString)

                FileName = StrZToStr(uProcess.szExeFile)

                ' プロセス名に合致する場所を捜す
                If InStr(1, UCase(FileName), UCase(ModName), _
                    CompareMethod.Binary) > 0 Then

                    ProIDs.Add(uProcess.th32ProcessID)
                    WriteLog(LogNum, "Hit " & uProcess.szExeFile & " PID=" & uProcess.th32ProcessID.ToString)
                    Try
                        ' This main-window handle is only logged, with 1234 logged when the lookup
                        ' fails; the returned handle comes from the window enumeration.
                        Using hProc As System.Diagnostics.Process = System.Diagnostics.Process.GetProcessById(uProcess.th32ProcessID)
                            MainWnd = hProc.MainWindowHandle
                            hWnd = MainWnd.ToInt32
                        End Using
                    Catch ex As Exception
                        hWnd = 1234
                    End Try
                    WriteLog(LogNum, "hWnd=" & hWnd.ToString)

                End If
                'プロセスの場合
                result = Process32Next(hProcessSnap, uProcess)
            End While

            CloseHandle(hProcessSnap)
            WinCaption = WCaption
            ExhWnd = 0
            EnumWinMain()
            Return (ExhWnd)
        Else
            Return IntPtr.Zero
        End If

    End Function

    ''' <summary>
    ''' Reads up to 4096 title characters and the owning process ID. Returning nonzero keeps
    ''' EnumWindows going over every window, so with several matches the last one enumerated is
    ''' kept.
    ''' </summary>
    Public Shared Function EnumerateWindows(ByVal hWnd As IntPtr, ByVal lParam As Integer) As Integer
        Dim windowClass As New StringBuilder(4096)
        Dim tProcessID As Integer

        GetWindowText(hWnd, windowClass, 4096)
        GetWindowThreadProcessId(hWnd, tProcessID)

        WriteLog(LogNum, "Title=" & windowClass.ToString & " PID=" & tProcessID.ToString)

        If ProIDs.Contains(tProcessID) And WinCaption = windowClass.ToString Then
            WriteLog(LogNum, "HIT Title=" & windowClass.ToString & _
                                " PID=" & tProcessID.ToString & _
                                " hWnd=" & hWnd.ToInt32)
            ExhWnd = hWnd
        End If
        Return (-1)
    End Function

    ''' <summary>
    ''' EnumWindows runs the callback for each window before returning, so ExhWnd is final once this
    ''' returns.
    ''' </summary>
    Public Shared Sub EnumWinMain()
        EnumWindows(AddressOf EnumerateWindows, 0)
    End Sub


End Class
