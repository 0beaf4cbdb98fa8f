''' <summary>The work group or domain that SIA sends as the Workgroup record.</summary>
Module WorkGroup
    ''' <summary>Windows 9x/Me keeps the work group in the VNETSUP settings.</summary>
    Public Function GetWorkGroupWin16() As String
        Dim Value As Object = ""
        ReadRegistry(Microsoft.Win32.Registry.LocalMachine, "System\CurrentControlSet\Services\VxD\VNETSUP", "Workgroup", Value)
        Return If(Value Is Nothing, "", CStr(Value))
    End Function

    Public Declare Unicode Function NetGetJoinInformation Lib "netapi32.dll" Alias "NetGetJoinInformation" (ByVal lpServer As String, ByRef lpNameBuffer As IntPtr, ByRef BufferType As Integer) As Integer
    Public Declare Function NetApiBufferFree Lib "netapi32.dll" Alias "NetApiBufferFree" (ByVal Buffer As IntPtr) As Integer

    ''' <summary>The work group or domain that Computer is joined to, "" when it cannot be read.</summary>
    Public Function GetWorkGroupName(ByVal Computer As String) As String
        Dim Buffer As IntPtr
        Dim BufferType As Integer
        If NetGetJoinInformation(Computer, Buffer, BufferType) <> 0 Then
            Return ""
        End If
        GetWorkGroupName = System.Runtime.InteropServices.Marshal.PtrToStringUni(Buffer)
        NetApiBufferFree(Buffer)
    End Function
End Module
