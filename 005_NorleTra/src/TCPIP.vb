Option Explicit On
Imports System.Net
Imports System.Net.Sockets
Imports System.IO
Imports System.Threading

''' <summary>
''' Event data for Listener and Receive handlers: Command carries the decoded received text or an
''' event name, and msg a status or timestamped text. UQID carries the owner's Params value, and
''' WriteStreem is a writer on the same connection so a handler can reply.
''' </summary>
Public Class TCPIPEventParam : Inherits System.EventArgs
    Public msg, Command As String, UQID, Status As Integer
    Public WriteStreem As StreamWriter
    Public TransBuf As String
End Class

Public Class TCPIP

    ''' <summary>
    ''' Listener reports the listening side's connection events (ErrorIP, ErrorListenerStart,
    ''' Connect, EndListener). Receive reports received data and per-pass ticks for both the client
    ''' thread and the listener thread.
    ''' </summary>
    Public Event Listener(ByVal sender As Object, ByVal e As TCPIPEventParam)   'イベント宣言
    Public Event Receive(ByVal sender As Object, ByVal e As TCPIPEventParam)   'イベント宣言
    Private Timer1 As System.Timers.Timer

    ''' <summary>
    ''' Set to 1 by the receive thread as its first act; StartReceive waits for that change.
    ''' </summary>
    Dim Rev_Start As Integer    'レシーブスレッドスタートフラグ
    Public Reve_thread As Threading.Thread      'スレッド
    Public Params As Integer    'Event時にTAGとしてともに渡される

    Public IPAddress As String
    Public Port As Integer
    ''' <summary>
    ''' Applied to the TcpClient's SendTimeout, in milliseconds.
    ''' </summary>
    Public SendTImeOut As Integer

    ''' <summary>
    ''' When 1, the next loop pass of either thread reads a raw file of DownLoadFileSize bytes into
    ''' DownLoadFileName instead of a text line, then drops back to 0. It is checked on every pass,
    ''' so it can be set from an event handler.
    ''' </summary>
    Public TransMode As Integer
    Public DownLoadFileName As String
    Public DownLoadFileSize As Integer

    ''' <summary>
    ''' Raises Receive on the calling thread, which for the loops below is the background thread,
    ''' not the UI thread.
    ''' </summary>
    Public Sub SendEvent(ByVal Command As String, ByVal msg As String, ByVal WtStreem As StreamWriter) 'デリゲートを呼び出す
        Dim param As New TCPIPEventParam
        param.msg = msg
        param.Command = Command
        param.UQID = Params
        param.WriteStreem = WtStreem  'パラメータにこのサブを呼び出したクラスを渡す。
        RaiseEvent Receive(Me, param) 'イベント発生
    End Sub

    ''' <summary>
    ''' Body of the receive thread: connects to IPAddress and Port, then loops reading lines or
    ''' files until "Bye" arrives or an error occurs. Receive is raised for each item received and
    ''' after each pass.
    ''' </summary>
    Private Sub Init_n_StartReceive()
        Dim retCode As String
        Dim receiveStr As String
        Dim receiveChar As String
        Dim loopFlg As Boolean
        Dim tcpClinet As New TcpClient()
        Dim m_thread As System.Threading.Thread                                     '自身のスレッド取得用
        Dim SReader As System.IO.StreamReader   '受信用ストリーム
        Dim SWriter As System.IO.StreamWriter   '送信用ストリーム
        Rev_Start = 1

        Try
            Try
                tcpClinet.SendTimeout = SendTImeOut
                tcpClinet.Connect(IPAddress, Port)
                SReader = New System.IO.StreamReader(tcpClinet.GetStream)
                SWriter = New System.IO.StreamWriter(tcpClinet.GetStream)

                loopFlg = True
                Do
                    ' The 1 ms sleep yields between passes.
                    System.Threading.Thread.Sleep(1)
                    If TransMode = 1 Then
                        Select Case GetFile(tcpClinet, DownLoadFileName, DownLoadFileSize)
                            Case 0 : receiveStr = "FileRecive"
                            Case 1 : receiveStr = "FileReciveErr"
                            Case Else : receiveStr = "FileReciveErr"
                        End Select
                        TransMode = 0
                    Else
                        receiveStr = ReadLine(tcpClinet.GetStream())                 '受信処理
                    End If
                    If receiveStr.Length > 0 Then
                        ' With TickCount at 123456 ms and decoded text Hello, this builds
                        ' "123:Hello[0]". TransMode is already 0 here after a file transfer, so
                        ' file results also show [0].
                        retCode = (System.Environment.TickCount \ 1000) & ":"
                        receiveChar = DecodeCharToString(receiveStr.ToCharArray(), receiveStr.Length)
                        retCode = retCode & receiveChar & "[" & TransMode & "]"
                        ' The decoded text becomes Command, so handlers can switch on it.
                        SendEvent(receiveChar, retCode, SWriter)
                        If receiveChar = "Bye" Then                                 '"Bye"を受信したらスレッド終了
                            loopFlg = False
                        End If
                    End If
                    ' Raised after every pass, with or without data, and carries the writer.
                    SendEvent("", "ループエンド", SWriter)
                Loop While loopFlg

                SReader.Close()

            Catch
            End Try
        Finally
            ' Any exception ends the loop silently through the empty Catch. The Finally then
            ' closes the socket, signals the end through Receive and aborts this thread.
            tcpClinet.Close()
            SendEvent("", "監視スレッド終了", SWriter)
            m_thread = System.Threading.Thread.CurrentThread                        '自身のスレッドを取得
            m_thread.Abort()                                                        'スレッド終了
        End Try
    End Sub

    ''' <summary>
    ''' Receives exactly FileSize bytes from the connection into FileName. Returns 0 on success, or
    ''' 1 if the old file cannot be deleted, the file cannot be written, or the peer closes early.
    ''' </summary>
    Private Function GetFile(ByVal TcpClient As System.Net.Sockets.TcpClient, ByVal FileName As String, ByVal FileSize As Integer) As Integer
        Dim Rcount As Integer       '読込んだバイト数
        Dim receiveBuf() As Byte
        Dim receiveAll() As Byte
        Dim ReadByte As Integer
        Dim nFiles As Integer

        On Error GoTo ErrVoid
        ' Error 53 (file not found) from Kill only means there was no previous file to remove; any
        ' other error returns 1.
        Kill(FileName)
        GoTo EndErrVoid
