''' <summary>The work group or domain that SIA sends as the Workgroup record.</summary>
Module WorkGroup
    ''' <summary>Windows 9x/Me keeps the work group in the VNETSUP settings.</summary>
    Public Function GetWorkGroupWin16() As String
        Dim Value As Object = ""
        ReadRegistry(Microsoft.Win32.Registry.LocalMachine, "System\CurrentControlSet\Services\VxD\VNETSUP", "Workgroup", Value)
        Return If(Value Is Nothing, "", CStr(Value))
    End Function

    ''' <summary>The domain of Computer (this PC), or its work group when it has no domain.</summary>
    Public Function GetWorkGroupName(ByVal Computer As String) As String
        Dim Domain As String = System.Net.NetworkInformation.IPGlobalProperties.GetIPGlobalProperties().DomainName
        If Domain = "" Then
            Domain = Environment.UserDomainName
        End If
        Return Domain
    End Function
End Module
