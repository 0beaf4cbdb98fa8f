''' <summary>
''' Event arguments holding a message, command, UQID, status, StreamWriter and text buffer as public
''' fields.
''' </summary>
Public Class TCPIPEventParam
    Inherits EventArgs

    Public msg As String
    Public Command As String
    Public UQID As Integer
    Public Status As Integer
    Public WriteStreem As System.IO.StreamWriter

    'VB2005 TCP-IP用データエリア
    Public TransBuf As String

End Class
