' Wraps one shared OSInfo instance in string-returning helpers and also offers a direct
' platform-id query. GetOSInfo must be called first, because every StrGet function and
' StrServicePack read mOS, which stays Nothing until then.
Option Strict Off
Option Explicit On
Module OSVersion
	Private mOS As OSInfo
	Private Const VER_NT_WORKSTATION As Long = 1
	Private Const VER_NT_DOMAIN_CONTROLLER As Long = 2
	Private Const VER_NT_SERVER As Long = 3
	Private Const OSTypeUnSupported As Integer = 0
	Private Const OSTypeWorkStation As Long = 1
	Private Const OSTypeDomainController As Long = 2
	Private Const OSTypeServer As Long = 3
	Public Structure OSVERSIONINFO
		Dim dwOSVersionInfoSize As Integer
		Dim dwMajorVersion As Integer
		Dim dwMinorVersion As Integer
		Dim dwBuildNumber As Integer
		Dim dwPlatformId As Integer
		<VBFixedString(128), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, sizeconst:=128)> Public szCSDVersion As String
	End Structure
	
	Public Declare Function GetVersionExA Lib "kernel32"  (ByRef lpVersionInformation As OSVERSIONINFO) As Short
	Public Function getVersion() As Integer
		Dim r As Integer
		Dim verInfo As OSVERSIONINFO
		Dim temp As Short
		' 148 is the structure's byte size: five 4-byte integers plus the 128-character version
		' string.
		verInfo.dwOSVersionInfoSize = 148
		verInfo.szCSDVersion = Space(128)
		temp = GetVersionExA(verInfo)
		' Only the platform id is returned, which OSInfo's constants name as 0 Win32s, 1
		' VER_PLATFORM_WIN32_WINDOWS and 2 VER_PLATFORM_WIN32_NT.
		r = verInfo.dwPlatformId
		getVersion = r
	End Function
	
	Public Sub GetOSInfo()
		mOS = New OSInfo
	End Sub
	
	Public Function StrGetOSName() As String
		With mOS
			' The suffix depends on the product type; a value outside these four cases leaves the
			' result Nothing.
			Select Case .OSProductType
				Case OSInfo.ProductType.OSTypeUnSupported
					StrGetOSName = .OSName
				Case OSInfo.ProductType.OSTypeServer
					StrGetOSName = .OSName & " Server"
				Case OSInfo.ProductType.OSTypeDomainController
					StrGetOSName = .OSName & " Server (Domain Controller)"
				Case OSInfo.ProductType.OSTypeWorkStation
					StrGetOSName = .OSName & " " & XPVersion.GetXPVersion()
			End Select
		End With
	End Function
	
	Public Function StrGetOSBuildNumber() As String
		' CStr adds no leading space, unlike the Str calls below, which put a space before a
		' non-negative number.
		StrGetOSBuildNumber = CStr(mOS.OSBuildNumber)
	End Function
	
	Public Function StrGetOSMajorVersion() As String
		StrGetOSMajorVersion = Str(mOS.OSMajorVersion)
	End Function
	
	Public Function StrGetOSMinorVersion() As String
		StrGetOSMinorVersion = Str(mOS.OSMinorVersion)
	End Function
	
	Public Function StrServicePack() As String
		With mOS
			' A major service pack of 0 is shown as none installed, and the minor part is appended
			' only when it is above 0.
			If .OSSPMajorVersion > 0 Then
				StrServicePack = "Service Pack " & Str(.OSSPMajorVersion)
				If .OSSPMinorVersion > 0 Then
					StrServicePack = StrServicePack & "." & Str(.OSSPMinorVersion)
				End If
			Else
				StrServicePack = "Not Installed"
			End If
		End With
	End Function
	
End Module
