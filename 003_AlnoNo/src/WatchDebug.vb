Module WatchDebugging
    Public Sub WatchDebug(ByVal CtlIdx As Integer, ByVal Msg As String)

    End Sub
End Module
