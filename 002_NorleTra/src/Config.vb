''' <summary>
''' Holds the server address and port, the listener port, and whether the status window is shown.
''' </summary>
Structure Config
    Dim ServerIPAddress As String
    Dim ServerPort As Integer
    Dim ListenerPort As Integer
    Dim StatusWindowVisible As Boolean
End Structure
