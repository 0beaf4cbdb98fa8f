Imports System.Net.NetworkInformation

''' <summary>
''' The network adapters of this PC. Init reads them through .NET; NICs_INFO_NT.LoadNIC_Info_NT4
''' fills the same object from iphlpapi when Init finds none. The key of the PC is the MAC address
''' of the first adapter.
''' </summary>
Public Class NICs_INFO
    Friend NICS() As NIC_Info
    Private NumOfNics As Integer

    Public Sub Init(ByVal LogIdx As Integer)
        Dim Found As New System.Collections.Generic.List(Of NIC_Info)
        Try
            For Each Adapter As NetworkInterface In NetworkInterface.GetAllNetworkInterfaces()
                Dim Mac() As Byte = Adapter.GetPhysicalAddress().GetAddressBytes()
                If Adapter.NetworkInterfaceType = NetworkInterfaceType.Loopback OrElse Mac.Length = 0 Then
                    Continue For
                End If
                Dim NI As New NIC_Info
                NI.SetId(Found.Count)
                NI.SetDescription(Adapter.Description)
                ' The same form as LoadNIC_Info_NT4: two hex digits a byte, joined by "-".
                NI.SetMACAddress(BitConverter.ToString(Mac))
                NI.SetIPAddress("")
                NI.SetNetMask("")
                For Each Addr As UnicastIPAddressInformation In Adapter.GetIPProperties().UnicastAddresses
                    If Addr.Address.AddressFamily = System.Net.Sockets.AddressFamily.InterNetwork Then
                        NI.SetIPAddress(Addr.Address.ToString())
                        If Addr.IPv4Mask IsNot Nothing Then NI.SetNetMask(Addr.IPv4Mask.ToString())
                        Exit For
                    End If
                Next
                Found.Add(NI)
            Next
        Catch ex As Exception
            LogManagement.WriteLog(LogIdx, "NICs_INFO.Init: " & ex.Message)
        End Try
        setNumOfNics(Found.Count)
        SetNICS(Found.ToArray())
    End Sub

    Public Function GetKey() As String
        If NumOfNics = 0 OrElse NICS(0) Is Nothing Then
            Return ""
        End If
        Return NICS(0).GetMACAddress()
    End Function

    Public Function getNumOfNics() As Integer
        Return NumOfNics
    End Function

    Public Sub setNumOfNics(ByVal Num As Integer)
        NumOfNics = Num
    End Sub

    Friend Sub SetNICS(ByVal Adapters() As NIC_Info)
        NICS = Adapters
    End Sub
End Class
