' Holds the native CPU and computer-name imports, byte-size constants, the shared structures and
' module-level state, and two helpers that scale a byte count to its largest fitting unit: HFormat
' returns it as display text, and MyRound returns it as a number of bytes rounded at that unit.
Option Explicit On
Imports Microsoft.Win32
Imports System
Imports System.IO
Imports System.Security.Cryptography

Module Declaretion

    REM API Function
    Declare Function GetComputerName Lib "kernel32" Alias "GetComputerNameA" (ByVal lpBuffer As String, ByRef nSize As Integer) As Integer
    Declare Function InitCPU Lib "CPUInfo" Alias "InitCPU" () As Short
    Declare Function GetCPUType Lib "CPUInfo" Alias "GetCPUType" () As Integer
    Declare Function GetCPUFamily Lib "CPUInfo" Alias "GetCPUFamily" () As Integer
    Declare Function GetCPUModel Lib "CPUInfo" Alias "GetCPUModel" () As Integer
    Declare Function GetCPUStepping Lib "CPUInfo" Alias "GetCPUStepping" () As Integer
    Declare Function GetCPUSpeed Lib "CPUInfo" Alias "GetCPUSpeed" () As Integer
    Declare Function GetCPUVendorCode Lib "CPUInfo" Alias "GetCPUVendorCode" () As Integer


#Region "定数"
    ''' <summary>
    ''' Binary units: Tera is 2^40 and needs Double because it exceeds Integer, while Giga (2^30)
    ''' and Mega (2^20) still fit in Integer.
    ''' </summary>
    Private Const Tera As Double = 1099511627776
    Private Const Giga As Integer = 1073741824
    Private Const Mega As Integer = 1048576

#End Region

    REM Arrayのメンバ構造体
    Public Structure Appl
        Dim ApplName As String
        Dim ApplType As String
        Dim Licence As String
        Dim Date_Renamed As String
    End Structure

    REM Logの動的チェックの為
    Public PreviousLogMessage As String

    REM ドライブ情報を取る為に使います
    Public Structure DriveInfo
        Dim DriveLetter As String
        Dim DrivePath As String
        Dim DriveType As Integer
        Dim StrTotal As String
        Dim StrUsed As String
        Dim StrFree As String
        Dim TotalBytes As Long
        Dim UsedBytes As Long
        Dim FreeBytes As Long
    End Structure

    REM NICの構造体がを作る
    Public NICs() As Declares.NIC_Info

    REM 浮動小数点とベースの変換問題
    Public Function HFormat(ByRef num As Object, ByRef dec As Short) As String
        Dim kTera As Object
        Dim kGiga As Object
        Dim kMega As Object
        Dim Kbyte As Object
        Dim ValueTXT As String

        ' All four scaled values are computed up front and only the one matching the range below
        ' is used; dec is the number of decimals kept.
        kTera = System.Math.Round((num / Tera), dec)
        kGiga = System.Math.Round((num / Giga), dec)
        kMega = System.Math.Round((num / Mega), dec)
        Kbyte = System.Math.Round((num / 1024), dec)

        ' Each branch picks the largest unit not above num; for example, 1610612736 is at least
        ' Giga, so kGiga is 1.5 and the text is "1.5 GB".
        If num >= Tera Then
            ' Str adds a leading space for non-negative numbers, which LTrim removes; Str always
            ' uses a period as the decimal separator.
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
        Return ValueTXT

    End Function

    ''' <summary>
    ''' Returns num rounded at its display unit and converted back to bytes; with dec 0, 1610612736
    ''' gives Round(1.5) = 2 (Math.Round rounds halves to even), so the result is 2147483648.
    ''' </summary>
    Public Function MyRound(ByRef num As Object, ByRef dec As Short) As Double
        If num >= Tera Then
            ' The Str-then-Val round trip is culture-independent, because both functions always
            ' use a period as the decimal separator.
            MyRound = Val(LTrim(RTrim(Str(System.Math.Round((num / Tera), dec))))) * Tera
        ElseIf num >= Giga And num < Tera Then
            MyRound = Val(LTrim(RTrim(Str(System.Math.Round((num / Giga), dec))))) * Giga
        ElseIf num >= Mega And num < Giga Then
            MyRound = Val(LTrim(RTrim(Str(System.Math.Round((num / Mega), dec))))) * Mega
        ElseIf num >= 1024 And num < Mega Then
            MyRound = Val(LTrim(RTrim(Str(System.Math.Round((num / 1024), dec))))) * 1024
        ElseIf num < 1024 Then
            MyRound = Val(LTrim(RTrim(Str(num))))
        End If
    End Function

End Module
