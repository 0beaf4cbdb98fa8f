Option Strict Off
Option Explicit On
Friend Class OSInfo
	
	' These are the only Win32 API's that are used. Note the TestWindowsVersion()
	' function contains code to help you determine which API you need to use
	Private Declare Function GetOSVersion Lib "kernel32"  Alias "GetVersionExA"(ByRef lpVersionInformation As OSVERSIONINFO) As Integer
	''' <summary>
	''' This is the same entry point as GetOSVersion, declared again so the larger structure can be
	''' passed.
	''' </summary>
	Private Declare Function GetOSVersionEx Lib "kernel32"  Alias "GetVersionExA"(ByRef lpVersionInformation As OSVERSIONINFOEX) As Integer
	
	' Winbase.h:
	Private Const VER_PLATFORM_WIN32s As Integer = 0
	Private Const VER_PLATFORM_WIN32_WINDOWS As Integer = 1
	Private Const VER_PLATFORM_WIN32_NT As Integer = 2
	
	'Winnt.h
	Private Const VER_SUITE_SMALLBUSINESS As Integer = 1
	Private Const VER_SUITE_ENTERPRISE As Integer = 2
	Private Const VER_SUITE_BACKOFFICE As Integer = 4
	Private Const VER_SUITE_COMMUNICATIONS As Integer = 8
	Private Const VER_SUITE_TERMINAL As Integer = 16
	Private Const VER_SUITE_SMALLBUSINESS_RESTRICTED As Integer = 32
	Private Const VER_SUITE_EMBEDDEDNT As Integer = 64
	Private Const VER_SUITE_DATACENTER As Integer = 128
	Private Const VER_SUITE_SINGLEUSERTS As Integer = 256
	
	Private Const VER_NT_WORKSTATION As Integer = 1
	Private Const VER_NT_DOMAIN_CONTROLLER As Integer = 2
	Private Const VER_NT_SERVER As Integer = 3
	
	''' <summary>
	''' Members equal the VER_NT_* codes, so bProductType maps straight across.
	''' </summary>
	Public Enum ProductType
		OSTypeUnSupported = 0
		OSTypeWorkStation = 1
		OSTypeDomainController = 2
		OSTypeServer = 3
	End Enum
	
	' dwTypeMask values for VerifyVersionInfo()
	' Winbase.h:
	Private Const VER_MINORVERSION As Integer = &H1s
	Private Const VER_MAJORVERSION As Integer = &H2s
	Private Const VER_BUILDNUMBER As Integer = &H4s
	Private Const VER_PLATFORMID As Integer = &H8s
	Private Const VER_SERVICEPACKMINOR As Integer = &H10s
	Private Const VER_SERVICEPACKMAJOR As Integer = &H20s
	Private Const VER_SUITENAME As Integer = &H40s
	Private Const VER_PRODUCT_TYPE As Integer = &H80s
	
	' dwlConditionMask values for VerSetConditionMask() | MSDN
	' Winbase.h:
	Private Const VER_EQUAL As Short = 1s
	Private Const VER_GREATER As Short = 2s
	Private Const VER_GREATER_EQUAL As Short = 3s
	Private Const VER_LESS As Short = 4s
	Private Const VER_LESS_EQUAL As Short = 5s
	Private Const VER_AND As Short = 6s
	Private Const VER_OR As Short = 7s
	Private Const VER_CONDITION_MASK As Short = 7s
	Private Const VER_NUM_BITS_PER_CONDITION_MASK As Short = 3s
	
	''' <summary>
	''' Values equal the VER_* condition codes.
	''' </summary>
	Public Enum OSVerComparison
		Less = VER_LESS
		LessOrEqual = VER_LESS_EQUAL
		Equal = VER_EQUAL
		GreaterOrEqual = VER_GREATER_EQUAL
		Greater = VER_GREATER
	End Enum
	
	'Keep in sync with OSInfo OsInfoIdx enum
	Private m_OSString() As String
	
	Private m_OS As ostype
	Private m_Major, m_Minor, m_BuildNumber As Integer
	Private m_SPMajor, m_SPMinor As Integer
	Private m_PSSInfo As String
	' Windows Version 4.0 - Windows 95, Service Release 1 (SR1), and Windows NT 4.0 and earlier
	' do not support the VerifyVersionInfo() function.
	Private m_IsVerifyAvailable As Boolean
	
	' Windows NT Server 4.0 Enterprise Edition & Terminal Server present BackOffice 4.5 & require special check
	' Windows 2000 Advanced Server & DataCenter also provide special check for Terminal Services 16 & Embedded NT 64
	Private m_SuiteType As SuiteType 'OSVERSIONINFOEX.wSuiteMask indicates which suites are available on the system
	Private m_ProductType As ProductType
	
	Public Enum ostype
		Win32s
		Win95
		Win95OSR2
		Win98
		Win98R2
		WinME
		WinNT3
		WinNT31
		WinNT35
		WinNT4
		Win2000
		WinXP
		Win2003
		WinDontKnow
	End Enum
	
	Private Structure OSVERSIONINFO
		Dim dwOSVersionInfoSize As Integer
		Dim dwMajorVersion As Integer
		Dim dwMinorVersion As Integer
		Dim dwBuildNumber As Integer
		Dim dwPlatformId As Integer
		''' <summary>
		''' Marshalled inline as 128 ANSI characters to match the fixed buffer of the A entry point.
		''' </summary>
		<VBFixedString(128), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, sizeconst:=128)> Public szCSDVersion As String
	End Structure
	
	Private Structure OSVERSIONINFOEX
		Dim dwOSVersionInfoSize As Integer
		Dim dwMajorVersion As Integer
		Dim dwMinorVersion As Integer
		Dim dwBuildNumber As Integer
		Dim dwPlatformId As Integer
		<VBFixedString(128), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, sizeconst:=128)> Public szCSDVersion As String
		Dim wSPMajor As Short
		Dim wSPMinor As Short
		Dim wSuiteMask As Short
		Dim bProductType As Byte
		Dim bReserved As Byte
	End Structure
	
	Private Declare Function VerifyVersionInfo Lib "kernel32"  Alias "VerifyVersionInfoA"(ByRef lpVersionInformation As OSVERSIONINFOEX, ByVal dwTypeMask As Integer, ByVal dwlConditionMask As Decimal) As Integer
	Private Declare Function VerSetConditionMask Lib "kernel32"  Alias "VerSetConditionMask"(ByVal ConditionMask As Decimal, ByVal TypeMask As Integer, ByVal Condition As Byte) As Decimal
	
	Private Declare Sub ZeroMemory Lib "kernel32"  Alias "RtlMoveMemory"(ByRef dest As Integer, ByVal numBytes As Integer)
	
	Public Enum CheckOS
		Win9x
		WinNT
	End Enum
	
	''' <summary>
	''' Runs once from New, and every property only returns what is detected here.
	''' </summary>
	Private Sub Class_Initialize_Renamed()
		Dim Info As OSVERSIONINFO
		' OSName indexes this list by ostype, so it must keep the enum's order and count.
		ReDim m_OSString(13)
		m_OSString(0) = "Win32s"
		m_OSString(1) = "Windows 95"
		m_OSString(2) = "Windows 95 OSR 2"
		m_OSString(3) = "Windows 98"
		m_OSString(4) = "Windows 98 Release 2"
		m_OSString(5) = "Windows ME"
		m_OSString(6) = "Windows NT 3.0"
		m_OSString(7) = "Windows NT 3.1"
		m_OSString(8) = "Windows NT 3.5"
		m_OSString(9) = "Windows NT 4.0"
		m_OSString(10) = "Windows 2000"
		m_OSString(11) = "Windows XP"
		m_OSString(12) = "Windows 2003"
		m_OSString(13) = "Microsofr Windows [Unknown]"
		
		'Windows 2000: There is a new member for the OSVERSIONINFO structure
		
		Dim Ret As Integer
		Dim InfoEx As OSVERSIONINFOEX
		' Get the current Windows version
		Info.dwOSVersionInfoSize = Len(Info)
		InfoEx.dwOSVersionInfoSize = Len(InfoEx)
		Ret = GetOSVersion(Info)
		' Windows 2000/XP/2003, use Getversionex API
		' Windows NT Version: 4.0 or greater
		If Info.dwPlatformId = VER_PLATFORM_WIN32_NT And Info.dwMajorVersion >= 5 Then
			' Only NT 5 and later fill the service pack, suite and product fields, so they are
			' read only in this branch.
			GetOSVersionEx(InfoEx)
			' Only NT 5 has the names below; a later major version is not known here.
			Select Case If(Info.dwMajorVersion = 5, Info.dwMinorVersion, -1)
				Case 0
					m_OS = ostype.Win2000
				Case 1
					m_OS = ostype.WinXP
				Case 2
					m_OS = ostype.Win2003
				Case Else
					m_OS = ostype.WinDontKnow
			End Select
			m_Major = InfoEx.dwMajorVersion
			m_Minor = InfoEx.dwMinorVersion
			m_BuildNumber = InfoEx.dwBuildNumber
			m_SPMajor = InfoEx.wSPMajor
			m_SPMinor = InfoEx.wSPMinor
			m_PSSInfo = InfoEx.szCSDVersion
			If Len(m_PSSInfo) > 0 Then
				' The fixed 128-character buffer is padded after the terminating null, and cutting
				' there leaves just the text.
				If InStr(m_PSSInfo, vbNullChar) > 0 Then
					m_PSSInfo = Left(m_PSSInfo, InStr(m_PSSInfo, vbNullChar) - 1)
				End If
			End If
			m_IsVerifyAvailable = True
			m_ProductType = InfoEx.bProductType
			' wSuiteMask is a bit mask. When several bits are set, the result matches no single
			' SuiteType member.
			m_SuiteType = InfoEx.wSuiteMask
		Else
			' *** Windows 95, 98, Me or Windows NT Version: 3.5, 3.51 or 4.0
			m_Major = Info.dwMajorVersion
			m_Minor = Info.dwMinorVersion
			m_BuildNumber = Info.dwBuildNumber
			m_PSSInfo = Info.szCSDVersion
			m_IsVerifyAvailable = False
			m_ProductType = ProductType.OSTypeUnSupported
			m_SuiteType = OSInfo.SuiteType.SuiteUnSupported
			If Len(m_PSSInfo) > 0 Then
				If InStr(m_PSSInfo, vbNullChar) > 0 Then
					m_PSSInfo = Left(m_PSSInfo, InStr(m_PSSInfo, vbNullChar) - 1)
				End If
			End If
			Select Case Info.dwPlatformId
				Case VER_PLATFORM_WIN32_WINDOWS
					'Windows 95 [OSR2 NOT OSR2.1], 4.00.950, Early OSR2, 4.00.1111
					'Windows 98 [W98 NOT W98:SE, W98:SE is 4.10.2222A], 4.10.1998
					'Windows 2000, ME, XP, 2003 are all NT based and use Getversionex API
					m_BuildNumber = LOWORD(m_BuildNumber)
					' A version that no branch matches leaves m_OS at its default 0, which is
					' Win32s.
					If m_Major = 4 And m_Minor = 0 Then
						If m_BuildNumber = 950 Then
							m_OS = ostype.Win95
						Else
							m_OS = ostype.Win95OSR2
						End If
					ElseIf m_Major = 4 And m_Minor = 10 Then
						If m_BuildNumber = 1998 Then
							m_OS = ostype.Win98
						Else
							m_OS = ostype.Win98R2
						End If
					ElseIf m_Major >= 4 And m_Minor > 10 Then
						m_OS = ostype.WinME
					End If
				Case VER_PLATFORM_WIN32_NT
					If m_Major = 3 And m_Minor = 0 Then
						m_OS = ostype.WinNT3
					ElseIf m_Major = 3 And m_Minor = 1 Then
						m_OS = ostype.WinNT31
					ElseIf m_Major = 3 And (m_Minor = 50 Or m_Minor = 51) Then
						m_OS = ostype.WinNT35
					ElseIf m_Major = 4 Then 
						m_OS = ostype.WinNT4
					End If
					m_BuildNumber = m_BuildNumber And &HFFFF
					Dim i As Integer
					' The lowest digit from 1 to 6 found anywhere in the text wins, so "Service
					' Pack 3" gives 3. The "6a" check below then overrides this as 6.1.
					For i = 1 To 6
						If InStr(m_PSSInfo, Trim(Str(i)), CompareMethod.Binary) > 0 Then
							m_SPMajor = i
							Exit For
						End If
					Next 
					If InStr(m_PSSInfo, "6a", CompareMethod.Binary) > 0 Then
						m_SPMajor = 6
						m_SPMinor = 1
					End If
				Case Else
					'Win32s
					m_OS = ostype.Win32s
			End Select
		End If
	End Sub
	
	Public Sub New()
		MyBase.New()
		Class_Initialize_Renamed()
	End Sub
	
	Public Function OSEnum() As ostype
		OSEnum = m_OS
	End Function
	
	Public Function OSName() As String
		OSName = m_OSString(m_OS)
	End Function
	
	Public Function OSMajorVersion() As Integer
		OSMajorVersion = m_Major
	End Function
	
	Public Function OSMinorVersion() As Integer
		OSMinorVersion = m_Minor
	End Function
	Public Function OSSPMajorVersion() As Integer
		OSSPMajorVersion = m_SPMajor
	End Function
	
	Public Function OSSPMinorVersion() As Integer
		OSSPMinorVersion = m_SPMinor
	End Function
	
	Public Function OSBuildNumber() As Integer
		OSBuildNumber = m_BuildNumber
	End Function
	
	Public Function PSSInfo() As String
		PSSInfo = m_PSSInfo
	End Function
	
	Public ReadOnly Property IsNT() As Boolean
		Get
			' Relies on enum order: every member from WinNT3 on, WinDontKnow included, counts as
			' NT.
			IsNT = m_OS >= ostype.WinNT3
		End Get
	End Property
	
	Public ReadOnly Property IsWin98() As Boolean
		Get
			IsWin98 = m_OS = ostype.Win98 Or m_OS = ostype.Win98R2
		End Get
	End Property
	
	Public ReadOnly Property IsWin2K() As Boolean
		Get
			IsWin2K = m_OS = ostype.Win2000
		End Get
	End Property
	
	Public ReadOnly Property SupportsVerify() As Boolean
		Get
			SupportsVerify = m_IsVerifyAvailable
		End Get
	End Property
	
	Public ReadOnly Property OSProductType() As ProductType
		Get
			OSProductType = m_ProductType
		End Get
	End Property
	
	Public ReadOnly Property OSSuiteType() As SuiteType
		Get
			OSSuiteType = m_SuiteType
		End Get
	End Property
	
	Private Function LOWORD(ByVal lData As Integer)
		If (lData And &HFFFF) > 32767 Then
			lData = lData - 65536
		Else
			lData = lData And &HFFFF
		End If
		LOWORD = lData
	End Function
	
	Public Enum SuiteType
		SuiteUnSupported = 0
		' Windows NT 4.0
		SuiteBackOffice = VER_SUITE_BACKOFFICE 'Microsoft BackOffice components are installed.
		' Windows 2000
		SuiteDataCenterServer = VER_SUITE_DATACENTER 'Windows 2000 Datacenter Server is installed
		SuiteAdvancedServer = VER_SUITE_ENTERPRISE
		SuiteSmallBusinessServer = VER_SUITE_SMALLBUSINESS 'Microsoft Small Business Server is installed with the restrictions described in the Remarks section.
		SuiteSmallBusinessRestricted = VER_SUITE_SMALLBUSINESS_RESTRICTED 'Microsoft Small Business Server is installed with the restrictive client license in force.
		SuiteTerminalServices = VER_SUITE_TERMINAL 'Terminal Services is installed.
		
		'The following would need special checks and are left out
		_SuiteCommunications = VER_SUITE_COMMUNICATIONS 'Communications Server is installed.
		_SuiteEmbeddedNT = VER_SUITE_EMBEDDEDNT 'Windows XP Embedded is installed.
		_SuiteSingleUser = VER_SUITE_SINGLEUSERTS 'Terminal Services is installed, but only one interactive session is supported.
		'True for Windows XP Home Edition.
		'Windows XP Home Edition does not support Terminal Services, but the Fast
		'User Switching feature in XP Home allows more than one interactive session.
		'For more information, see Using Remote Desktop.
	End Enum
	
End Class
