' Commands reach the device-control process through a window lookup: SearchExternMod records the
' IDs of processes with a given name and the caption wanted, then EnumWinMain makes EnumWindows
' call EnumerateWindows for every top-level window. That callback stores a window whose owning
' process is in the list and whose title matches exactly. SendCommandExtMod then posts the command
' to that handle. Because the list, caption and result live in shared fields, searches must not
' overlap.
Option Strict Off
Option Explicit On 

Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Math

''' <summary>
''' Finds the external control module's window and sends it commands. The enumeration callback reads
''' ProIDs and WinCaption from shared fields that are set just before EnumWindows runs.
''' </summary>
Public Class ExtModComm
    Private Declare Function SendMessage Lib "User32.dll" Alias "SendMessageA" (ByVal hwnd As IntPtr, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
    Private Shared ProIDs As New List(Of Integer)
    Private Shared WinCaption As String
    Private Shared ExhWnd As IntPtr

    '**************************************************************************
    '外部制御電子部に機器を制御させるコマンドを送る
    '引数:Cmd:コマンド　Param:パラメータ
    '戻り値:成功ならば０が返る
    '**************************************************************************
    Public Shared Function SendCommandExtMod(ByVal Cmd As Integer, ByVal Param As Integer) As Integer
        Dim hWnd As IntPtr

        hWnd = SearchExternMod("DevCtl", "持ち出し禁止")

        ' A zero handle means no window matched, so nothing is sent.
        If hWnd.ToInt32 = 0 Then
            Return -1
        End If

        ' SendMessage waits until the target window handles the message, but its reply is
        ' discarded, so a return of 0 only means a window was found.
        SendMessage(hWnd, &H7743, Cmd, Param)

        Return 0

    End Function

    '********************************
    '外部制御モジュールのハンドルを検索
    'ModName:モジュール名称
    'WCaption：ウインドウキャプション(ヘッドライン)
    '戻り値:検索結果(エラーは0)
    '********************************
    Public Shared Function SearchExternMod(ByVal ModName As String, ByVal WCaption As String) As IntPtr
        Dim prs() As Process
        Dim cnt As Integer
        Dim UB As Integer

        prs = Process.GetProcessesByName(ModName)

        Try
            ' UB stays -1 when no process exists, so the loop below adds nothing and no window can
            ' match.
            UB = UBound(prs)
        Catch E1 As Exception
            UB = -1
        End Try

        Dim Strs As String
        Strs = ""

        ' Every process of that name is kept: any of them may own the window.
        ProIDs.Clear()
        For cnt = 0 To UB
            ProIDs.Add(prs(cnt).Id)
        Next cnt


        WinCaption = WCaption
        ' Cleared so that a failed search returns zero rather than the handle from the previous
        ' call.
        ExhWnd = 0

        EnumWinMain()

        Return ExhWnd

    End Function

    '**************************************************************************
    '各子ウインドウのハンドルを調べる
    '引数:hWnd:
    '**************************************************************************
    Public Shared Function EnumerateWindows(ByVal hWnd As IntPtr, ByVal lParam As Integer) As Integer
        ' String バッファの用意
        Dim s As New System.Text.StringBuilder(4096)
        ' Window Text の取得
        GetWindowText(hWnd, s, 4096)

        '同一のプロセスＩＤかどうか
        Dim pid As Int32
        ' pid receives the window's owning process ID through its ByRef parameter.
        GetWindowThreadProcessId(hWnd, pid)

        ' And evaluates both tests; only an exact, whole-title match counts.
        If ProIDs.Contains(pid) And WinCaption = s.ToString Then
            ExhWnd = hWnd
        End If
        ' A nonzero return keeps EnumWindows going, so if several windows match, the last one
        ' enumerated is kept.
        Return -1
    End Function

    Public Shared Sub EnumWinMain()
        Dim Callback As EnumerateWindowsCallback
        ' EnumWindows runs synchronously, so this local delegate stays alive for as long as the
        ' callbacks need it.
        Callback = New EnumerateWindowsCallback(AddressOf EnumerateWindows)

        '対策:EnumWindowsコールバック関数化と`このモジュール名のフルパスpath＋関数名´を指定+(必要な場合、第２パラメータにlParamを指定すること)
        EnumWindows(Callback, 0)

    End Sub

    ' アンマネージド関数の宣言
    Private Declare Function EnumWindows Lib "user32" _
    (ByVal lpEnumFunc As EnumerateWindowsCallback, _
     ByVal lParam As Integer) As Integer
    ' lpEnumFunc のデリゲート宣言
    Private Delegate Function EnumerateWindowsCallback( _
    ByVal hWnd As IntPtr, _
    ByVal lParam As Integer) As Integer

    ''' <summary>
    ''' Auto marshals the title text with the platform character set; titles longer than the
    ''' 4096-character buffer are cut off and so cannot match.
    ''' </summary>
    Private Declare Auto Function GetWindowText Lib "user32" _
        (ByVal hWnd As IntPtr, _
         ByVal lpString As System.Text.StringBuilder, _
         ByVal nMaxCount As Integer) _
        As Integer
    Private Declare Function IsWindowVisible Lib "user32" (ByVal hWnd As IntPtr) As Integer

    'ウインドウのコントローラハンドルを調べる
    Private Declare Auto Function GetWindowThreadProcessId Lib "user32" Alias "GetWindowThreadProcessId" (ByVal hWnd As IntPtr, ByRef lpdwProcessId As Integer) As Integer

End Class
