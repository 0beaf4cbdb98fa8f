Module XPVersion
    ' wSuiteMask bit of Windows XP Home Edition.
    Private Const VER_SUITE_PERSONAL As Integer = &H200

    ''' <summary>
    ''' The edition of a workstation OS: "Home Edition" when the suite mask says so, else "Professional".
    ''' </summary>
    Public Function GetXPVersion() As String
        Dim OS As New OSInfo
        If (OS.OSSuiteType And VER_SUITE_PERSONAL) <> 0 Then
            Return "Home Edition"
        End If
        Return "Professional"
    End Function
End Module
