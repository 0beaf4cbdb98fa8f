Option Strict On
Option Explicit On

''' <summary>
''' Value type, so assigning a Config copies all five fields rather than sharing one instance.
''' </summary>
Structure Config
    Public ServerIPAddress As String
    Public ServerPort As Integer
    Public ListenerPort As Integer
    Public StatusWindowVisible As Boolean
    Public GUIViewMode As Integer
End Structure
