Imports System.IO
Imports System.Net.Sockets

''' <summary>The manager's side of a connection with an agent, driven line by line by a test.</summary>
Public Class Peer
    Implements IDisposable

    ''' <summary>DNTDataInfo's 26 entries of drive letter, type and state, unsorted: Z (type 2, enabled) first.</summary>
    Public Shared ReadOnly Drives As String = "Z21" & String.Concat(Enumerable.Range(Asc("A"), 25).Select(Function(C) Chr(C) & "30"))

    Private ReadOnly Client As TcpClient
    Private ReadOnly Reader As StreamReader
    Private ReadOnly Writer As StreamWriter

    Public Sub New(Client As TcpClient)
        Me.Client = Client
        Client.ReceiveTimeout = 30000
        Reader = New StreamReader(Client.GetStream())
        Writer = New StreamWriter(Client.GetStream())
    End Sub

    ''' <summary>Listens on Port, runs Starter (which starts the agent) and takes its first connection.</summary>
    Public Shared Function Accept(Port As Integer, Starter As Action) As Peer
        Dim Listener As New TcpListener(Net.IPAddress.Loopback, Port)
        Listener.Start()
        Try
            Starter()
            Return New Peer(Listener.AcceptTcpClient())
        Finally
            Listener.Stop()
        End Try
    End Function

    ''' <summary>Connects to an agent's listener on 127.0.0.1, retrying while it starts.</summary>
    Public Shared Function Connect(Port As Integer) As Peer
        Dim Limit As DateTime = DateTime.Now.AddSeconds(30)
        Do
            Try
                Return New Peer(New TcpClient("127.0.0.1", Port))
            Catch ex As SocketException When DateTime.Now < Limit
                Threading.Thread.Sleep(300)
            End Try
        Loop
    End Function

    Public Sub Send(Line As String)
        Writer.WriteLine(Line)
        Writer.Flush()
    End Sub

    Public Function Ask(Line As String) As String
        Send(Line)
        Return Reader.ReadLine()
    End Function

    ''' <summary>
    ''' Offers a file through the FileInfo handshake and sends it; with an MD5 other than the file's
    ''' own, no answer is awaited.
    ''' </summary>
    Public Sub Offer(FileName As String, Optional MD5 As String = Nothing)
        Dim Data As Byte() = File.ReadAllBytes(FileName)
        Xunit.Assert.Equal("WatchDocFile info recieved", Ask("FileInfo:FileName=" & Path.GetFileName(FileName) & ";FileLength=" & Data.Length & ";MD5=" & If(MD5, UpdateXml.MD5Of(Data)) & ";"))
        Client.GetStream().Write(Data, 0, Data.Length)
        If MD5 Is Nothing Then Xunit.Assert.Equal("WatchDocUpdate recieved", Reader.ReadLine())
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Client.Close()
    End Sub
End Class
