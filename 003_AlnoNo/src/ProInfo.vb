''' <summary>
''' The process-status record: at shutdown GetAllProcessStatus_ShutDown writes one line per running
''' process to Data\ProInfo.dat ("ProcessName=...;TimeStamp=yyyy-mm-dd hh:mm:ss"), and SIA later
''' reads it back one entry at a time (OpenRefProInfo, EnumProInfoLog until "", CloseRefProInfo)
''' and sends each as a Type=16 record.
''' </summary>
Module ProInfo
    Private ReadOnly FileName As String = VB6.GetPath() & "\Data\ProInfo.dat"
    Private Reader As System.IO.StreamReader

    Public Sub GetAllProcessStatus_ShutDown()
        Dim TimeStamp As String = Now.ToString("yyyy-MM-dd HH:mm:ss")
        Using Writer As New System.IO.StreamWriter(FileName, False)
            For Each Proc As System.Diagnostics.Process In System.Diagnostics.Process.GetProcesses()
                Dim Name As String
                Try
                    Name = Proc.ProcessName
                Catch ex As Exception
                    Name = ""
                End Try
                Writer.WriteLine("ProcessName=" & Name & ";TimeStamp=" & TimeStamp)
            Next
        End Using
    End Sub

    Public Sub OpenRefProInfo()
        If System.IO.File.Exists(FileName) Then
            Reader = New System.IO.StreamReader(FileName)
        End If
    End Sub

    ''' <summary>The next entry, "" once there is none (or no record was opened).</summary>
    Public Function EnumProInfoLog() As String
        If Reader Is Nothing Then
            Return ""
        End If
        Dim Entry As String = Reader.ReadLine()
        Return If(Entry, "")
    End Function

    Public Sub CloseRefProInfo()
        If Reader IsNot Nothing Then
            Reader.Close()
            Reader = Nothing
        End If
    End Sub
End Module
