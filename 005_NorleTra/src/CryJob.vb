''' <summary>
''' Turns text into a hex-like string and back, and uses that encoding to keep a short option string
''' in a file. CryEncodeData prefixes a nine-byte header of digit characters (type, version,
''' five-digit character count), passes each byte through CrypTbl and spells each result as two
''' MaruTbl characters; CryDecodeData undoes these steps and returns the header count separately.
''' WritePkOptionCrp wraps the option in random padding plus a two-character XOR checksum before
''' encoding; ReadPkOptionCrp checks length and checksum, then takes the option from fixed
''' positions, so writer and reader must keep the same layout.
''' </summary>
Module CryJob

    ''' <summary>
    ''' Header fields in the order they are emitted; each holds one digit, and Asc of the field
    ''' gives that digit's character code, which is what gets substituted.
    ''' </summary>
    Public Structure typCryHeader
        Dim Type0 As Byte
        Dim Type1 As Byte
        Dim Ver0 As Byte
        Dim Ver1 As Byte
        Dim Len0 As Byte
        Dim Len1 As Byte
        Dim Len2 As Byte
        Dim Len3 As Byte
        Dim Len4 As Byte
    End Structure

    ''' <summary>
    ''' 256-entry substitution table indexed by byte value: encoding emits CrypTbl(b), and
    ''' decode_crytbl_nd recovers b by searching for the index whose entry equals the stored byte.
    ''' </summary>
    Dim CrypTbl() As Byte = _
                 {0, 1, 2, 3, 4, 5, 6, 7, 8, 9, _
                  10, 11, 12, 13, 14, 15, 16, 17, 18, _
                  19, 20, 21, 22, 23, 24, 25, 26, 27, _
                  28, 29, 30, 31, 52, 80, 124, 91, 126, _
                  97, 34, 118, 103, 56, 61, 98, 55, 37, _
                  114, 76, 116, 42, 65, 68, 115, 50, 99, _
                  32, 111, 70, 74, 119, 67, 39, 47, 60, _
                  113, 51, 125, 33, 84, 83, 41, 107, 57, _
                  48, 109, 77, 81, 96, 75, 88, 106, 95, _
                  94, 89, 73, 86, 64, 110, 53, 79, 85, _
                  38, 122, 54, 36, 93, 59, 78, 112, 92, _
                  49, 46, 105, 123, 121, 101, 45, 40, 90, _
                  43, 69, 108, 35, 63, 100, 117, 104, 120, _
                  87, 82, 62, 71, 102, 44, 72, 58, 66, _
                  127, 132, 174, 236, 248, 190, 200, 220, 147, _
                  134, 133, 210, 213, 154, 234, 206, 149, 139, _
                  141, 215, 142, 201, 150, 175, 146, 180, 230, _
                  207, 222, 217, 143, 131, 218, 144, 157, 129, _
                  186, 158, 192, 212, 235, 159, 191, 226, 202, _
                  204, 195, 228, 229, 208, 223, 254, 153, 221, _
                  162, 225, 238, 138, 205, 171, 152, 237, 240, _
                  160, 178, 227, 198, 232, 163, 219, 161, 242, _
                  167, 252, 211, 247, 193, 209, 216, 231, 136, _
                  189, 184, 244, 214, 203, 253, 148, 182, 173, _
                  166, 183, 250, 188, 199, 177, 145, 251, 239, _
                  130, 241, 137, 156, 128, 187, 179, 170, 172, _
                  245, 243, 151, 246, 233, 176, 140, 185, 135, _
                  194, 169, 249, 168, 197, 165, 155, 196, 181, _
                  164, 224, 255}

    ''' <summary>
    ''' Maps a 4-bit value n to the one-character string MaruTbl(n); decode_cnv is the reverse
    ''' lookup.
    ''' </summary>
    Dim MaruTbl() As String = {"f", "e", "d", "c", "b", "a", "9", "8", "7", _
                               "6", "5", "4", "3", "2", "1", "0"}
    Dim abc(2) As Byte

    ''' <summary>
    ''' Round trip: encodes and decodes a string mixing double-byte and ASCII characters, then
    ''' writes an option file and reads it back.
    ''' </summary>
    Function SampleCode()
        Dim enc As String
        Dim dec As String
        Dim encLen As Integer
        Dim decLen As Integer
        Dim fromData As String
        Dim st As Integer
        Dim ReadRes As Integer

        fromData = "あいうえお1234医療4566かきくけご"
        st = fromData.Length
        CryEncodeData(fromData, st, enc, encLen)
        CryDecodeData(enc, encLen, dec, decLen)
        WritePkOptionCrp("i:\temp\PkOpt.Cfg", "OXS-")
        ReadRes = ReadPkOptionCrp("i:\temp\PkOpt.Cfg", dec)

    End Function

    ''' <summary>
    ''' The count is raised before ReDim, so index 0 is never filled and data sits at 1 to
    ''' EncDatBCnt, which is why every caller loops from 1.
    ''' </summary>
    Function SetEncDatB(ByRef EncDatB() As Byte, _
                        ByRef EncDatBCnt As Integer, _
                        ByVal Dat As Byte)
        EncDatBCnt = EncDatBCnt + 1
        ReDim Preserve EncDatB(EncDatBCnt)
        EncDatB(EncDatBCnt) = Dat

    End Function


    ''' <summary>
    ''' Results come back only through EncData and EncLen. Len counts characters, so a double-byte
    ''' character adds two bytes but counts once; three ASCII characters give EncLen = (9 + 3) × 2 =
    ''' 36.
    ''' </summary>
    Function CryEncodeData(ByVal data As String, ByVal Len As Integer, _
                           ByRef EncData As String, ByRef EncLen As Integer)
        Dim x1 As String
        Dim x2 As Integer
        Dim x3 As Integer
        Dim x4 As Integer
        Dim x5 As Byte
        Dim x6 As Integer
        Dim ss1 As String
        Dim EncDatB() As Byte
        Dim EncDatBCnt As Integer

        EncDatBCnt = 0
        x6 = Len + 9

        Dim ch As typCryHeader
        ch.Type0 = "0"
        ch.Type1 = "1"
        ch.Ver0 = "0"
        ch.Ver1 = "1"
        ss1 = CStr(Len)
        ' Pads to exactly five digits, e.g. 23 becomes "00023"; a count above 99999 keeps only its
        ' last five digits.
        ss1 = Right("00000" & Trim(ss1), 5)
        ch.Len0 = Mid(ss1, 1, 1)
        ch.Len1 = Mid(ss1, 2, 1)
        ch.Len2 = Mid(ss1, 3, 1)
        ch.Len3 = Mid(ss1, 4, 1)
        ch.Len4 = Mid(ss1, 5, 1)

        Dim CryDatEnd As String
        CryDatEnd = ""

        x5 = CrypTbl(Asc(ch.Type0))
        SetEncDatB(EncDatB, EncDatBCnt, x5)

        x5 = CrypTbl(Asc(ch.Type1))
        SetEncDatB(EncDatB, EncDatBCnt, x5)

        x5 = CrypTbl(Asc(ch.Ver0))
        SetEncDatB(EncDatB, EncDatBCnt, x5)

        x5 = CrypTbl(Asc(ch.Ver1))
        SetEncDatB(EncDatB, EncDatBCnt, x5)

        x5 = CrypTbl(Asc(ch.Len0))
        SetEncDatB(EncDatB, EncDatBCnt, x5)

        x5 = CrypTbl(Asc(ch.Len1))
        SetEncDatB(EncDatB, EncDatBCnt, x5)

        x5 = CrypTbl(Asc(ch.Len2))
        SetEncDatB(EncDatB, EncDatBCnt, x5)

        x5 = CrypTbl(Asc(ch.Len3))
        SetEncDatB(EncDatB, EncDatBCnt, x5)

        x5 = CrypTbl(Asc(ch.Len4))
        SetEncDatB(EncDatB, EncDatBCnt, x5)

        For x6 = 1 To Len
            x1 = Mid(data, x6, 1)
            ' Asc gives the code in the system ANSI code page; a code outside 0–255, negative ones
            ' included, is a double-byte character and is emitted as high byte then low byte, each
            ' through CrypTbl.
            x2 = Asc(x1)
            x3 = (x2 >> 8) And &HFF
            x4 = x2 And &HFF

            If x2 >= 256 Or x2 < 0 Then
                x5 = CrypTbl(x3)
                SetEncDatB(EncDatB, EncDatBCnt, x5)
                x5 = CrypTbl(x4)
                SetEncDatB(EncDatB, EncDatBCnt, x5)
            Else
                x5 = CrypTbl(x2)
                SetEncDatB(EncDatB, EncDatBCnt, x5)
            End If
        Next
        EncData = ""
        Dim st = EncDatBCnt
        ' Low nibble first: a substituted byte &H3A gives MaruTbl(10) then MaruTbl(3), i.e. "5c".
        For x6 = 1 To st
            x2 = EncDatB(x6) And &HF
            EncData = EncData & MaruTbl(x2)
            x2 = (EncDatB(x6) >> 4) And &HF
            EncData = EncData & MaruTbl(x2)
        Next
        EncLen = EncData.Length

    End Function


    ''' <summary>
    ''' DecLen receives the count read from the header rather than the length of DecData, so a
    ''' caller can compare the two.
    ''' </summary>
    Function CryDecodeData(ByVal data As String, ByVal Len As Integer, _
                           ByRef DecData As String, ByRef DecLen As Integer)
        Dim x1 As String
        Dim x2 As Integer
        Dim x3 As Integer
        Dim x4 As String
        Dim EncDatB() As Byte
        Dim EncDatBCnt As Integer
        Dim DecDat1 As Integer
        Dim DecDat2 As Integer

        EncDatBCnt = 0
        Dim st = data.Length
        For y = 1 To st
            ' Odd positions give the low nibble, the next even one the high nibble; a trailing odd
            ' character is never stored. decode_cnv returns 16 for a character outside MaruTbl.
            If y Mod 2 <> 0 Then
                x1 = Mid(data, y, 1)
                x2 = decode_cnv(x1)
            Else
                x1 = Mid(data, y, 1)
                x3 = decode_cnv(x1)
                x2 = x2 + ((x3 << 4) And &HF0)
                SetEncDatB(EncDatB, EncDatBCnt, x2)
            End If
        Next

        DecData = ""
        DecDat1 = 0
        DecDat2 = 0
        st = EncDatBCnt
        For y = 1 To st
            x1 = EncDatB(y)
            ' Bytes 1 to 9 are the header; only 5 to 9 are read, as decimal digits, e.g. "00023"
            ' sums to 20 + 3 = 23. Type and version bytes are not checked.
            If y > 9 Then
                x2 = decode_crytbl_nd(x1)
                If DecDat2 = 0 Then
                    ' Codes below 128 or in &HA1–&HDF stand alone; any other byte is held as a
                    ' lead byte and joined with the next, e.g. &H82 then &HA0 gives Chr(&H82A0).
                    If x2 < 128 Or (x2 >= &HA1 And x2 <= &HDF) Then
                        DecData = DecData & Chr(x2)
                    Else
                        DecDat2 = x2
                    End If
                Else
                    x3 = DecDat2 * 256 + x2
                    DecData = DecData & Chr(x3)
                    DecDat2 = 0
                End If
            Else
                x4 = Chr(decode_crytbl_nd(x1))
                Try
                    Select Case y
                        Case 5
                            DecDat1 = DecDat1 + CInt(x4) * 10000
                        Case 6
                            DecDat1 = DecDat1 + CInt(x4) * 1000
                        Case 7
                            DecDat1 = DecDat1 + CInt(x4) * 100
                        Case 8
                            DecDat1 = DecDat1 + CInt(x4) * 10
                        Case 9
                            DecDat1 = DecDat1 + CInt(x4)
                    End Select
                Catch ex As Exception
                    DecDat1 = 0
                    Exit For
                End Try
            End If
        Next
        DecLen = DecDat1
    End Function

    ''' <summary>
    ''' Linear search; returns the first matching index, or 0 when no entry matches.
    ''' </summary>
    Function decode_crytbl_nd(ByVal ent As Byte) As Integer
        For j = 0 To 255
            If CrypTbl(j) = ent Then
                Return j
            End If
        Next
        Return 0

    End Function

    Function decode_crytbl(ByVal ent As String) As Integer
        For j = 0 To 255
            If CrypTbl(j) = Asc(ent) Then
                Return j
            End If
        Next
        Return 0

    End Function

    Function decode_cnv(ByVal ent As String) As Integer
        For j = 0 To 15
            If MaruTbl(j) = ent Then
                Return j
            End If
        Next
        Return 16
    End Function


    ''' <summary>
    ''' Plain record: 101 random characters, "A1" at 102–103, OPStr from 104, then 123 + (32 −
    ''' OPStr.Length) random characters, so any option up to 155 characters gives 258, plus two
    ''' checksum characters for 260. Returns WriteEncFile's result.
    ''' </summary>
    Function WritePkOptionCrp(ByVal FileName As String, _
                              ByVal OPStr As String)
        Dim rc As Integer
        Dim ch1 As Integer
        Dim ch2 As Integer
        Dim ch3 As Integer
        Dim ch4 As Integer

        Dim st As String
        Dim sum As Integer

        ch1 = 0
        ch2 = 0
        ch3 = 0
        st = ""

        Randomize()
        For j = 1 To 101
            ' Rnd is in [0, 1), so rc runs from 32 to 119, all codes the decoder treats as
            ' single-byte.
            rc = Int((88 * Rnd()) + 32)
            st = st & Chr(rc)
        Next

        st = st & "A1"

        Dim hnest As Integer
        hnest = 32 - OPStr.Length

        st = st & OPStr

        For j = 1 To (123 + hnest)
            rc = Int((88 * Rnd()) + 32)
            st = st & Chr(rc)
        Next

        ' XOR of &HA5 and every character code; each nibble is offset by &H20, e.g. sum &H5C gives
        ' codes 37 and 44. Only bits 0–7 of sum are written.
        sum = &HA5

        For j = 1 To st.Length
            rc = Asc(Mid(st, j, 1))
            sum = sum Xor rc
        Next

        ch2 = ((sum >> 4) And &HF) + &H20
        ch3 = (sum And &HF) + &H20

        st = st & Chr(ch2) & Chr(ch3)

        Dim EncData As String
        Dim EncLen As Integer
        Dim stl As Integer
        stl = st.Length
        CryEncodeData(st, stl, EncData, EncLen)

        Return WriteEncFile(FileName, EncData)

    End Function

    ''' <summary>
    ''' Returns -1 when the file cannot be opened for output, otherwise 0; encoded text holds only
    ''' MaruTbl characters, so ReadConfigFile's single Input field gets it back whole.
    ''' </summary>
    Function WriteEncFile(ByVal FileName As String, _
                          ByRef Datas As String) As Integer
        Dim fh As Integer
        fh = FreeFile()

        Try
            FileOpen(fh, FileName, OpenMode.Output)
        Catch ex As Exception
            Return -1
        End Try

        Print(fh, Datas)
        FileClose(fh)
        Return 0

    End Function

    ''' <summary>
    ''' Returns -1 file missing or unopenable, -2 decoded length differs from header count, -3 fewer
    ''' than 100 characters, -4/-5 checksum high/low mismatch, 0 on success. OPStr is cleared first,
    ''' so it is empty on any failure.
    ''' </summary>
    Function ReadPkOptionCrp(ByVal FileName As String, _
                             ByRef OPStr As String) As Integer
        Dim x6 As Integer

        OPStr = ""
        Dim ch1 As Integer
        Dim ch2 As Integer
        Dim ch3 As Integer
        Dim EncData As String
        Dim DecData As String
        Dim DecNum As String
        Dim j As Integer
        Dim b2 As Integer
        Dim b3 As Integer
        Dim stl As Integer
        Dim ss1 As String
        Dim sum As Integer

        ch1 = 0
        ch2 = 0
        ch3 = 0

        x6 = ReadConfigFile(FileName, EncData)
        If x6 <> 0 Then
            Return -1
        End If

        stl = EncData.Length
        CryDecodeData(EncData, stl, DecData, DecNum)

        ' DecNum receives the integer count as a String and is compared via CDbl; an empty file
        ' decodes to "" with count 0, passes here and fails at -3.
        If DecData.Length <> CDbl(DecNum) Then
            Return -2
        End If

        If DecData.Length < 100 Then
            Return -3
        End If

        sum = &HA5

        For j = 1 To DecData.Length - 2
            ch1 = Asc(Mid(DecData, j, 1))
            sum = sum Xor ch1
        Next

        ch2 = ((sum >> 4) And &HF) + &H20
        ch3 = (sum And &HF) + &H20

        b2 = Asc(Mid(DecData, DecData.Length - 1, 1))
        b3 = Asc(Mid(DecData, DecData.Length, 1))

        If ch2 <> b2 Then
            Return -4
        End If

        If ch3 <> b3 Then
            Return -5
        End If

        ' The marker sits after the writer's 101 random characters. "A1" takes five characters
        ' from 104, so a four-character option returns with the first padding character; any other
        ' marker takes four and appends "0".
        ss1 = Mid(DecData, 102, 2)
        Select Case ss1
            Case "A1"
                OPStr = Mid(DecData, 104, 5)
            Case Else
                OPStr = Mid(DecData, 104, 4)
                OPStr = OPStr + "0"
        End Select

        Return 0

    End Function

    ''' <summary>
    ''' Returns -1 when the file is missing or cannot be opened; a failed Input is swallowed, so
    ''' Datas stays "" and 0 is still returned.
    ''' </summary>
    Function ReadConfigFile(ByVal FileName As String, ByRef Datas As String) As Integer

        If System.IO.File.Exists(FileName) = False Then
            Return -1
        End If

        Datas = ""
        Dim fh As Integer
        fh = FreeFile()

        Try
            FileOpen(fh, FileName, OpenMode.Input)
        Catch ex As Exception
            Return -1
        End Try

        Try
            Input(fh, Datas)
        Catch ex As Exception
            Exit Try
        End Try
        FileClose(fh)
        Return 0
    End Function


End Module