ErrVoid:
        If Err.Number <> 53 Then
            Return 1
        End If
EndErrVoid:
        ReDim receiveBuf(2048)
        Rcount = 0

        nFiles = FreeFile()
        ' A failed read or write closes the file and gives 1; -1 first ends the handling of Kill's
        ' error 53, so that ErrClose takes them.
        On Error GoTo -1
        On Error GoTo ErrClose
        FileOpen(nFiles, FileName, OpenMode.Binary, OpenAccess.Write)
        ' Each read asks for at most the bytes still missing, so with FileSize 5000 it requests up
        ' to 2048, 2048, then 904, and leaves data sent after the file unread. A FileSize of 0 or
        ' less creates an empty file and returns 0.
        Do While Rcount < FileSize '指定サイズに達するまでデータを受信する
            'データを受信する（ファイルの後のデータは読まない）
            ReadByte = TcpClient.GetStream().Read(receiveBuf, 0, Math.Min(2048, FileSize - Rcount))
            ' A read of 0 means the peer closed the connection before the full size arrived.
            If ReadByte <= 0 Then
                FileClose(nFiles)
                Return 1
            End If
            ' Only the bytes actually read are copied into an array of exactly that size, because
            ' FilePut writes the whole array.
            ReDim receiveAll(ReadByte - 1)
            '受信したバイト数を足す
            Rcount = Rcount + ReadByte
            'まだ必要なデータは続いているか調べる
            System.Array.Copy(receiveBuf, receiveAll, ReadByte)
            FilePut(nFiles, receiveAll)
        Loop
        FileClose(nFiles)
        Return 0
