Imports System.Runtime.InteropServices
Module MemoryInfo
    Public Declare Function GlobalMemoryStatusEx Lib "kernel32" (ByRef lpBuffer As MEMORYSTATUS) As Integer
    Private Const Tera As Double = 1024 ^ 4
    Private Const Giga As Integer = 1024 ^ 3
    Private Const Mega As Integer = 1024 ^ 2
    Public Function GetPhysMem() As Decimal
        Dim Mem_Status As MEMORYSTATUS
        ' The length must be set before the call. Two Integers and seven 64-bit sizes make 64
        ' bytes; the sizes are not capped at 4 GiB, whatever the process's bitness. Len refuses
        ' a structure with 64-bit fields, so the marshalled size is taken.
        Mem_Status.dwLength = Marshal.SizeOf(Mem_Status)
        Call GlobalMemoryStatusEx(Mem_Status)
        GetPhysMem = Mem_Status.dwTotalPhys
    End Function
    Public Function StrGetMem() As String
        Dim AmountOfMemoryFromAPI As Decimal

        AmountOfMemoryFromAPI = MemoryInfo.GetPhysMem()
        Dim TempString As String = HFormat(AmountOfMemoryFromAPI, 0)

        StrGetMem = TempString
    End Function

    Public Structure MEMORYSTATUS
        Dim dwLength As Integer
        '    Total Number of bytes of physical memory
        '    Number of bytes of Physical memory Used
        '    Number of bytes of physical memory available for allocation
        '    Total Number of bytes of paging file
        '    Number of bytes of paging file in use
        '    Number of bytes allocated to only the calling process
        '        Not in use or a reservation
        '    Number of unreserved and uncommitted memory bytes available
        '        in the process's address space
        '    Number of unreserved and uncommitted bytes in the extended part of the address space

        Dim dwMemoryLoad As Integer
        Dim dwTotalPhys As ULong
        Dim dwAvailPhys As ULong
        Dim dwTotalPageFile As ULong
        Dim dwAvailPageFile As ULong
        Dim dwTotalVirtual As ULong
        Dim dwAvailVirtual As ULong
        Dim dwAvailExtendedVirtual As ULong
    End Structure
End Module
