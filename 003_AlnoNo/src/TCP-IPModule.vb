' Runs one TCP connection on a background thread, either as a client that connects out
' (StartReceive) or as a server that accepts a single incoming client (StartListener). Both
' threads run the same loop: they read one text line or, when TransMode is 1, a file of fixed
' size. The data is filtered through DecodeCharToString, and Receive is raised with the text, a
' timestamped message and a writer for replies. The setup fields must be filled before the thread
' starts, because the thread reads them directly. The loop ends on "Bye" or on an error, after
' which a closing event is raised and the thread aborts itself.
Option Explicit On

Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Public Class TCPIP
    'Tcp_Class用イベント
    'リスナーのイベント
    Public Event Listener(ByVal sender As Object, ByVal e As TCPIPEventParam)
    Public Event Receive(ByVal sender As Object, ByVal e As TCPIPEventParam)

    Private Timer1 As System.Timers.Timer

    'Tcp_Class用スレッド モジュールと同じパターンです。
    'クラス
    Public Reve_thread As System.Threading.Thread

    'setup メンバー初期化後スレッドを使って受信処理を開始します。
    Public Params As Integer
    ''' <summary>
    ''' The worker thread reads these without locking. It also writes TransMode back to 0 after a
    ''' file read, so a caller sets TransMode to 1 together with the download fields to have the
    ''' next read taken as a file.
    ''' </summary>
    Public IPAddress As String
    Public Port As Integer
    Public SendTImeOut As Integer
    Public TransMode As Integer 'テキスト通信時"0" ファイル転送時"1"
    Public DownLoadFileName As String 'ファイル転送時の保存ファイル名
    Public DownLoadFileSize As Integer 'ファイル転送時のサイズ

    'Tcp_Class用スレッド モジュールと同じパターンです。
    'リスナー
    Public Lis_thread As System.Threading.Thread

    'SendEventプロシージャー内か、または強制的にコールされるプロシジャー内で
    'イベントをコールします。（上記のシグニチャを渡します）
    Public Sub SendEvent(ByVal Command As String, ByVal msg As String, ByVal WtStreem As System.IO.StreamWriter)
        ' Packs the arguments, with Params as UQID, into a new TCPIPEventParam and raises Receive
        ' on the calling thread. For the two loops that is the worker thread, not the UI thread.
        Dim e As TCPIPEventParam 'イベントに渡すイベントパラメーター

        'DLの場合を想定したクラスですから...
        e = New TCPIPEventParam
        e.msg = msg
        e.Command = Command
        e.UQID = Params
        e.WriteStreem = WtStreem

        '右記の書体に変えたことでイベントJOINされていないときのエラーを無視する
        RaiseEvent Receive(Me, e)
    End Sub

    '受信スレッドのメソッドです。
    Private Sub Init_n_StartReceive()
        'イベントパラメーターに使用する汎用バッファー
        'VB2005 TCP-IP用バッファー
        Dim TransBuf As String
        Dim TcpClient As New TcpClient
        Dim ctThread As System.Threading.Thread
        Dim Reader1 As System.IO.StreamReader
        Dim Dt As String
        Dim LoopFlag As Boolean 'TCP-IP通信ループ回数用
        Dim ReveBuf As String
        Dim InStreem As System.IO.StreamReader
        Dim WtStreem As System.IO.StreamWriter

        Try
            '接続

            TcpClient.SendTimeout = SendTImeOut

            ' Connect blocks this thread. On failure control goes to Finally, which raises the end
            ' event with a Nothing writer and aborts the thread.
            TcpClient.Connect(IPAddress, Port)
            Reader1 = New System.IO.StreamReader(TcpClient.GetStream())
            WtStreem = New System.IO.StreamWriter(TcpClient.GetStream())


            InStreem = Reader1

            LoopFlag = True
            Do

                System.Threading.Thread.Sleep(1)
                ' A file read takes exactly DownLoadFileSize bytes from the raw stream and turns
                ' its outcome into the text FileRecive or FileReciveErr, which then goes down the
                ' same text path. TransMode is reset to 0 so the next pass reads a line again.
                If TransMode = 1 Then
                    'ファイル処理エリア
                    Select Case (GetFile(TcpClient, DownLoadFileName, DownLoadFileSize))
                        Case 0
                            Dt = "FileRecive"
                        Case 1
                            Dt = "FileReciveErr"
                        Case Else
                            Dt = "FileReciveErr"
                    End Select
                    '戻す必要がある
                    TransMode = 0

                Else
                    'テキスト処理エリア
                    Dt = ReadLine(TcpClient.GetStream()) '1行分受信
                End If

                ' An empty read raises no data event, but the loop-end event below still fires on
                ' each pass.
                If Dt.Length > 0 Then
                    ' TickCount is integer-divided down to seconds. For example, a tick count of
                    ' 123456 with the line "Hello" gives "123:Hello[0]". The mode is always shown
                    ' as 0 here, because a file read has already reset it.
                    TransBuf = (System.Environment.TickCount \ 1000) & ":"
                    ReveBuf = DecodeCharToString(Dt.ToCharArray(), Dt.Length)
                    TransBuf = TransBuf & ReveBuf & "[" & TransMode & "]"
                    SendEvent(ReveBuf, TransBuf, WtStreem)

                    ' Only an exact "Bye", compared after filtering, ends the loop.
                    If ReveBuf = "Bye" Then
                        LoopFlag = False
                    End If
                End If
                '受信スレッドがUI化している場合はfalseにしないとアプリケーションイベントに永遠に
                'スレッドがかかってしまう
                SendEvent("", "ループエンド", WtStreem)
            Loop Until LoopFlag = False
            Reader1.Close()

        Catch e As Exception
        Finally
            ' The empty Catch sends every exception here as well, so handlers always get the end
            ' event before the thread aborts itself.
            TcpClient.Close()
            SendEvent("", "監視スレッド終了", WtStreem)
            ctThread = System.Threading.Thread.CurrentThread
            ctThread.Abort() ' 自身のスレッドを abort
        End Try

    End Sub

    ''' <summary>
    ''' Keeps characters from space up to Chr(128) and drops line feeds. Any other character, such
    ''' as a tab or carriage return, replaces the whole result with "Error". For example, "ab"
    ''' followed by vbLf gives "ab", while "a" &amp; vbTab &amp; "b" gives "Error".
    ''' </summary>
    Private Function DecodeCharToString(ByVal Buffer() As Char, ByVal bytesTotal As Integer) As String
        Dim TestBuf(bytesTotal - 1) As Byte
        Dim Cnt As Short
        Dim ResultStr As String

        For Cnt = 0 To (bytesTotal - 1)
            TestBuf(Cnt) = AscW(Buffer(Cnt)) And &HFF
        Next

        ResultStr = ""
        '制御文字コード(Code:1行目)と表示可能文字コード(Code:2行目)を含み続けるか
        For Cnt = 0 To (bytesTotal - 1)
            If Buffer(Cnt) >= " "c And Buffer(Cnt) <= Chr(128) Then
                ResultStr = ResultStr & Buffer(Cnt)
            ElseIf Buffer(Cnt) <> Chr(10) Then
                ResultStr = "Error"
                Exit For
            End If
        Next
        DecodeCharToString = ResultStr
    End Function

    ''' <summary>
    ''' Deletes any existing file first. Error 53 (file not found) is tolerated, and any other
    ''' delete error returns 1. Returns 1 if the stream ends early or fails, leaving a partial file.
    ''' </summary>
    Private Function GetFile(ByVal TcpClient As TcpClient, ByVal FileName As String, ByVal FileSize As Integer) As Integer
        Dim DLBuf() As Byte
        Dim NaibuBytes As Integer
        Dim DlBufIdx As Integer
        Dim GetBuf(2048) As Byte
        Dim DtIdx As Integer
        Dim WSTotalSize As Integer

        On Error GoTo NODELETE_NF
        Kill(FileName)
        GoTo DOWNLOAD
