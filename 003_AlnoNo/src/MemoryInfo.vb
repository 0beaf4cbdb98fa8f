Imports System.Runtime.InteropServices
Module MemoryInfo
    Public Declare Sub GlobalMemoryStatus Lib "kernel32" (ByRef lpBuffer As MEMORYSTATUS)
    Private Const Tera As Double = 1024 ^ 4
    Private Const Giga As Integer = 1024 ^ 3
    Private Const Mega As Integer = 1024 ^ 2
    Public Function GetPhysMem() As Decimal
        Dim Mem_Status As MEMORYSTATUS
        ' The length must be set before the call. Eight Integers make 32 bytes.
        Mem_Status.dwLength = Len(Mem_Status)
        Call GlobalMemoryStatus(Mem_Status)
        ' The total is read as a signed Integer, so 2 GiB or more shows as negative. Adding 2^32
        ' restores it, so -2147483648 becomes 2147483648.
        If Mem_Status.dwTotalPhys >= 0 Then GetPhysMem = Mem_Status.dwTotalPhys Else GetPhysMem = CDec(Mem_Status.dwTotalPhys) + CDec(2 ^ 32)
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

        Dim dwMemoryLoad As Integer
        Dim dwTotalPhys As Integer
        Dim dwAvailPhys As Integer
        Dim dwTotalPageFile As Integer
        Dim dwAvailPageFile As Integer
        Dim dwTotalVirtual As Integer
        Dim dwAvailVirtual As Integer
    End Structure
End Module
