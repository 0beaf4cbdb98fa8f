Module StreamLine
    ''' <summary>
    ''' Reads a line a byte at a time, so that the file bytes that may follow it stay in the stream
    ''' for GetFile. Returns Nothing at the end of the stream.
    ''' </summary>
    Function ReadLine(ByVal Stream As IO.Stream) As String
        Dim Line As New IO.MemoryStream
        Dim B As Integer = Stream.ReadByte()
        If B = -1 Then Return Nothing
        Do Until B = -1 Or B = 10
            If B <> 13 Then Line.WriteByte(CByte(B))
            B = Stream.ReadByte()
        Loop
        Return System.Text.Encoding.UTF8.GetString(Line.ToArray())
    End Function
End Module