NODELETE_NF:    If Err.Number <> 53 Then
            GetFile = &H1
            Exit Function
        End If
DOWNLOAD:
        'オープン
        DlBufIdx = FreeFile()
        WSTotalSize = 0
        ' A failed read or write closes the file and gives 1; -1 first ends the handling of Kill's
        ' error 53, so that DOWNLOADERR takes them.
        On Error GoTo -1
        On Error GoTo DOWNLOADERR
        FileOpen(DlBufIdx, FileName, OpenMode.Binary, OpenAccess.Write)

        Do While WSTotalSize < FileSize
            ' Each read asks for at most 2048 bytes and never more than what remains, so bytes
            ' after FileSize stay in the stream for the next line read. For example, a FileSize of
            ' 5000 reads 2048, 2048, then 904.
            NaibuBytes = TcpClient.GetStream().Read(GetBuf, 0, Math.Min(2048, FileSize - WSTotalSize))
            If NaibuBytes <= 0 Then
                FileClose(DlBufIdx)
                GetFile = &H1
                Exit Function
            End If
            ' DLBuf is sized to the bytes just read, so FilePut writes only the received data and
            ' none of the older contents of GetBuf.
            ReDim DLBuf(NaibuBytes - 1)
            WSTotalSize = WSTotalSize + NaibuBytes
            Array.Copy(GetBuf, DLBuf, NaibuBytes)
            FilePut(DlBufIdx, DLBuf)
        Loop

        FileClose(DlBufIdx)
        GetFile = 0
        Exit Function
