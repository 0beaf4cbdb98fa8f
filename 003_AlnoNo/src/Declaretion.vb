''' <summary>
''' Holds shared structures, Win32 and CPUInfo native imports, the module-wide NICs array and
''' PreviousLogMessage, and two helpers that scale byte counts into binary units. HFormat turns a
''' count into display text, while MyRound rounds a count to the same precision but returns bytes.
''' </summary>
Module Declaretion
    '___________________________ Structures
    Structure Appl
        Dim ApplName As String
        Dim ApplType As String
        Dim Licence As String
        Dim Date_Renamed As String
    End Structure
    Structure DriveInfo
        Dim DriveLetter As String '= "X:"
        Dim DrivePath As String '= "X:\"
        Dim DriveType As Integer '= 0, 1, 2, 3 or 4
        Dim StrTotal As String '= "xxxxx MB"
        Dim StrUsed As String '= "xxxxx MB"
        Dim StrFree As String '= "xxxxx MB"
        Dim TotalBytes As Int64 '= xxxxxx
        Dim UsedBytes As Int64 '= xxxxxx
        Dim FreeBytes As Int64 '= xxxxxx
    End Structure

    '___________________________ Declare Funcion 
    Declare Function GetUserName Lib "advapi32.dll" Alias "GetUserNameA" (ByVal lpBuffer As String, ByRef nSize As Integer) As Integer
    ''' <summary>
    ''' For both name calls, the string must already be padded to nSize characters; the call writes
    ''' into it and updates nSize.
    ''' </summary>
    Declare Function GetComputerName Lib "kernel32" Alias "GetComputerNameA" (ByVal lpBuffer As String, ByRef nSize As Integer) As Integer
    Declare Function InitCPU Lib "CPUInfo" () As Short
    Declare Function GetCPUType Lib "CPUInfo" () As Integer
    Declare Function GetCPUFamily Lib "CPUInfo" () As Integer
    Declare Function GetCPUModel Lib "CPUInfo" () As Integer
    Declare Function GetCPUStepping Lib "CPUInfo" () As Integer
    Declare Function GetCPUSpeed Lib "CPUInfo" () As Integer
    Declare Function GetCPUVendorCode Lib "CPUInfo" () As Integer

    Public NICs() As NIC_Info
    Public PreviousLogMessage As String

    ''' <summary>
    ''' These are binary powers: 2^40, 2^30 and 2^20. Tera is a Double because 2^40 exceeds the
    ''' Integer range.
    ''' </summary>
    Private Const Tera As Double = 1099511627776
    Private Const Giga As Integer = 1073741824
    Private Const Mega As Integer = 1048576

    '___________________________ Helper function to Use in other Class
    Public Function HFormat(ByRef num As Object, ByRef dec As Short) As String
        ' The largest unit not above num is chosen, and num is divided by it and rounded to dec
        ' places. For example, 1572864 with dec 1 gives 1.5 MB. Str adds a leading space for
        ' positive values, which the trims remove. Negative values fall into the Bytes branch
        ' unscaled.
        Dim ValueTXT As String
        Dim kTera = System.Math.Round(num / Tera, dec)
        Dim kGiga = System.Math.Round(num / Giga, dec)
        Dim kMega = System.Math.Round(num / Mega, dec)
        Dim Kbyte = System.Math.Round(num / 1024, dec)

        If num >= Tera Then
            ValueTXT = LTrim(RTrim(Str(kTera))) & " TB"
        ElseIf num >= Giga And num < Tera Then
            ValueTXT = LTrim(RTrim(Str(kGiga))) & " GB"
        ElseIf num >= Mega And num < Giga Then
            ValueTXT = LTrim(RTrim(Str(kMega))) & " MB"
        ElseIf num >= 1024 And num < Mega Then
            ValueTXT = LTrim(RTrim(Str(Kbyte))) & " KB"
        ElseIf num < 1024 Then
            ValueTXT = LTrim(RTrim(Str(num))) & " Bytes"
        End If
        HFormat = ValueTXT
    End Function
    Public Function MyRound(ByRef num As Object, ByRef dec As Short) As Double
        Dim ValueTXT As Double
        ' The count is rounded at its unit's precision and scaled back to bytes. For example,
        ' 1600000 with dec 1 gives 1.5259 MB, which rounds to 1.5 and returns 1572864.
        If num >= Tera Then
            ValueTXT = Val(LTrim(RTrim(Str(System.Math.Round(num / Tera, dec))))) * Tera
        ElseIf num >= Giga And num < Tera Then
            ValueTXT = Val(LTrim(RTrim(Str(System.Math.Round(num / Giga, dec))))) * Giga
        ElseIf num >= Mega And num < Giga Then
            ValueTXT = Val(LTrim(RTrim(Str(System.Math.Round(num / Mega, dec))))) * Mega
        ElseIf num >= 1024 And num < Mega Then
            ValueTXT = Val(LTrim(RTrim(Str(System.Math.Round(num / 1024, dec))))) * 1024
        ElseIf num < 1024 Then
            ' Counts under 1024 are returned without any rounding.
            ValueTXT = Val(LTrim(RTrim(Str(num))))
        End If
        MyRound = ValueTXT
    End Function
End Module
