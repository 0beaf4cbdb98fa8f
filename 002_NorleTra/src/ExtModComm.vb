' Finds a helper program's window and sends it a command. SendCommandExtMod calls SearchExternMod,
' which snapshots the process list and collects the IDs of processes whose executable name
' contains the module name. It then stores the wanted caption and runs EnumWinMain, so the
' EnumerateWindows callback can pick a window owned by one of those processes whose title matches
' exactly. The result travels through the shared fields, so they must be filled before enumeration
' starts.
Imports System.Runtime.InteropServices.Marshal
Imports System.Text

Public Class ExtModComm
    Private Shared ProIDs As New List(Of Integer)
    Private Shared WinCaption As String
    ''' <summary>
    ''' Written by EnumerateWindows and reset to zero before each enumeration, so a handle from an
    ''' earlier search is not returned.
    ''' </summary>
    Private Shared ExhWnd As IntPtr
    Private Const LogNum As Integer = 1

    ' メッセージ送信 引数省略不可
    Private Declare Function SendMessage Lib "User32.dll" Alias "SendMessageA" _
        (ByVal hwnd As IntPtr, ByVal wMsg As Integer, _
            ByVal wParam As Integer, ByVal lParam As Integer) As Integer
    ' 列挙ウィンドウコールバック関数
    Private Delegate Function EnumerateWindowsCallback _
    (ByVal hWnd As IntPtr, ByVal lParam As Integer) As Integer

    ' API関数の宣言
    Private Declare Function EnumWindows Lib "user32" _
        (ByVal lpEnumFunc As EnumerateWindowsCallback, _
         ByVal lParam As Integer) As Integer
    Private Declare Auto Function GetWindowText Lib "user32" _
        (ByVal hWnd As IntPtr, ByVal lpString As StringBuilder,
         ByVal nMaxCount As Integer) As Integer
    Private Declare Function IsWindowVisible Lib "user32" _
        (ByVal hWnd As IntPtr) As Integer
    Private Declare Auto Function GetWindowThreadProcessId Lib "user32" _
        (ByVal hWnd As IntPtr, ByRef lpdwProcessId As Integer) As Integer
    ' 拡張モジュールへのコマンド送信
    Public Shared Function SendCommandExtMod(ByVal Cmd As Integer, ByVal Param As Integer) As Integer
        Dim hWnd As IntPtr
        ' 拡張モジュールのウインドウ検索
        hWnd = SearchExternMod("CryptSet", "持ち出し禁止")
        ' A zero handle means that no window matched or that the snapshot failed; either way the
        ' caller gets -1.
        If hWnd.ToInt32 = 0 Then
            Return -1
        End If
        ' &H111 is WM_COMMAND, with Cmd as wParam and Param as lParam; the reply is ignored.
        SendMessage(hWnd, &H111, Cmd, Param)
        Return 0
    End Function
    ' EXEの指定と特定のタイトルバーを操作するための機能
    Public Shared Function SearchExternMod(ByVal ModName As String, ByVal WCaption As String) As IntPtr

        Dim Handle As Integer
        Dim PrcEnt As klib.PROCESSENTRY32
        Dim TaskName As String
        Dim Ret As Integer
        Handle = klib.CreateToolhelp32Snapshot(klib.TH32CS_SNAPPROCESS, 0)
        ' If the snapshot fails, the function returns a zero IntPtr and no windows are enumerated.
        If Handle = 0 Then Exit Function
        ' Process32First needs dwSize set to the structure size before the first call.
        PrcEnt.dwSize = Len(PrcEnt)
        ProIDs.Clear()
        Ret = klib.Process32First(Handle, PrcEnt)
        Do While Ret <> 0
            LogManagement.WriteLog(ExtModComm.LogNum, PrcEnt.szExeFile & " PID=" & PrcEnt.th32ProcessID.ToString)
            TaskName = klib.StrZToStr(PrcEnt.szExeFile)
            ' 子プロセスも取れる模様
            If InStr(1, UCase(TaskName), UCase(ModName)) > 0 Then
                ProIDs.Add(PrcEnt.th32ProcessID)
                LogManagement.WriteLog(ExtModComm.LogNum, "Hit " & PrcEnt.szExeFile & " PID=" & PrcEnt.th32ProcessID.ToString)
                ' ウインドウハンドルの取り出し
                Dim hWnd As Integer
                Dim Excep As Exception
                Try
                    ' This handle is only logged; the value returned comes from window enumeration
                    ' instead.
                    Using Prc As Process = Process.GetProcessById(PrcEnt.th32ProcessID)
                        hWnd = Prc.MainWindowHandle.ToInt32
                    End Using
                Catch ex As Exception
                    Excep = ex
                    hWnd = 1234
                End Try
                LogManagement.WriteLog(ExtModComm.LogNum, "hWnd=" & hWnd.ToString)
            End If
            Ret = klib.Process32Next(Handle, PrcEnt)
        Loop
        klib.CloseHandle(Handle)
        WinCaption = WCaption
        ExhWnd = 0
        EnumWinMain()
        SearchExternMod = ExhWnd
    End Function

    ' コールバック関数 hWnd：有効なウインドウのハンドル
    Public Shared Function EnumerateWindows(ByVal hWnd As IntPtr, ByVal lParam As Integer) As Integer
        Dim StrTitle As New StringBuilder(4096)
        Dim pid As Integer
        GetWindowText(hWnd, StrTitle, 4096)
        GetWindowThreadProcessId(hWnd, pid)
        LogManagement.WriteLog(ExtModComm.LogNum, "Title=" & StrTitle.ToString & " PID=" & pid.ToString)
        ' Both the owning PID and the exact title must match; because every window is visited, the
        ' last match wins.
        If ProIDs.Contains(pid) And WinCaption = StrTitle.ToString Then
            LogManagement.WriteLog(LogNum, "HIT Title=" & StrTitle.ToString & " PID=" & pid.ToString & " hWnd=" & hWnd.ToInt32())
            ExhWnd = hWnd
        End If
        ' True converts to -1, which is nonzero, so EnumWindows continues through all top-level
        ' windows.
        Return True
    End Function

    ' ウィンドウ列挙メイン
    Public Shared Sub EnumWinMain()
        ' ウィンドウの列挙を開始 
        EnumWindows(AddressOf EnumerateWindows, 0)
    End Sub

End Class
