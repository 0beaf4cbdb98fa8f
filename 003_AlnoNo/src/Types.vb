''' <summary>
''' Plain data types shared by the program. Conf carries the options the configuration loaders fill,
''' and FileInfo and DNTInfo group file and drive fields. Declares adds the kernel32 Sleep import, a
''' StartUpInfo pair and a public NICs array of NIC_Info objects, each holding one interface's id,
''' description, MAC, IP and mask behind set and get methods.
''' </summary>
Structure FileInfo
	Dim FileName As String
	Dim FileLenght As Integer
	Dim MD5_checksum As String
    Dim Error_Renamed As Boolean
End Structure

Structure DNTInfo
	Dim DrvLet As String
	Dim DrvType As Integer
	Dim DrvStat As Integer
End Structure

'OPTIONS STRUCTURE
Public Structure Conf
	Dim ActivateLog As Boolean
	Dim LogMaxSize As Integer
	Dim MaxLogFiles As Short
	Dim ConnectionTimeOut As Short
	Dim SysInfoTimeOut As Short
	Dim RemoteHost As String
	Dim RemotePort As Integer
	''' <summary>
	''' Holds seconds: GetConf stores the configured minutes times 60, so the default of 10 minutes
	''' becomes 600.
	''' </summary>
	Dim SendCountDown As Short
	Dim AgentLocation As String
End Structure

Module Declares
	
	''' <summary>
	''' Blocks the calling thread for the given number of milliseconds.
	''' </summary>
	Public Declare Sub Sleep Lib "kernel32" (ByVal dwMilliseconds As Integer)
	
	''' <summary>
	''' This is a separate type from the top-level FileInfo, although it has the same fields.
	''' </summary>
	Public Structure FileInfo
		Dim FileName As String
		Dim FileLenght As Integer
		Dim MD5_checksum As String
		Dim Error_Renamed As Boolean
	End Structure
	
	Public Structure StartUpInfo
		Dim StrTimeStamp As String
		Dim Operation As String
    End Structure

    Public NumberOfInterfaces As Short
	Public NICs() As NIC_Info
	Public Class NIC_Info
		Dim nic_id As Integer
		Dim interface_description As String
		Dim mac_address As String
		Dim ip_address As String
		Dim net_mask As String
		Public Sub SetId(ByVal Id As Integer)
			nic_id = Id
		End Sub
		Public Function GetId() As Integer
			Return nic_id
		End Function
		Public Sub SetDescription(ByVal Description As String)
			interface_description = Description
		End Sub
		Public Function GetDescription() As String
			Return interface_description
		End Function
		Public Sub SetMACAddress(ByVal MACAddress As String)
			mac_address = MACAddress
		End Sub
		Public Function GetMACAddress() As String
			Return mac_address
		End Function
		Public Sub SetIPAddress(ByVal IPAddress As String)
			ip_address = IPAddress
		End Sub
		Public Function GetIPAddress() As String
			Return ip_address
		End Function
		Public Sub SetNetMask(ByVal NetMask As String)
			net_mask = NetMask
		End Sub
		Public Function GeNetMask() As String
			Return net_mask
		End Function
	End Class
End Module
