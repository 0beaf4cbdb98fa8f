Imports Microsoft.VisualBasic.Compatibility


''' <summary>
''' Reads the adapter table and the IP address table through the IP Helper API and hands the
''' adapters, except loopback, to a NICs_INFO.
''' </summary>
Public Class NICs_INFO_NT
    Const MAX_INTERFACE_NAME_LEN = 256
    Const ERROR_SUCCESS = 0
    Const MAXLEN_IFDESCR = 256
    Const MAXLEN_PHYSADDR = 8
    Const MIB_IF_OPER_STATUS_NON_OPERATIONAL = 0
    Const MIB_IF_OPER_STATUS_UNREACHABLE = 1
    Const MIB_IF_OPER_STATUS_DISCONNECTED = 2
    Const MIB_IF_OPER_STATUS_CONNECTING = 3
    Const MIB_IF_OPER_STATUS_CONNECTED = 4
    Const MIB_IF_OPER_STATUS_OPERATIONAL = 5
    Const MIB_IF_TYPE_OTHER = 1
    Const MIB_IF_TYPE_ETHERNET = 6
    Const MIB_IF_TYPE_TOKENRING = 9
    Const MIB_IF_TYPE_FDDI = 15
    Const MIB_IF_TYPE_PPP = 23
    Const MIB_IF_TYPE_LOOPBACK = 24
    Const MIB_IF_TYPE_SLIP = 28
    Const MIB_IF_ADMIN_STATUS_UP = 1
    Const MIB_IF_ADMIN_STATUS_DOWN = 2
    Const MIB_IF_ADMIN_STATUS_TESTING = 3


    ''' <summary>
    ''' Holds only non-loopback adapters, in table order, so a slot's position is not its position
    ''' in the native table.
    ''' </summary>
    Dim NICs() As NIC_Info

    Private Declare Function GetIpAddrTable Lib "iphlpapi.dll" (ByVal ipAddrTable() As Byte, ByRef dwSize As Integer, ByVal bOrder As Integer) As Integer
    Private Declare Function GetIfTable Lib "iphlpapi.dll" (ByVal pIfTable() As Byte, ByRef pdwSize As Integer, ByVal bOrder As Integer) As Integer
    ''' <summary>
    ''' Rows are found by stepping Marshal.SizeOf(MIB_IFROW) bytes through the buffer, so every
    ''' field size here must match the native row layout.
    ''' </summary>
    Structure MIB_IFROW
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=MAX_INTERFACE_NAME_LEN * 2 - 1)> Dim wszName() As Byte
        Dim dwIndex As Integer 'interface index of this interface
        Dim dwType As Integer 'MIB_IF_TYPE_* (above) of this interface
        Dim dwMtu As Integer ' MTU (maximum size of sendable packet) of this interface
        Dim dwSpeed As Integer 'interface speed
        Dim dwPhysAddrLen As Integer 'length of the physical address
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=MAXLEN_PHYSADDR)> Dim bPhysAddr() As Byte
        'physical address of the interface
        Dim dwAdminStatus As Integer 'administratively-set status of this interface (MIB_IF_ADMIN_STATUS_* above)
        Dim dwOperStatus As Integer 'current operational status of this interface (MIB_IF_OPER_STATUS_* above)
        Dim dwLastChange As Integer 'last state change of this interface, relative to sysUpTime
        Dim dwInOctets As Integer 'bytes received on this interface
        Dim dwInUcastPkts As Integer 'unicast packets received on this interface
        Dim dwInNUcastPkts As Integer 'non-unicast packets received on this interface
        Dim dwInDiscards As Integer 'incoming packets discarded
        Dim dwInErrors As Integer 'incoming packets with errors
        Dim dwInUnknownProtos As Integer 'incoming packets with unknown protocols
        Dim dwOutOctets As Integer 'bytes sent from this interface
        Dim dwOutUcastPkts As Integer 'unicast packets sent from this interface
        Dim dwOutNUcastPkts As Integer 'non-unicast packets sent from this interface
        Dim dwOutDiscards As Integer 'outgoing packets discarded
        Dim dwOutErrors As Integer 'outgoing packets with errors
        Dim dwOutQLen As Integer 'output queue length
        Dim dwDescrLen As Integer 'length of bDescr member
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=MAXLEN_IFDESCR)> Dim bDescr() As Byte 'interface description
    End Structure
    ''' <summary>
    ''' Four bytes, three Integers and two Shorts give 24 bytes per row, which is the stride used in
    ''' LoadIPs.
    ''' </summary>
    Structure MIB_IPADDRROW
        Dim dwAddr1 As Byte 'IP Address octet 1
        Dim dwAddr2 As Byte 'IP Address octet 2
        Dim dwAddr3 As Byte 'IP Address octet 3
        Dim dwAddr4 As Byte 'IP Address octet 4
        Dim dwIndex As Integer 'interface index
        Dim dwMask1 As Byte 'subnet mask octet 1
        Dim dwMask2 As Byte 'subnet mask octet 2
        Dim dwMask3 As Byte 'subnet mask octet 3
        Dim dwMask4 As Byte 'subnet mask octet 4
        Dim dwBCastAddr As Integer 'broadcast address
        Dim dwReasmSize As Integer 'reassembly size
        Dim unused1 As Short
        Dim unused2 As Short
    End Structure
    ''' <summary>
    ''' Adapters are gathered first and then given their addresses by LoadIPs. NI always receives
    ''' the count and the array, even when the table could not be read.
    ''' </summary>
    Public Sub LoadNIC_Info_NT4(ByRef NI As NICs_INFO)
        Dim lBufferSize As Integer, lRetVal As Integer
        Dim abBuffer() As Byte
        Dim abRowBuffer() As Byte
        Dim lCountBack As Integer
        Dim lNumberOfInterfaces As Integer
        'attempt to fill abBuffer() with MIB_IFROW data. The first call
        ' only returns the needed buffer size in lBufferSize.

        lRetVal = GetIfTable(Nothing, lBufferSize, 1)
        ' If the size query returns no size, no adapter is recorded, but LoadIPs still runs and NI
        ' is still filled.
        If lBufferSize > 0 Then
            'enlarge abBuffer() to hold all the data that GetIfTable() should
            ' place in it

            ReDim abBuffer(lBufferSize - 1)
            lRetVal = GetIfTable(abBuffer, lBufferSize, 1)
            'was the call to GetIfTable() successful?
            If lRetVal = ERROR_SUCCESS Then
                'convert first four bytes of abBuffer() to the number of entries
                lNumberOfInterfaces = abBuffer(3) * 16777216.0 + _
                    abBuffer(2) * 65536.0 + abBuffer(1) * 256.0 + abBuffer(0)
                'copy MIB_IFROW data from abBuffer(). Note the offset
                ' of 4 bytes

                NumberOfInterfaces = 0
                ' The count is little-endian, so the bytes 03 00 00 00 give 3 rows.
                For lCountBack = 1 To lNumberOfInterfaces
                    Dim NI_T As New NIC_Info()

                    Dim LWC_AddrTable As New MIB_IFROW()
                    ReDim abRowBuffer(System.Runtime.InteropServices.Marshal.SizeOf(LWC_AddrTable))

                    ' Rows start after the 4-byte count. Row n begins at 4 + (n - 1) * row size.
                    Array.Copy(abBuffer, _
                        4 + (lCountBack - 1) * _
                        System.Runtime.InteropServices.Marshal.SizeOf(LWC_AddrTable), _
                        abRowBuffer, _
                        0, System.Runtime.InteropServices.Marshal.SizeOf(LWC_AddrTable))

                    ' Raw bytes are copied into the structure, so the size passed must not exceed
                    ' the size of MIB_IFROW.
                    LibWrapNT.CopyMemoryIFRow(LWC_AddrTable, abRowBuffer, _
                        System.Runtime.InteropServices.Marshal.SizeOf(LWC_AddrTable))


                    'Loopback interface.
                    If LWC_AddrTable.dwType = MIB_IF_TYPE_LOOPBACK Then
                        ' Skipped before the count grows, so NICs never has an empty slot for a
                        ' loopback adapter.
                        Continue For
                    End If
                    NumberOfInterfaces += 1
                    ReDim Preserve NICs(NumberOfInterfaces - 1)

                    With NI_T
                        .SetDescription(TrimNull(LWC_AddrTable.bDescr))
                        .SetId(LWC_AddrTable.dwIndex)

                        Dim macAdress As String = ""
                        Dim iCounter As Integer
                        ' bPhysAddr holds 8 bytes, so this loop relies on dwPhysAddrLen being no
                        ' more than MAXLEN_PHYSADDR.
                        For iCounter = 0 To LWC_AddrTable.dwPhysAddrLen - 1
                            ' Each byte becomes two zero-padded hex digits, so the bytes 0 and 26
                            ' give "00-1A".
                            macAdress = macAdress & Right("0" & Hex(LWC_AddrTable.bPhysAddr(iCounter)), 2)
                            If iCounter < LWC_AddrTable.dwPhysAddrLen - 1 Then
                                macAdress = macAdress & "-"
                            End If
                        Next

                        .SetMACAddress(macAdress)
                    End With
                    NICs(NumberOfInterfaces - 1) = NI_T
                Next lCountBack
            End If
        End If

        ' Must run after the adapter loop, because IP rows are matched against the dwIndex values
        ' already stored in NICs.
        LoadIPs()

        NI.setNumOfNics(NumberOfInterfaces)
        NI.SetNICS(NICs)

    End Sub

    Private Sub LoadIPs()
        Dim lBufferSize As Integer, lRetVal As Integer
        Dim abBuffer() As Byte
        Dim abRowBuffer() As Byte
        Dim lCountBack As Integer
        Dim lNumberOfInterfaces As Integer
        'attempt to fill abBuffer() with MIB_IPADDRROW data. The first call
        ' only returns the needed buffer size in lBufferSize.

        lRetVal = GetIpAddrTable(Nothing, lBufferSize, 1)
        If lBufferSize > 0 Then
            'enlarge abBuffer() to hold all the data that GetIpAddrTable() should
            ' place in it
            ReDim abBuffer(lBufferSize - 1)
            lRetVal = GetIpAddrTable(abBuffer, lBufferSize, 1)
            'was the call to GetIpAddrTable() successful?
            If lRetVal = ERROR_SUCCESS Then
                'convert first four bytes of abBuffer() to the number of entries
                lNumberOfInterfaces = abBuffer(3) * 16777216.0 + _
                    abBuffer(2) * 65536.0 + abBuffer(1) * 256.0 + abBuffer(0)
                'copy MIB_IPADDRROW data from abBuffer(). Note the offset
                ' of 4 bytes
                For lCountBack = 1 To lNumberOfInterfaces
                    Dim LWC_AddrTable As New MIB_IPADDRROW
                    ReDim abRowBuffer(System.Runtime.InteropServices.Marshal.SizeOf(LWC_AddrTable))

                    ' With 24-byte rows, the third row starts at 4 + 2 * 24 = 52.
                    Array.Copy(abBuffer, _
                        4 + (lCountBack - 1) * _
                        System.Runtime.InteropServices.Marshal.SizeOf(LWC_AddrTable), _
                        abRowBuffer, _
                        0, System.Runtime.InteropServices.Marshal.SizeOf(LWC_AddrTable))

                    LibWrapNT.CopyMemoryIPAddrRow(LWC_AddrTable, abRowBuffer, _
                        System.Runtime.InteropServices.Marshal.SizeOf(LWC_AddrTable))


                    'Find the apropriate adapter for this IP and
                    ' make changes

                    Dim II As Short
                    ' Matching is by interface index, not by position. An adapter with several
                    ' addresses keeps the last one read, and rows for skipped loopback adapters
                    ' match nothing.
                    For II = 0 To NumberOfInterfaces - 1
                        If Not NICs(II) Is Nothing AndAlso NICs(II).GetId() = LWC_AddrTable.dwIndex Then
                            ' The address is stored in network byte order, so the octets read in
                            ' memory order give the dotted form, such as 192.168.1.10.
                            NICs(II).SetIPAddress(LWC_AddrTable.dwAddr1.ToString() & "." & LWC_AddrTable.dwAddr2.ToString() & "." & LWC_AddrTable.dwAddr3.ToString() & "." & LWC_AddrTable.dwAddr4.ToString())
                            NICs(II).SetNetMask(LWC_AddrTable.dwMask1.ToString() & "." & LWC_AddrTable.dwMask2.ToString() & "." & LWC_AddrTable.dwMask3.ToString() & "." & LWC_AddrTable.dwMask4.ToString())
                        End If
                    Next
                Next lCountBack
            End If
        End If

    End Sub

    'cuts off first null and anything after it
    'from sent string and returns it
    Private Function TrimNull(ByRef str_array() As Byte) As String
        Dim I As Integer
        Dim Text As String
        For I = 0 To str_array.Length() - 1
            If str_array(I) <> 0 Then
                Text = Text & Chr(str_array(I))
            Else
                I = str_array.Length()
            End If
        Next I
        Return (Text)
    End Function

    Public Class LibWrapNT
        ''' <summary>
        ''' RtlMoveMemory copies bytes without checks, so size must not exceed the target structure.
        ''' </summary>
        Declare Auto Sub CopyMemoryIFRow Lib "Kernel32.dll" Alias "RtlMoveMemory" (ByRef dest As MIB_IFROW, ByVal source As Byte(), ByVal size As Integer)
        Declare Auto Sub CopyMemoryIPAddrRow Lib "Kernel32.dll" Alias "RtlMoveMemory" (ByRef dest As MIB_IPADDRROW, ByVal source As Byte(), ByVal size As Integer)
    End Class

End Class
