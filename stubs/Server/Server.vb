' Stand-in for the management server, which is not part of this code. It prints every line it
' receives ("<- line") and sends ("-> line").
'   Server.exe <port> [<folder>]        serves on 127.0.0.1:<port>: greets each client with Hallo,
'                                       answers the agents' lines as the real server would, and
'                                       sends each file of <folder> on WatchDocUpdate.
'   Server.exe -client <host> <port>    connects to an agent's listener and sends the lines it reads
'                                       from standard input; "FILE <path>" offers that file through
'                                       the FileInfo handshake.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

''' <summary>
''' Main gives each accepted connection its own background thread and Session, so several agents can
''' talk to it at once. Print locks so that lines from concurrent sessions reach standard output
''' whole, which is what the tests collect. In client mode a second thread reads the replies, and a
''' FILE upload's bytes go only after "WatchDocFile info recieved" arrives, waited for at most ten
''' seconds.
''' </summary>
Module Server
    Private ReadOnly Out As New Object

    Sub Main(ByVal Args As String())
        If Args(0) = "-client" Then
            Client(Args(1), CInt(Args(2)))
            Return
        End If
        Dim Folder As String = If(Args.Length > 1, Args(1), Nothing)
        Dim Listener As New TcpListener(IPAddress.Loopback, CInt(Args(0)))
        Listener.Start()
        Print("listening " & Args(0))
        Do
            Dim Peer As TcpClient = Listener.AcceptTcpClient()
            Dim T As New Thread(Sub() Serve(Peer, Folder))
            T.IsBackground = True
            T.Start()
        Loop
    End Sub

    Private Sub Print(ByVal Text As String)
        SyncLock Out
            Console.WriteLine(Text)
            Console.Out.Flush()
        End SyncLock
    End Sub

    Private Class Session
        Public Reader As StreamReader
        Public Writer As StreamWriter
        Public Stream As NetworkStream

        Public Sub New(ByVal Peer As TcpClient)
            Stream = Peer.GetStream()
            Reader = New StreamReader(Stream)
            Writer = New StreamWriter(Stream)
        End Sub

        Public Sub Send(ByVal Line As String)
            Writer.Write(Line & vbCrLf)
            Writer.Flush()
            Print("-> " & Line)
        End Sub

        ''' <summary>The next line received, Nothing when the peer has closed.</summary>
        Public Function Receive() As String
            Dim Line As String = Reader.ReadLine()
            If Line IsNot Nothing Then Print("<- " & Line)
            Return Line
        End Function

        ''' <summary>The FileInfo line of a file: its name, real length and lower-case MD5.</summary>
        Public Function Offer(ByVal FileName As String) As Byte()
            Dim Data As Byte() = File.ReadAllBytes(FileName)
            Dim Hash As String = ""
            For Each B In System.Security.Cryptography.MD5.Create().ComputeHash(Data)
                Hash &= B.ToString("x2")
            Next
            Send("FileInfo:FileName=" & Path.GetFileName(FileName) & ";FileLength=" & Data.Length & ";MD5=" & Hash & ";")
            Return Data
        End Function

        Public Sub SendBytes(ByVal Data As Byte())
            Stream.Write(Data, 0, Data.Length)
            Print("-> " & Data.Length & " bytes")
        End Sub

        ''' <summary>FileInfo line, the agent's go-ahead, the bytes, the agent's receipt.</summary>
        Public Function SendFile(ByVal FileName As String) As Boolean
            Dim Data As Byte() = Offer(FileName)
            If Not WaitFor("WatchDocFile info recieved") Then Return False
            SendBytes(Data)
            Return WaitFor("WatchDocUpdate recieved")
        End Function

        Private Function WaitFor(ByVal Expected As String) As Boolean
            Do
                Dim Line As String = Receive()
                If Line Is Nothing Then Return False
                If Line = Expected Then Return True
            Loop
        End Function
    End Class

    Private Sub Serve(ByVal Peer As TcpClient, ByVal Folder As String)
        Dim S As New Session(Peer)
        Dim InSequence As Boolean = False
        Try
            S.Send("Hallo")
            Do
                Dim Line As String = S.Receive()
                If Line Is Nothing Then Exit Do
                If Line = "WatchDocUpdate" Then
                    If Folder IsNot Nothing Then
                        For Each F In Directory.GetFiles(Folder)
                            If Not S.SendFile(F) Then Exit Do
                        Next
                    End If
                    S.Send("WatchDocUpdate finished")
                ElseIf Line = "ByeNSessionClose" OrElse Line = "Close connection" OrElse Line.StartsWith("WDUpdateStatus") Then
                    S.Send("Bye")
                ElseIf Line = "Ready to send PCInfo" Then
                    S.Send("Send me PCInfo")
                ElseIf Line = "All data sended" Then
                    S.Send("OK PCInfo recieved")
                ElseIf Line = "Sending PCInfo" Then
                    InSequence = True
                ElseIf Line = "StartUp Sequence Finished" Then
                    InSequence = False
                    S.Send("StartUpSequenceRecorded")
                ElseIf Line.StartsWith("PowerMonitor:") AndAlso Not InSequence Then
                    S.Send("Update Retcode Recieved")
                End If
            Loop
        Catch ex As IOException
        End Try
        Peer.Close()
        Print("closed")
    End Sub

    Private Sub Client(ByVal Host As String, ByVal Port As Integer)
        Dim Peer As New TcpClient(Host, Port)
        Dim S As New Session(Peer)
        Dim GoAhead As New AutoResetEvent(False)
        Dim Replies As New Thread(Sub()
                                      Try
                                          Dim Line As String = S.Receive()
                                          While Line IsNot Nothing
                                              If Line = "WatchDocFile info recieved" Then GoAhead.Set()
                                              Line = S.Receive()
                                          End While
                                      Catch ex As IOException
                                      End Try
                                      Print("closed")
                                  End Sub)
        Replies.Start()
        Do
            Dim Line As String = Console.ReadLine()
            If Line Is Nothing Then Exit Do
            If Line.StartsWith("FILE ") Then
                Dim Data As Byte() = S.Offer(Line.Substring(5))
                If GoAhead.WaitOne(10000) Then S.SendBytes(Data)
            Else
                S.Send(Line)
            End If
        Loop
        Replies.Join()
    End Sub
End Module
