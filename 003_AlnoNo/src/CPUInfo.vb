''' <summary>
''' Gathers processor details and returns each one as text. The processor count comes from kernel32
''' GetSystemInfo, which fills the module-level SI structure on every call. Type, family, model,
''' stepping and vendor come from numeric helper functions, whose results are converted with Str and
''' trimmed. Speed and name each try a HKEY_LOCAL_MACHINE value under CentralProcessor\0 first. If
''' that value is empty, speed falls back to a timing measurement and the name falls back to
''' FindCPUName, which maps the vendor string from StrGetCPUVendor plus the family and model numbers
''' to a name through nested lookup tables.
''' </summary>
Module CPUInfo

    Private sVendor, sFamily, sModel, sStepping, sType, sBrandString As String
    Private sBrandIDString, sProcessorNameString As String
    Private sSpeed, sCacheString, sSerialNr, sCPU As String

    Private Declare Function GetCPU Lib "GetCPU.dll" (ByVal sVendor As String, ByVal sFamily As String, ByVal sModel As String, ByVal sStepping As String, ByVal sType As String, ByVal sBrandstring As String, ByVal sBrandIDString As String, ByVal sProcessorNameString As String, ByVal sSpeed As String, ByVal sCacheString As String, ByVal sSerialNr As String, ByVal sCPU As String) As Int32

    ''' <summary>
    ''' ByRef lets the native call write straight into the caller's SYSTEM_INFO, overwriting all of
    ''' its fields.
    ''' </summary>
    Private Declare Sub GetSystemInfo Lib "kernel32" (ByRef lpSystemInfo As SYSTEM_INFO)
    ''' <summary>
    ''' Field order and widths follow the Win32 SYSTEM_INFO layout, because the native call writes
    ''' by offset. The three pointer-sized members are IntPtr so the layout holds in both 32-bit and
    ''' 64-bit processes. Reordering or retyping any field would shift every later value.
    ''' </summary>
    Private Structure SYSTEM_INFO
        Dim dwOemID As Integer
        Dim dwPageSize As Integer
        Dim lpMinimumApplicationAddress As IntPtr
        Dim lpMaximumApplicationAddress As IntPtr
        Dim dwActiveProcessorMask As IntPtr
        Dim dwNumberOfProcessors As Integer
        Dim dwProcessorType As Integer
        Dim dwAllocationGranularity As Integer
        Dim wProcessorLevel As Short
        Dim wProcessorRevision As Short
    End Structure
    Private SI As SYSTEM_INFO

    Public Function GetNumberOfProcessor() As String
        GetSystemInfo(SI)
        ' Str puts a leading space before a non-negative number, and this result is not trimmed,
        ' so 4 processors come back as " 4".
        Return Str(SI.dwNumberOfProcessors)
    End Function
    Public Function StrGetCPUType() As String
        ' Trimming removes the sign space that Str adds, so a type of 0 gives "0" rather than "
        ' 0". Family, model, stepping and speed follow the same pattern.
        StrGetCPUType = LTrim(RTrim(Str(GetCPUType())))
    End Function

    Public Function StrGetCPUFamily() As String
        StrGetCPUFamily = LTrim(RTrim(Str(GetCPUFamily())))
    End Function

    Public Function StrGetCPUModel() As String
        StrGetCPUModel = LTrim(RTrim(Str(GetCPUModel())))
    End Function

    Public Function StrGetCPUStepping() As String
        StrGetCPUStepping = LTrim(RTrim(Str(GetCPUStepping())))
    End Function

    Public Function StrGetCPUSpeed() As String
        Dim Speed As Integer
        Dim SpeedStr As String

        ' 先從 Registry 取得 CPU 速度 (HKEY_LOCAL_MACHINE)
        Speed = RegistryWrap.getdword(&H80000002, "HARDWARE\DESCRIPTION\System\CentralProcessor\0", "~MHz")
        ' A zero from the registry read, whether the value is absent or reported as 0, triggers
        ' the timing measurement instead.
        If Speed = 0 Then
            ' 用執行速度測試法
            Speed = GetCPUSpeed()
        End If

        SpeedStr = LTrim(RTrim(Str(Speed)))

        StrGetCPUSpeed = SpeedStr

    End Function

    Public Function StrGetCPUVendor() As String
        ' 查詢 CPU 製造商
        Dim tmp As Integer
        Dim VendorStr As String

        ' Codes 0 to 9 map to the vendor identification strings that processors report. Every
        ' other code, including negatives, yields "Unknow Vendor". FindCPUName compares against
        ' these exact texts, so any change here must be mirrored there.
        tmp = GetCPUVendorCode()
        Select Case tmp
            Case 0 : VendorStr = "GenuineIntel"
            Case 1 : VendorStr = "AuthenticAMD"
            Case 2 : VendorStr = "CyrixInstead"
            Case 3 : VendorStr = "CentaurHauls"
            Case 4 : VendorStr = "NexGenDriven"
            Case 5 : VendorStr = "GenuineTMx86"
            Case 6 : VendorStr = "RiseRiseRise"
            Case 7 : VendorStr = "UMC UMC UMC"
            Case 8 : VendorStr = "SiS SiS SiS SiS"
            Case 9 : VendorStr = "Geode by NSC"
            Case Else : VendorStr = "Unknow Vendor"
        End Select

        StrGetCPUVendor = VendorStr

    End Function

    Public Function GetCPUName() As String
        ' 在 Registry 中尋找 CPU Name
        ' 若 Registry 不存在該值則用猜測推論法

        Dim CPUName As String

        RegistryWrap.ReadRegistry(Microsoft.Win32.Registry.LocalMachine, "HARDWARE\DESCRIPTION\System\CentralProcessor\0", "ProcessorNameString", CPUName)
        ' In Visual Basic a Nothing string compares equal to "", so both an empty value and one
        ' never filled fall back to the table lookup.
        If CPUName = "" Then CPUName = FindCPUName()
        GetCPUName = CPUName

    End Function

    ''' <summary>
    ''' Picks a name by vendor, then family, then model, with a catch-all at the model level. For
    ''' example, GenuineIntel with family 6 and model 8 gives "Pentium 3 (Coppermine)", while
    ''' AuthenticAMD family 5 model 4 gives "Unknow AMD processor". A family with no Case under a
    ''' known vendor, such as AMD family 15, matches nothing, and CPUName is returned as Nothing.
    ''' </summary>
    Private Function FindCPUName() As String
        Dim Fam As Integer
        Dim Vendor As String
        Dim CPUName As String
        Dim Model As Integer

        ' The vendor arrives as text, so the Case labels below must match the strings from
        ' StrGetCPUVendor character for character.
        Vendor = StrGetCPUVendor()
        Fam = GetCPUFamily()
        Model = GetCPUModel()

        Select Case Vendor
            Case "AuthenticAMD"
                Select Case Fam
                    Case 4
                        Select Case Model
                            Case 3 : CPUName = "  486 DX/2"
                            Case 7 : CPUName = "486 DX/2-WB"
                            Case 8 : CPUName = "486 DX/4"
                            Case 9 : CPUName = "486 DX/4-WB"
                            Case 14 : CPUName = "Am5x86-WT"
                            Case 15 : CPUName = "Am5x86-WB"
                            Case Else : CPUName = "Unknow AMD processor"
                        End Select

                    Case 5
                        Select Case Model
                            Case 0 : CPUName = "K5/SSA5"
                            Case 1 : CPUName = "K5"
                            Case 2 : CPUName = "K5"
                            Case 3 : CPUName = "K5"
                            Case 6 : CPUName = "K6"
                            Case 7 : CPUName = "K6"
                            Case 8 : CPUName = "K6-2"
                            Case 9 : CPUName = "K6-3"
                            Case 13 : CPUName = "K6-2+ or K6-III+"
                            Case Else : CPUName = "Unknow AMD processor"
                        End Select

                    Case 6
                        Select Case Model
                            ' 若錯誤, 請指正
                            Case 0 : CPUName = "Athlon"
                            Case 1 : CPUName = "Athlon"
                            Case 2 : CPUName = "Athlon "
                            Case 3 : CPUName = "Duron"
                            Case 4 : CPUName = "Athlon (Thunderbird)"
                            Case 6 : CPUName = "Athlon (Palamino)"
                            Case 7 : CPUName = "Duron (Morgan)"
                            Case Else : CPUName = "Unknow AMD processor"
                        End Select
                End Select

            Case "GenuineIntel"
                Select Case Fam
                    Case 4
                        Select Case Model
                            Case 0 : CPUName = "486 DX-25/33"
                            Case 1 : CPUName = "486 DX-50"
                            Case 2 : CPUName = "486 SX"
                            Case 3 : CPUName = "486 DX/2"
                            Case 4 : CPUName = "486 SL"
                            Case 5 : CPUName = "486 SX/2"
                            Case 7 : CPUName = "486 DX/2-WB"
                            Case 8 : CPUName = "486 DX/4"
                            Case 9 : CPUName = "486 DX/4-WB"
                            Case Else : CPUName = "Unknow Intel processor"
                        End Select

                    Case 5
                        Select Case Model
                            Case 0 : CPUName = "Pentium 60/66 A-step"
                            Case 1 : CPUName = "Pentium 60/66"
                            Case 2 : CPUName = "Pentium 75 - 200"
                            Case 3 : CPUName = "OverDrive PODP5V83"
                            Case 4 : CPUName = "Pentium MMX"
                            Case 7 : CPUName = "Mobile Pentium 75 - 200"
                            Case 8 : CPUName = "Mobile Pentium MMX"
                            Case Else : CPUName = "Unknow Intel processor"
                        End Select

                    Case 6
                        Select Case Model
                            ' 若錯誤, 請指正
                            Case 0 : CPUName = "Pentium Pro A-step"
                            Case 1 : CPUName = "Pentium Pro"
                            Case 3 : CPUName = "Pentium 2 (Klamath)"
                            Case 5 : CPUName = "Pentium 2"
                            Case 6 : CPUName = "Pentium 2"
                            Case 7 : CPUName = "Pentium 3 (Katmai)"
                            Case 8 : CPUName = "Pentium 3 (Coppermine)"
                            Case Else : CPUName = "Unknow Intel processor"
                        End Select

                    ' Every family 15 model maps to the same name, because the inner Select has
                    ' only Case Else.
                    Case 15
                        Select Case Model
                            Case Else : CPUName = "Pentium 4 "
                                ' 以上尚不清楚有沒都其他變種 ?!?!
                        End Select

                End Select

            ' Every other vendor, including the eight other recognized ones and "Unknow Vendor",
            ' ends here whatever its family and model.
            Case Else : CPUName = "Unknown CPU"

        End Select

        FindCPUName = CPUName

    End Function

End Module
