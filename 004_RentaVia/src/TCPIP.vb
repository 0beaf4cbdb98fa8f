' Runs one TCP session on a background thread, either as a client that connects to IPAddress:Port
' (StartReceive) or as a server that accepts a single connection there (StartListener). Both loops
' read text lines, or, while TransMode is 1, a raw file of DownLoadFileSize bytes into
' DownLoadFileName. They raise Receive for each result along with the stream writer, so handlers
' can reply. TransMode is shared with the caller: setting it to 1 makes the next pass receive a
' file, and the loop resets it to 0. A decoded line of "Bye" ends the loop, closes the connection
' and aborts the thread.
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.IO
Imports System.Threading

Public Class TCPIP
    ''処理終了タイマー
    Private Timer1 As System.Timers.Timer
    '定数
    Const LogNum As Integer = 4
    Public Event Receive(ByVal sender As Object, ByVal e As TCPIPEventParam)

    Public Reve_thread As Thread    'スレッド１
    Public Params As Integer
    Public IPAddress As String
    Public Port As Integer
    Public SendTImeOut As Integer
    Public TransMode As Integer
    Public DownLoadFileName As String
    Public DownLoadFileSize As Integer

    ''' <summary>
    ''' Packs the command, the message and the reply writer into a TCPIPEventParam tagged with
    ''' Params as UQID. It then raises Receive, so handlers run synchronously on the worker thread.
    ''' </summary>
    Sub SendEvent(ByVal Command As String, ByVal msg As String, ByVal WtStreem As StreamWriter)
        Dim Ep As New TCPIPEventParam
        Ep.msg = msg
        Ep.Command = Command
        Ep.UQID = Params
        Ep.WriteStreem = WtStreem
        RaiseEvent Receive(Me, Ep)
    End Sub

    Private Sub Init_n_StartReceive()
        '送受信スタート
        Dim bTcpClient As New TcpClient
        Dim rdString As String
        Dim sdString As String
        Dim isNotEnd As Boolean
        Dim aThread As Thread
        Dim stmWriter As StreamWriter
        Dim stmReader As StreamReader
        Dim stream As StreamReader
        Dim Writer As StreamWriter

        Try
            bTcpClient.SendTimeout = SendTImeOut '送信のタイムアウト設定
            bTcpClient.Connect(IPAddress, Port)
            Call LogManagement.WriteLog(LogNum, "接続開始" + IPAddress + ":" + Port.ToString + " TimeOut=" + SendTImeOut.ToString)
            '読み込み、書き込み用ストリーム
            stmReader = New StreamReader(bTcpClient.GetStream())
            stmWriter = New StreamWriter(bTcpClient.GetStream())
            stream = stmReader
            Writer = stmWriter
            isNotEnd = True
            Do
                Thread.Sleep(1)
                ' TransMode is read once per pass, so a change made by another thread while
                ' ReadLine is waiting takes effect only on the next pass.
                If TransMode = 1 Then
                    'mode01.受信モード：ファイル受信モード
                    Select Case GetFile(bTcpClient, DownLoadFileName, DownLoadFileSize)
                        Case 0 'OK
                            rdString = "FileRecive"
                        Case 1
                            rdString = "FileReciveErr"
                        Case Else
                            rdString = "FileReciveErr"
                    End Select
                    ' Reset before the result is formatted, so the "[...]" suffix of a file result
                    ' always shows 0.
                    TransMode = 0
                Else
                    'mode00.受信モード：通常テキスト受信モード
                    rdString = ReadLine(bTcpClient.GetStream())
                End If
                If rdString.Length > 0 Then
                    ' With TickCount 123456 and the line "Bye", sdString becomes "123:Bye[0]". The
                    ' command is the decoded text, so a rejected line arrives with the command
                    ' "Error".
                    sdString = (Environment.TickCount \ 1000) & ":"
                    Dim Cbuffer As String = DecodeCharToString(rdString.ToCharArray, rdString.Length)
                    sdString = sdString & Cbuffer & "[" & TransMode & "]"
                    SendEvent(Cbuffer, sdString, Writer)
                    If Cbuffer = "Bye" Then
                        isNotEnd = False
                    End If
                End If
                ' Raised on every pass with an empty command, even when nothing was read.
                SendEvent("", "ループエンド", Writer)
            Loop While isNotEnd
            stmReader.Close()
        Catch ex As Exception
            Call LogManagement.WriteLog(LogNum, "接続エラー" + IPAddress + ":" + Port.ToString + ex.Message & "- Err:" & ex.StackTrace)
        Finally
            ' Runs on success and failure alike. Writer is still Nothing if Connect failed, so the
            ' final event can carry no writer, and the thread then aborts itself.
            bTcpClient.Close()
            SendEvent("", "監視スレッド終了", Writer)
            aThread = Thread.CurrentThread
            aThread.Abort()
        End Try

    End Sub

    ''' <summary>
    ''' Keeps characters from space up to Chr(&amp;H80) inclusive and drops line feeds. Any other
    ''' character, such as a tab or CR, replaces the whole result with "Error". So "Bye" &amp; vbLf
    ''' gives "Bye", while "A" &amp; vbTab gives "Error". bytesTotal must not exceed the length of
    ''' Buffer.
    ''' </summary>
    Private Function DecodeCharToString(ByVal Buffer() As Char, ByVal bytesTotal As Object) As String
        Dim Bytes(bytesTotal - 1) As Byte
        Dim Index As Short, IBuffer As String
        For Index = 0 To bytesTotal - 1
            Bytes(Index) = AscW(Buffer(Index)) And &HFF
        Next Index
        IBuffer = ""
        For Index = 0 To bytesTotal - 1
            If (Buffer(Index) >= " "c And Buffer(Index) _
            <= Chr(&H80)) Then
                IBuffer = IBuffer & Buffer(Index)
            Else
                If Buffer(Index) = ControlChars.Lf Then
                Else
                    IBuffer = "Error"
                    Exit For
                End If
            End If
        Next Index
        DecodeCharToString = IBuffer
    End Function

    ''' <summary>
    ''' Returns 0 once exactly FileSize bytes are written, and 1 if the old file can't be deleted,
    ''' writing fails or the stream ends early. A FileSize of 0 skips the loop and leaves an empty
    ''' file.
    ''' </summary>
    Private Function GetFile(ByVal TcpClient As TcpClient, ByVal FileName As String, ByVal FileSize As Integer) As Integer
        Dim bytes As Integer
        Dim RcvData(2048) As Byte
        Dim SndData() As Byte
        Dim TotalByte As Integer
        Dim FileNumber As Integer

        'ファイルが存在する場合は消してから落とそう
        On Error GoTo GetFile_Err
        Kill(FileName)
        GoTo GetFile_End
GetFile_Err:
        ' Error 53 is file not found, which only means there is nothing to delete, so control
        ' falls through to the download.
        If Err.Number <> 53 Then
            Return 1
        End If
GetFile_End:
        TotalByte = 0
        FileNumber = FreeFile()
        ' A failed read or write closes the file and gives 1; -1 first ends the handling of Kill's
        ' error 53, so that GetFile_Close takes them.
        On Error GoTo -1
        On Error GoTo GetFile_Close
        FileOpen(FileNumber, FileName, OpenMode.Binary, OpenAccess.Write)
        ' For a FileSize of 5000 the reads ask for 2048, 2048 and 904 bytes, fewer if the stream
        ' delivers less per call.
        Do While TotalByte < FileSize
            '受信データは2048Byteごと（ファイルの後のデータは読まない）
            bytes = TcpClient.GetStream.Read(RcvData, 0, Math.Min(2048, FileSize - TotalByte))
            If bytes <= 0 Then
                FileClose(FileNumber)
                Return 1
            End If
            ' Sized to the bytes actually read, so the unfilled tail of RcvData is never written
            ' to the file.
            ReDim SndData(bytes - 1)
            TotalByte = TotalByte + bytes
            Array.Copy(RcvData, SndData, bytes)
            FilePut(FileNumber, SndData)
        Loop
        FileClose(FileNumber)
        Return 0
GetFile_Close:
        FileClose(FileNumber)
        Return 1
    End Function

    Public Event Listener(ByVal sender As Object, ByVal e As TCPIPEventParam)
    Sub SendEvent_Lis(ByVal Command As String, ByVal msg As String, ByVal WtStreem As StreamWriter)
        Dim Ep As New TCPIPEventParam
        Ep.msg = msg
        Ep.Command = Command
        Ep.UQID = Params
        Ep.WriteStreem = WtStreem
        RaiseEvent Listener(Me, Ep)
    End Sub
    Public Lis_thread As Thread    'スレッド１

    Private Sub Init_n_Listener()
        'listen スタート
        Dim txtEncoding As System.Text.Encoding = System.Text.Encoding.UTF8
        Dim iPadd As System.Net.IPAddress
        Dim tcplis As TcpListener
        Dim lTcpClient As New TcpClient
        Dim isNotEnd As Boolean
        Dim aThread As Thread

        Dim stmWriter As StreamWriter
        Dim stmReader As StreamReader
        Dim rdString As String
        Dim sdString As String
        Dim stream As StreamReader
        Dim Writer As StreamWriter

        Try
            ' Takes the first resolved address. If resolution fails, iPadd stays Nothing, so
            ' creating the TcpListener below throws and the second Catch ends the thread.
            iPadd = System.Net.Dns.Resolve(IPAddress).AddressList(0)
        Catch ex As Exception
            SendEvent_Lis("ErrorIP", "IPアドレスが解決出来ませんでした:" + IPAddress, Nothing)
        End Try

        Try
            tcplis = New TcpListener(iPadd, Port)
            tcplis.Start()
        Catch ex As Exception
            SendEvent_Lis("ErrorListenerStart", "リスナーがスタート出来ませんでした:" + IPAddress, Nothing)
            aThread = Thread.CurrentThread
            aThread.Abort()
        End Try

        ' Blocks until a client connects. Only this one client is served before the listener is
        ' stopped.
        lTcpClient = tcplis.AcceptTcpClient()

        '読み込み、書き込み用ストリーム
        stmReader = New StreamReader(lTcpClient.GetStream())
        stmWriter = New StreamWriter(lTcpClient.GetStream())
        ' Connect goes out through the Listener event, with the writer, before the read loop.
        ' Lines and file results then come through Receive, as in the client loop.
        SendEvent_Lis("Connect", "", stmWriter)

        Try
            lTcpClient.SendTimeout = SendTImeOut '送信のタイムアウト設定

            stream = stmReader
            Writer = stmWriter
            isNotEnd = True
            Do
                Thread.Sleep(1)
                If TransMode = 1 Then
                    'mode01.受信モード：ファイル受信モード
                    Select Case GetFile(lTcpClient, DownLoadFileName, DownLoadFileSize)
                        Case 0
                            rdString = "FileRecive"
                        Case 1
                            rdString = "FileReciveErr"
                        Case Else
                            rdString = "FileReciveErr"
                    End Select
                    TransMode = 0
                Else
                    'mode00.受信モード：通常テキスト受信モード
                    rdString = ReadLine(lTcpClient.GetStream())
                End If
                If rdString.Length > 0 Then
                    sdString = (Environment.TickCount \ 1000) & ":"
                    Dim Cbuffer As String = DecodeCharToString(rdString.ToCharArray, rdString.Length)
                    sdString = sdString & Cbuffer & "[" & TransMode & "]"
                    SendEvent(Cbuffer, sdString, Writer)
                    If Cbuffer = "Bye" Then
                        isNotEnd = False
                    End If
                End If
                SendEvent("", "ループエンド", Writer)
            Loop While isNotEnd
            stmReader.Close()
        Catch ex As Exception

        Finally
            ' Errors in the loop end it without logging. The client is closed and EndListener
            ' raised before the listener stops and the thread aborts itself.
            lTcpClient.Close()
            SendEvent_Lis("EndListener", "リスナースレッド終了", Writer)
            tcplis.Stop()

            aThread = Thread.CurrentThread
            aThread.Abort()
        End Try
    End Sub

    Public Function StartReceive()
        ' A background thread, so a session that is still running doesn't keep the process alive.
        Reve_thread = New Thread(New ThreadStart(AddressOf Init_n_StartReceive))
        Reve_thread.IsBackground = True
        Reve_thread.Start()

    End Function

    Public Function AbortReceive()
        ' Reve_thread is Nothing until StartReceive has run.
        Reve_thread.Abort()
    End Function

    Public Function StartListener()
        Lis_thread = New Thread(New ThreadStart(AddressOf Init_n_Listener))
        Lis_thread.IsBackground = True
        Lis_thread.Start()

    End Function
    Public Function AbortListener()
        ' Lis_thread is Nothing until StartListener has run.
        Lis_thread.Abort()
    End Function

End Class
