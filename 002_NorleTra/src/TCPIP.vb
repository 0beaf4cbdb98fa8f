' Runs a line-based TCP conversation on a background thread, either as a client connecting to
' IPAddress and Port or as a listener accepting one incoming connection there, and reports
' everything through events carrying TCPIPEventParam. Each loop pass either reads one line or,
' when TransMode is 1, receives DownLoadFileSize raw bytes into DownLoadFileName, then filters the
' text through DecodeCharToString and raises Receive with it as Command. Handlers run
' synchronously on the worker thread and get the connection's StreamWriter, so they can reply or
' set the download fields before the next pass. A "Bye" line ends the loop, after which the worker
' closes the socket and aborts itself.
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.Text
Imports System.IO

''' <summary>
''' Payload of both events; Command is the filtered text, or an empty string for bookkeeping events,
''' and WriteStreem is Nothing when no connection exists.
''' </summary>
Public Class TCPIPEventParam
    Inherits System.EventArgs
    Public msg As String
    Public Command As String
    Public UQID As Integer
    Public Status As Integer
    Public WriteStreem As System.IO.StreamWriter
    Public TransBuf As String
End Class

Public Class TCPIP
    Public Event Receive(ByVal sender As Object, ByVal e As NorleTra.TCPIPEventParam)
    Public Event Listener(ByVal sender As Object, ByVal e As NorleTra.TCPIPEventParam)
    Dim Timer1 As System.Timers.Timer
    ''' <summary>
    ''' Handshake flag: StartReceive sets 0 and waits, and the worker sets 1 as its first step.
    ''' </summary>
    Dim Rev_Start As Integer
    Public Reve_thread As Thread
    ''' <summary>
    ''' Copied into UQID of every event this instance raises.
    ''' </summary>
    Public Params As Integer
    Public IPAddress As String
    Public Port As Integer
    Public SendTImeOut As Integer
    ''' <summary>
    ''' A value of 1 makes the next loop pass download a file instead of reading a line; the worker
    ''' resets it to 0 afterwards. It is checked only at the top of a pass, so a change waits for
    ''' the current read to return.
    ''' </summary>
    Public TransMode As Integer
    Public DownLoadFileName As String
    Public DownLoadFileSize As Integer

    ''' <summary>
    ''' Raised on the calling worker thread, so handlers finish before the loop goes on.
    ''' </summary>
    Public Sub SendEvent(ByVal Command As String, ByVal msg As String, ByVal WtStreem As StreamWriter)
        Dim e As NorleTra.TCPIPEventParam = New NorleTra.TCPIPEventParam
        e.msg = msg
        e.Command = Command
        e.UQID = Params
        e.WriteStreem = WtStreem
        RaiseEvent Receive(Me, e)
    End Sub

    Private Sub Init_n_StartReceive()
        Dim TcpClient As TcpClient = New TcpClient
        Dim Receive As Boolean
        Dim StWriter As IO.StreamWriter = Nothing
        ' Set before Connect, so StartReceive returns even while connecting blocks or fails.
        Rev_Start = 1
        Try
            TcpClient.SendTimeout = SendTImeOut
            TcpClient.Connect(IPAddress, Port)
            Dim reader As IO.StreamReader = New IO.StreamReader(TcpClient.GetStream())
            StWriter = New IO.StreamWriter(TcpClient.GetStream())
            Receive = True
            Do
                Thread.Sleep(1)
                Dim Buf As String
                If TransMode = 1 Then
                    ' Status 0 becomes "FileRecive"; any other status becomes "FileReciveErr", and
                    ' that text then passes through the normal event path.
                    Dim Status As Integer = GetFile(TcpClient, DownLoadFileName, DownLoadFileSize)
                    Select Case Status
                        Case 0 : Buf = "FileRecive"
                        Case 1 : Buf = "FileReciveErr"
                        Case Else : Buf = "FileReciveErr"
                    End Select
                    ' Reset before msg is built, so a file pass always reports [0].
                    TransMode = 0
                Else
                    Buf = ReadLine(TcpClient.GetStream())
                End If
                If Buf.Length > 0 Then
                    ' Whole seconds of TickCount; e.g. 123456 ms and "Hello" give "123:Hello[0]".
                    Dim msg As String = CStr(Environment.TickCount \ 1000) + ":"
                    Dim Str1 As String = DecodeCharToString(Buf.ToCharArray, Buf.Length)
                    msg = msg + Str1 + "[" + CStr(TransMode) + "]"
                    SendEvent(Str1, msg, StWriter)
                    If Str1 = "Bye" Then
                        Receive = False
                    End If
                End If
                ' Raised on every pass, even when nothing was read.
                SendEvent("", "ループエンド", StWriter)
            Loop While (Receive)
            reader.Close()
        Catch
        Finally
            ' Reached after "Bye" and after any exception, which the empty Catch swallows.
            TcpClient.Close()
            SendEvent("", "監視スレッド終了", StWriter)
            System.Threading.Thread.CurrentThread.Abort()
        End Try
    End Sub

    ''' <summary>
    ''' Keeps characters from space to Chr(128) and drops line feeds; any other character replaces
    ''' the whole result with "Error". E.g. "Bye" plus LF gives "Bye", while "OK" plus CR gives
    ''' "Error".
    ''' </summary>
    Private Function DecodeCharToString(ByVal Buffer() As Char, ByVal bytesTotal As Object) As String
        Dim ReturnString As String
        Dim intCount As Short
        Dim abytByte(bytesTotal - 1) As Byte

        For intCount = 0 To bytesTotal - 1
            abytByte(intCount) = CByte(AscW(Buffer(intCount)) And &HFF)
        Next intCount
        'return string (to screen and for return)
        ReturnString = ""
        For intCount = 0 To bytesTotal - 1
            'If ASCII value and is in range
            If (Buffer(intCount) >= " "c And Buffer(intCount) <= Chr(128)) Then
                'Add char to the return string.
                ReturnString = ReturnString & Buffer(intCount)
            ElseIf Buffer(intCount) <> ControlChars.Lf Then
                ReturnString = "Error"
                GoTo lp1
            End If
        Next intCount
lp1:
        DecodeCharToString = ReturnString
    End Function

    ''' <summary>
    ''' Returns 0 once exactly FileSize bytes are written, and 1 when deletion fails for a reason
    ''' other than a missing file, when the stream ends early, or when a file operation fails.
    ''' </summary>
    Private Function GetFile(ByVal TcpClient As TcpClient, ByVal FileName As String, ByVal FileSize As Integer) As Integer
        On Error GoTo L0
        Kill(FileName)
        GoTo L1
' Error 53 (file not found) just means there was nothing to delete, so processing continues.
L0:     If Err().Number <> 53 Then GetFile = 1 : Exit Function
L1:     Dim RecData((2048 + 1)) As Byte
        Dim ValData() As Byte
        Dim ReadCnt As Integer
        Dim TotalCnt As Integer = 0
        Dim Fno As Integer = FreeFile()
        ' A failed read or write closes the file and gives 1; -1 first ends the handling of Kill's
        ' error 53, so that L2 takes them.
        On Error GoTo -1
        On Error GoTo L2
        FileOpen(Fno, FileName, OpenMode.Binary, OpenAccess.Write)
        Do While (TotalCnt < FileSize)
            ' Never asks for more than remains, so bytes after the file stay on the stream; e.g.
            ' 5000 bytes arrive in reads of at most 2048, 2048 and 904.
            ReadCnt = TcpClient.GetStream().Read(RecData, 0, Math.Min(2048, FileSize - TotalCnt))
            ' Zero bytes means the peer closed the connection before the file was complete.
            If ReadCnt <= 0 Then
                FileClose(Fno)
                Return 1
            End If
            ' Sized to the bytes actually received, so FilePut writes no stale buffer content.
            ReDim ValData((CInt(ReadCnt) - 1))
            TotalCnt = TotalCnt + ReadCnt
            Array.Copy(RecData, ValData, ReadCnt)
            FilePut(Fno, ValData)
        Loop
        FileClose(Fno)
        Return 0
L2:     FileClose(Fno)
        Return 1
    End Function


    Public Sub SendEvent_Lis(ByVal Command As String, ByVal msg As String, ByVal WtStreem As StreamWriter)
        Dim e As NorleTra.TCPIPEventParam = New NorleTra.TCPIPEventParam
        e.msg = msg
        e.Command = Command
        e.UQID = Params
        e.WriteStreem = WtStreem
        RaiseEvent Listener(Me, e)
    End Sub

    ''' <summary>
    ''' Data lines go through Receive as in client mode, while connection lifecycle events (ErrorIP,
    ''' ErrorListenerStart, Connect, EndListener) go through Listener.
    ''' </summary>
    Private Sub Init_n_Listener()
        Dim TcpClient As TcpClient = New TcpClient
        Dim Receive As Boolean
        Dim StWriter As IO.StreamWriter = Nothing
        Dim Ip As System.Net.IPAddress
        Dim Listener As TcpListener
        Try
            ' Only the first resolved address is bound.
            Ip = System.Net.Dns.Resolve(IPAddress).AddressList(0)
        Catch ex As Exception
            ' Ip stays Nothing here, so the TcpListener constructor below throws and the thread
            ' ends with ErrorListenerStart.
            Call SendEvent_Lis("ErrorIP", "IPアドレスが解決出来ませんでした:" & IPAddress, Nothing)
        End Try
        Try
            Listener = New TcpListener(Ip, Port)
            Listener.Start()
        Catch ex As Exception
            Call SendEvent_Lis("ErrorListenerStart", "リスナーがスタート出来ませんでした:" & IPAddress, Nothing)
            System.Threading.Thread.CurrentThread.Abort()
        End Try
        ' Blocks until one client connects; no further connections are accepted.
        TcpClient = Listener.AcceptTcpClient()
        Dim reader As IO.StreamReader = New IO.StreamReader(TcpClient.GetStream())
        Dim Writer As IO.StreamWriter = New IO.StreamWriter(TcpClient.GetStream())
        ' Handlers receive the writer here, before any data has been read.
        Call SendEvent_Lis("Connect", "", Writer)
        Try
            TcpClient.SendTimeout = SendTImeOut
            StWriter = Writer
            Receive = True
            Do
                Thread.Sleep(1)
                Dim Buf As String
                If TransMode = 1 Then
                    Dim Status As Integer = GetFile(TcpClient, DownLoadFileName, DownLoadFileSize)
                    Select Case Status
                        Case 0 : Buf = "FileRecive"
                        Case 1 : Buf = "FileReciveErr"
                        Case Else : Buf = "FileReciveErr"
                    End Select
                    TransMode = 0
                Else
                    Buf = ReadLine(TcpClient.GetStream())
                End If

                If Buf.Length > 0 Then
                    Dim msg As String = CStr(Environment.TickCount \ 1000) + ":"
                    Dim Str1 As String = DecodeCharToString(Buf.ToCharArray, Buf.Length)
                    msg = msg + Str1 + "[" + CStr(TransMode) + "]"
                    SendEvent(Str1, msg, StWriter)
                    If Str1 = "Bye" Then
                        Receive = False
                    End If
                End If
                SendEvent("", "ループエンド", StWriter)
            Loop While (Receive)
            reader.Close()
        Catch
        Finally
            TcpClient.Close()
            ' StWriter is the same writer handed out with the Connect event.
            SendEvent_Lis("EndListener", "リスナースレッド終了", StWriter)
            Listener.Stop()
            System.Threading.Thread.CurrentThread.Abort()
        End Try

    End Sub


    ''' <summary>
    ''' Waits until the worker thread has begun, but not until it has connected.
    ''' </summary>
    Public Function StartReceive()
        Reve_thread = New Thread(AddressOf Me.Init_n_StartReceive)
        Reve_thread.IsBackground = True
        ' Cleared before Start so the worker's 1 cannot be overwritten afterwards.
        Rev_Start = 0
        Reve_thread.Start()
        ' Pumps UI messages until the worker has started and set Rev_Start to 1.
        Do While Rev_Start = 0
            Application.DoEvents()
        Loop
    End Function

    ''' <summary>
    ''' Reve_thread is Nothing until StartReceive has run.
    ''' </summary>
    Public Function AbortReceive()
        Reve_thread.Abort()
    End Function

    Public Function IsRevALive() As Boolean
        IsRevALive = Reve_thread.IsAlive
    End Function

    Public Lis_thread As Thread
    Public Function StartListener()
        ' Unlike StartReceive, returns at once without waiting for the thread.
        Lis_thread = New Thread(AddressOf Me.Init_n_Listener)
        Lis_thread.IsBackground = True
        Lis_thread.Start()
    End Function

    Public Function AbortListener()
        Lis_thread.Abort()
    End Function

End Class
