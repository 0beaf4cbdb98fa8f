' Sequential-layout structure pairing an adapter index with a name marshalled inline as a fixed
' 128-character buffer for native calls.
Option Strict Off
Option Explicit On
<System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential, CharSet:=System.Runtime.InteropServices.CharSet.Auto)> _
Public Structure IPAdapterIndexMap
	Dim Index As Integer
	<System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=128)> Dim Name As String
End Structure