ErrClose:
        FileClose(nFiles)
        Return 1
    End Function

    ''' <summary>
    ''' Filters received text: characters from space up to Chr(128) are kept, line feeds are
    ''' dropped, and any other character turns the whole result into "Error". For example, "Bye"
    ''' plus LF gives "Bye", while a tab or CR anywhere gives "Error".
    ''' </summary>
    Private Function DecodeCharToString(ByVal Buffer() As Char, ByVal bytesTotal As Object) As String
        Dim msg As String
        Dim ChIndex As Int16    '受信文字数:0スタート
        Dim Ch_msg() As Byte

        ReDim Ch_msg(bytesTotal - 1)
        For ChIndex = 0 To bytesTotal - 1
            Ch_msg(ChIndex) = AscW(Buffer(ChIndex)) And &HFF
        Next
        msg = ""
        For ChIndex = 0 To bytesTotal - 1 '受信コードの選択
            If (Buffer(ChIndex) >= " "c) And (Buffer(ChIndex) <= Chr(128)) Then
                msg = msg & Buffer(ChIndex)
            ElseIf Buffer(ChIndex) = ControlChars.Lf Then
            Else
                msg = "Error"
                Exit For
            End If
        Next
        Return (msg)
    End Function

    ''' <summary>
    ''' Same as SendEvent but raises Listener; used for the listening side's status events.
    ''' </summary>
    Public Sub SendEvent_Lis(ByVal Command As String, ByVal msg As String, ByVal WtStreem As StreamWriter) 'デリゲートを呼び出す
        Dim param As New TCPIPEventParam
        param.msg = msg
        param.Command = Command
        param.UQID = Params
        param.WriteStreem = WtStreem  'パラメータにこのサブを呼び出したクラスを渡す。
        RaiseEvent Listener(Me, param) 'イベント発生
    End Sub

    ''' <summary>
    ''' Thread that runs Init_n_Listener, created by StartListener.
    ''' </summary>
    Public Lis_thread As System.Threading.Thread      'スレッド

    ''' <summary>
    ''' Body of the listener thread: resolves IPAddress, listens on Port and accepts a single
    ''' client. It then runs the same read loop as Init_n_StartReceive, with data events still
    ''' raised through Receive.
    ''' </summary>
    Private Sub Init_n_Listener()
        Dim retCode As String
        Dim receiveStr As String
        Dim receiveChar As String
        Dim loopFlg As Boolean
        Dim tcpLis As TcpListener
        Dim ListerThread As Threading.Thread
        Dim tcpClinet As New TcpClient()
        Dim m_thread As System.Threading.Thread                                     '自身のスレッド取得用
        Dim SReader As System.IO.StreamReader   '受信用ストリーム
        Dim SWriter As System.IO.StreamWriter   '送信用ストリーム
        Dim ListenerIPAddress As System.Net.IPAddress
        Dim txtEncoding As System.Text.Encoding = System.Text.Encoding.UTF8 'エンコーディングの指定

        Try
            ' Only the first resolved address is used. If resolution fails, ListenerIPAddress
            ' stays unset, so the listener creation below also fails and reports
            ' ErrorListenerStart.
            ListenerIPAddress = Dns.Resolve(IPAddress).AddressList(0)
        Catch ex As Exception
            SendEvent_Lis("ErrorIP", "IPアドレスが解決出来ませんでした:" & IPAddress, Nothing)
        End Try
        Try
            tcpLis = New TcpListener(ListenerIPAddress, Port)  'TcpListenerオブジェクトを作成する
            tcpLis.Start()
        Catch ex As Exception
            SendEvent_Lis("ErrorListenerStart", "リスナーがスタート出来ませんでした:" & IPAddress, Nothing)
            ListerThread = Threading.Thread.CurrentThread
            ' Aborting here stops the thread before AcceptTcpClient is reached.
            ListerThread.Abort()
        End Try
        ' Blocks until a client connects; only this one connection is served before the thread
        ' ends.
        tcpClinet = tcpLis.AcceptTcpClient()

        SReader = New System.IO.StreamReader(tcpClinet.GetStream)
        SWriter = New System.IO.StreamWriter(tcpClinet.GetStream)
        ' Connect hands the writer to Listener handlers so they can send to the new client.
        SendEvent_Lis("Connect", "", SWriter)
        Try
            Try
                tcpClinet.SendTimeout = SendTImeOut
                SReader = SReader
                SWriter = SWriter

                loopFlg = True
                Do
                    System.Threading.Thread.Sleep(1)
                    If TransMode = 1 Then
                        Select Case GetFile(tcpClinet, DownLoadFileName, DownLoadFileSize)
                            Case 0 : receiveStr = "FileRecive"
                            Case 1 : receiveStr = "FileReciveErr"
                            Case Else : receiveStr = "FileReciveErr"
                        End Select
                        TransMode = 0
                    Else
                        receiveStr = ReadLine(tcpClinet.GetStream())                 '受信処理
                    End If
                    If receiveStr.Length > 0 Then
                        retCode = (System.Environment.TickCount \ 1000) & ":"
                        receiveChar = DecodeCharToString(receiveStr.ToCharArray(), receiveStr.Length)
                        retCode = retCode & receiveChar & "[" & TransMode & "]"
                        SendEvent(receiveChar, retCode, SWriter)
                        If receiveChar = "Bye" Then                                 '"Bye"を受信したらスレッド終了
                            loopFlg = False
                        End If
                    End If
                    SendEvent("", "ループエンド", SWriter)
                Loop While loopFlg

                SReader.Close()

            Catch
            End Try
        Finally
            tcpClinet.Close()

            ' Once the loop ends or fails, EndListener is raised and the listener is stopped, so
            ' another StartListener call is needed to accept a new client.
            SendEvent_Lis("EndListener", "リスナースレッド終了", SWriter)
            tcpLis.Stop()
            m_thread = System.Threading.Thread.CurrentThread                        '自身のスレッドを取得
            m_thread.Abort()                                                        'スレッド終了
        End Try
    End Sub

    ''' <summary>
    ''' Starts the client thread and pumps Windows messages until the thread sets Rev_Start to 1.
    ''' The caller therefore returns only after the thread has begun, though the connection may not
    ''' yet exist. Background status lets the process exit while the thread is still running.
    ''' </summary>
    Public Function StartReceive()
        Reve_thread = New System.Threading.Thread(New System.Threading.ThreadStart(AddressOf Init_n_StartReceive))  'スレッドを生成
        Reve_thread.IsBackground = True                                                                             'メインスレッドが終了すると破棄する
        Rev_Start = 0
        Reve_thread.Start()                                             'スレッドの開始

        ' スレッドが開始する(Rev_Start = 1)まで待つ
        While Rev_Start = 0
            System.Windows.Forms.Application.DoEvents()
        End While
    End Function
    ''' <summary>
    ''' AbortReceive and IsRevALive need StartReceive to have run first, since Reve_thread is only
    ''' created there.
    ''' </summary>
    Public Function AbortReceive()
        Reve_thread.Abort()
    End Function
    Public Function IsRevALive() As Boolean
        IsRevALive = Reve_thread.IsAlive()
    End Function
    ''' <summary>
    ''' Unlike StartReceive, returns without waiting for the thread to begin.
    ''' </summary>
    Public Function StartListener()
        Lis_thread = New System.Threading.Thread(New System.Threading.ThreadStart(AddressOf Init_n_Listener))  'スレッドを生成
        Lis_thread.IsBackground = True                                                                             'メインスレッドが終了すると破棄する
        Lis_thread.Start() 'スレッドの開始
    End Function
    Public Function AbortListener()
        Lis_thread.Abort()
    End Function

End Class
