' Holds the server address and port, a listener port and a status-window flag, and saves or
' restores them as XML through XmlSerializer. XMLOutPut writes the given instance, replacing any
' existing file, and swallows serialization errors. XMLInput replaces the instance passed by
' reference.
Option Strict On
' Stored all config
Public Class Config
    Public ServerIPAddress As String
    Public ServerPort As Integer
    Public ListenerPort As Integer
    Public StatusWindowVisible As Boolean

    Overloads Function XMLOutPut(ByVal cls As Config, ByVal FileName As String) As Object
        Dim i As New System.Xml.Serialization.XmlSerializer(GetType(Config))
        Dim f As New System.IO.FileStream(FileName, System.IO.FileMode.Create)
        Try
            i.Serialize(f, cls)
        Catch ex As Exception
        End Try
        f.Close()
    End Function

    ''' <summary>
    ''' Returns 0 on success, 1 if the file cannot be opened and 2 if its content does not
    ''' deserialize; in both failure cases cls keeps its previous value.
    ''' </summary>
    Overloads Function XMLInput(ByRef cls As Config, ByVal FileName As String) As Integer
        Dim i As New System.Xml.Serialization.XmlSerializer(GetType(Config))
        Dim f As System.IO.FileStream
        Dim ReturnValue As Integer

        ReturnValue = 0
        Try
            f = New System.IO.FileStream(FileName, System.IO.FileMode.Open, System.IO.FileAccess.Read)
        Catch ex As Exception
            ReturnValue = 1
            Return (1)
        End Try
        Try
            cls = CType(i.Deserialize(f), Config)
        Catch ex As Exception
            ReturnValue = 2
        End Try
        f.Close()

        Return ReturnValue
    End Function

End Class