DOWNLOADERR:
        FileClose(DlBufIdx)
        GetFile = &H1
    End Function

    'ターゲット:全てのクライアント
    'リスナーから一発目に発行されたイベント
    Public Sub SendEvent_Lis(ByVal Command As String, ByVal msg As String, ByVal WtStreem As System.IO.StreamWriter)
        ' Same packing as SendEvent, but raises Listener. It carries the connect, setup-error and
        ' end notices, while received data still goes out through Receive.
        Dim e As TCPIPEventParam 'イベントに渡すイベントパラメーター

        'DLの場合を想定したクラスですから...
        e = New TCPIPEventParam
        e.msg = msg
        e.Command = Command
        e.UQID = Params
        e.WriteStreem = WtStreem

        '右記の書体に変えたことでイベントJOINされていないときのエラーを無視する
        RaiseEvent Listener(Me, e)
    End Sub

    '受信スレッドのメソッドです。
    Private Sub Init_n_Listener()
        'イベントパラメーターに使用する汎用バッファー
        'VB2005 TCP-IP用バッファー
        Dim TransBuf As String
        Dim TcpClient As TcpClient
        Dim ctThread As System.Threading.Thread
        Dim Reader1 As System.IO.StreamReader
        Dim Dt As String
        Dim LoopFlag As Boolean 'TCP-IP通信ループ回数用
        Dim ReveBuf As String
        Dim InStreem As System.IO.StreamReader
        Dim WtStreem As System.IO.StreamWriter
        Dim IPAddr As System.Net.IPAddress

        Dim Listener As System.Net.Sockets.TcpListener

        '文字列をBYTE配列に変換したい時に使用します。
        With System.Text.Encoding.UTF8

        End With


        '例外が発生する可能性のある処理を記述します。
        '文字列(ローカルアドレスを利用してエンドポイントを作成

        TcpClient = New TcpClient

        Try

            ' Only the first resolved address is used. On failure ErrorIP is raised and setup
            ' continues with IPAddr unset, so the listener step below fails and reports as well.
            IPAddr = System.Net.Dns.Resolve(IPAddress).AddressList(0)

        Catch e As Exception
            SendEvent_Lis("ErrorIP", "IPアドレスが解決出来ませんでした:" & IPAddress, Nothing)
        End Try

        Try
            Listener = New System.Net.Sockets.TcpListener(IPAddr, Port)
            Listener.Start()

        Catch e As Exception
            SendEvent_Lis("ErrorListenerStart", "リスナーがスタート出来ませんでした:" & IPAddress, Nothing)
            ' The thread aborts itself on a start failure, so the code below runs only with a
            ' started listener.
            ctThread = System.Threading.Thread.CurrentThread
            ctThread.Abort() ' 自身のスレッドを abort
        End Try


        ' Blocks until one client connects. Only this one connection is served, and the listener
        ' is stopped when the loop ends.
        TcpClient = Listener.AcceptTcpClient()

        Reader1 = New System.IO.StreamReader(TcpClient.GetStream())
        WtStreem = New System.IO.StreamWriter(TcpClient.GetStream())
        ' The Connect event passes the writer so handlers can reply before any data arrives.
        SendEvent_Lis("Connect", "", WtStreem)

        '常時ループ

        Try

            LoopFlag = True
            TcpClient.SendTimeout = SendTImeOut


            InStreem = Reader1
            Do

                System.Threading.Thread.Sleep(1)
                If TransMode = 1 Then
                    'ファイル処理エリア
                    Select Case GetFile(TcpClient, DownLoadFileName, DownLoadFileSize)
                        Case 0
                            Dt = "FileRecive"
                        Case 1
                            Dt = "FileReciveErr"
                        Case Else
                            Dt = "FileReciveErr"
                    End Select
                    '戻す必要がある
                    TransMode = 0

                Else
                    'テキスト処理エリア
                    Dt = ReadLine(TcpClient.GetStream()) '1行分受信
                End If

                If Dt.Length > 0 Then
                    TransBuf = (Environment.TickCount \ 1000) & ":"
                    ReveBuf = DecodeCharToString(Dt.ToCharArray(), Dt.Length)
                    TransBuf = TransBuf & ReveBuf & "[" & TransMode & "]"
                    SendEvent(ReveBuf, TransBuf, WtStreem)


                    If ReveBuf = "Bye" Then
                        LoopFlag = False
                    End If
                End If
                SendEvent("", "ループエンド", WtStreem)
                '受信スレッドがUI化している場合はfalseにしないとアプリケーションイベントに永遠に
                'スレッドがかかってしまう

            Loop Until LoopFlag = False

            Reader1.Close()
        Catch e As Exception

        Finally
            ' Reached on "Bye" and on any exception. The client is closed, EndListener is raised,
            ' the listener is stopped, and then the thread aborts itself.
            TcpClient.Close()
            SendEvent_Lis("EndListener", "リスナースレッド終了", WtStreem)
            Listener.Stop()
            ctThread = System.Threading.Thread.CurrentThread
            ctThread.Abort() ' 自身のスレッドを abort
        End Try

    End Sub

    ''' <summary>
    ''' Each call starts a new thread and overwrites Reve_thread. IsBackground lets the process exit
    ''' while this thread is blocked on the network.
    ''' </summary>
    Public Function StartReceive()
        'Reve_Threadはモジュール扱い
        Reve_thread = New System.Threading.Thread(CType(AddressOf Init_n_StartReceive, System.Threading.ThreadStart))
        'バックグラウンドでアプリケーションから独立して動作することも出来ます。
        Reve_thread.IsBackground = True
        Reve_thread.Start()
    End Function

    Public Function AbortReceive()
        ' Acts on the thread from the last StartReceive, and Reve_thread is Nothing if none was
        ' started.
        Reve_thread.Abort()
    End Function

    Public Function StartListener()
        'Lis_threadはモジュール扱い
        Lis_thread = New System.Threading.Thread(CType(AddressOf Init_n_Listener, System.Threading.ThreadStart))
        'バックグラウンドでアプリケーションから独立して動作することも出来ます。
        Lis_thread.IsBackground = True
        Lis_thread.Start()
    End Function

    Public Function AbortListener()
        ' Acts on the thread from the last StartListener, and Lis_thread is Nothing if none was
        ' started.
        Lis_thread.Abort()
    End Function
End Class
