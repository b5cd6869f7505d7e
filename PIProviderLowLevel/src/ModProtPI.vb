' Implements the host side of a framed serial protocol on a SerialPort. Outgoing commands are
' packed as SOH, command, STX, arguments separated by US, DC2, four checksum bytes and EOT. Each
' is written, then confirmed by a single ACK, NACK or DC1 byte. Incoming frames are collected from
' the port, located by their EOT and the nearest SOH before it, checksummed, split into argument
' arrays and answered with ACK or NACK. Argument bytes normally travel with 0x80 added and
' checksum bytes are nibbles plus 0x80, so the framing bytes below 0x20 stand out by value. The 5,
' 6 and 11 argument families repeat this logic, and bytes a SendCMD function leaves in BuffOut
' after the ACK are in the form a WaitCMD function takes as its starting buffer.
Option Strict Off
Option Explicit On

Imports Microsoft.VisualBasic.Compatibility
Imports System.IO.Ports

Module ModProtPI
    ''' <summary>
    ''' Framing bytes. SOH opens every frame and is followed directly by the command byte. STX opens
    ''' the first argument, US separates each later one, DC2 closes the argument area, and EOT ends
    ''' the frame after the four checksum bytes.
    ''' </summary>
    Private Const lccSOHb As Short = &H1 'Start of Header
    Private Const lccSTXb As Short = &H2 'Start of Text
    Private Const lccEOTb As Short = &H4 'End of Transmission
    ''' <summary>
    ''' ACK, NACK and DC1 are the one-byte replies the SendCMD functions search for after writing a
    ''' frame. ACK ends the retries, NACK is remembered for the return code, and DC1 is logged as a
    ''' command not available and just fails the attempt.
    ''' </summary>
    Private Const lccACKb As Short = &H6
    Private Const lccDC1 As Short = &H11
    Private Const lccNACKb As Short = &H15
    Private Const lccRSb As Short = &H1E 'record separator
    ''' <summary>
    ''' Public, unlike the other framing bytes. ValidateFrame also writes this value back into Arg3
    ''' when it joins the fields of a 161 response, and StripArg leaves it unchanged there because
    ''' it is below 0x80.
    ''' </summary>
    Public Const lccUSb As Short = &H1F 'unit separator
    Private Const lccDC2b As Short = &H12
    ''' <summary>
    ''' Same value as the 2 that ProtPI_SendCMD and its 6 and 11 argument variants return when a
    ''' NACK was received and no ACK followed in any later attempt.
    ''' </summary>
    Public Const glcIsNACK As Short = &H2S

    ''' <summary>
    ''' Request codes sit in the 0x60 range. Each response code below equals its request code plus
    ''' 0x40, for example lcc_CMD_ASK_INFO 0x65 and lcc_CMD_RISP_INFO 0xA5.
    ''' </summary>
    Public Const lcc_CMD_ASK_INFO As Short = &H65S
    Public Const lcc_CMD_ASK_VOCE_MENU As Short = &H61S
    Public Const lcc_CMD_ASK_CONF As Short = &H64S
    Public Const lcc_CMD_ASK_TESTO As Short = &H60S
    Public Const lcc_CMD_ASK_ANTIFURTO As Short = &H66S
    Public Const lcc_CMD_ASK_AMB_DS As Short = &H67S
    Public Const lcc_CMD_ASK_SORG_DS As Short = &H68S
    Public Const lcc_CMD_ASK_TERMO As Short = &H69S
    Public Const lcc_CMD_ASK_GRAFICA As Short = &H6D

    ''' <summary>
    ''' Codes in the 0x20 range. Each is 0x80 below the response code with the same suffix, for
    ''' example lcc_CMD_MEM_CONF 0x24 and lcc_CMD_RISP_CONF 0xA4. MakeLogProt treats
    ''' lcc_CMD_MEM_VOCE_MENU specially when splitting its arguments for the log.
    ''' </summary>
    Public Const lcc_CMD_MEM_VOCE_MENU As Short = &H21S
    Public Const lcc_CMD_MEM_TESTO As Short = &H20S
    Public Const lcc_CMD_MEM_ANTIFURTO As Short = &H26S
    Public Const lcc_CMD_MEM_AMB_DS As Short = &H27S
    Public Const lcc_CMD_MEM_SORG_DS As Short = &H28S
    Public Const lcc_CMD_MEM_TERMO As Short = &H29S
    Public Const lcc_CMD_MEM_CONF As Short = &H24S
    Public Const lcc_CMD_MEM_FPGA As Short = &H2CS
    Public Const lcc_CMD_MEM_INFO As Short = &H25S
    Public Const lcc_CMD_MEM_GRAFICA As Short = &H2DS

    ''' <summary>
    ''' None of these command values equals a framing byte, so a command byte right after SOH is not
    ''' mistaken for a delimiter when frames are parsed by value.
    ''' </summary>
    Public Const lcc_CMD_DEL_GRAFICA As Short = &HE7S

    ''' <summary>
    ''' Response codes the WaitCMD functions are asked to wait for. lcc_CMD_RISP_TESTO is 0xA0,
    ''' which is 160, and lcc_CMD_RISP_VOCE_MENU is 0xA1, which is 161. These are the two literals
    ''' that ValidateFrame and its variants test to change how arguments are split and logged.
    ''' </summary>
    Public Const lcc_CMD_RISP_CONF As Short = &HA4S
    Public Const lcc_CMD_RISP_VOCE_MENU As Short = &HA1S
    Public Const lcc_CMD_RISP_INFO As Short = &HA5S
    Public Const lcc_CMD_RISP_TESTO As Short = &HA0S
    Public Const lcc_CMD_RISP_AMB_DS As Short = &HA7S
    Public Const lcc_CMD_RISP_ANTIFURTO As Short = &HA6S
    Public Const lcc_CMD_RISP_SORG_DS As Short = &HA8S
    Public Const lcc_CMD_RISP_TERMO As Short = &HA9S
    Public Const lcc_CMD_RISP_GRAFICA As Short = &HADS

    ''' <summary>
    ''' Command codes above 0xE0 that share the 0x80 bit with the responses; they are plain byte
    ''' values here and are framed like any other command.
    ''' </summary>
    Public Const lcc_CMD_START_END_CONFIG As Short = &HE1S
    Public Const lcc_CMD_START_END_PROG As Short = &HE0S
    Public Const lcc_CMD_START_END_UPLOAD As Short = &HE6S

    Public Const glcNoTesto As String = "???"

    ''' <summary>
    ''' Number of write attempts ProtPI_SendCMD makes. The 6 and 11 argument variants and
    ''' ProtPI_SendCMDFREE use a fixed 3 instead. If this is left at 0, ProtPI_SendCMD writes
    ''' nothing and returns 0 with "Cannot send command to device".
    ''' </summary>
    Public glcRetry4Cmd As Integer

    ''' <summary>
    ''' Builds a complete outgoing frame in Bout: SOH and CMD, then, for NumArg above 0, STX before
    ''' Arg1 and US before each later argument up to NumArg. After them come DC2, the four bytes
    ''' MakeCRC computes over everything so far, and EOT. It returns True, or False with ERROUT set
    ''' when any step raises. Bout is rebuilt from nothing, so its previous content is discarded.
    ''' </summary>
    Private Function MakeMSG(ByRef CMD As Byte, ByRef Arg1() As Byte, ByRef Arg2() As Byte, ByRef Arg3() As Byte, ByRef Arg4() As Byte, ByRef Arg5() As Byte, ByRef NumArg As Integer, ByRef Bout() As Byte, ByRef ERROUT As String, Optional ByRef ArgNocEncode As Integer = -1) As Boolean
        'pack the frame based the number of args (up to 5)
        Dim LndxOut As Integer
        Dim LndxPart As Integer
        Dim lngHi As Integer
        Dim LngI As Integer
        Dim Lngx As Integer
        Dim CRCBout() As Byte

        On Error GoTo Errhand
        CRCBout = Nothing

        ' Worked example with NumArg = 0 and CMD 0x65: SOH 01, CMD 65 and DC2 12 sum to 0x78. That
        ' gives the checksum 80 80 87 88 and the eight-byte frame 01 65 12 80 80 87 88 04.
        ReDim Bout(1)
        Bout(0) = lccSOHb '01
        Bout(1) = CMD

        ' LndxOut always points at the last filled byte. Each argument block first grows the array
        ' by one for its delimiter, then by the argument's length, then advances LndxOut over each
        ' copied byte.
        LndxOut = 1

        ' Arguments beyond NumArg are never touched, so their arrays may be Nothing; an argument
        ' within NumArg that is Nothing makes UBound raise and the whole call returns False.
        If NumArg >= 1 Then
            LndxOut = LndxOut + 1
            ReDim Preserve Bout(LndxOut)
            Bout(LndxOut) = lccSTXb
            ' Grows Bout to hold every byte of Arg1 after the STX. With the STX at index 2 and a
            ' three-byte Arg1 (UBound 2), the new upper bound is 2 + 2 + 1 = 5, so indexes 3 to 5
            ' receive the argument. A zero-length argument has UBound -1 and adds nothing but its
            ' delimiter.
            LngI = UBound(Bout) + UBound(Arg1) + 1
            ReDim Preserve Bout(LngI)

            For LndxPart = LBound(Arg1) To UBound(Arg1)
                LndxOut = LndxOut + 1
                ' ArgNocEncode names the one argument, by position, that is copied raw. Every
                ' other argument byte is sent with 0x80 added, so 0x05 goes out as 0x85. The
                ' offset keeps payload bytes clear of the framing bytes that ValidateFrame and
                ' MakeLogProt search for by value. A raw argument has no such protection, and an
                ' encoded byte must be below 0x80 for the sum to fit in a Byte.
                If ArgNocEncode = 1 Then
                    Bout(LndxOut) = Arg1(LndxPart)
                Else
                    Bout(LndxOut) = Arg1(LndxPart) + &H80S
                End If
            Next
        End If

        ' Second argument: the same pattern with a US separator in place of STX, so the receiver
        ' counts arguments by counting separators after the STX.
        If NumArg >= 2 Then
            LndxOut = LndxOut + 1
            ReDim Preserve Bout(LndxOut)
            Bout(LndxOut) = ModProtPI.lccUSb
            LngI = UBound(Bout) + UBound(Arg2) + 1
            ReDim Preserve Bout(LngI)

            For LndxPart = LBound(Arg2) To UBound(Arg2)
                LndxOut = LndxOut + 1
                If ArgNocEncode = 2 Then
                    Bout(LndxOut) = Arg2(LndxPart)
                Else
                    Bout(LndxOut) = Arg2(LndxPart) + &H80S
                End If
            Next
        End If

        ' Third to fifth arguments repeat the block unchanged. Each relies on LndxOut ending
        ' exactly on the last byte the previous block wrote.
        If NumArg >= 3 Then
            LndxOut = LndxOut + 1
            ReDim Preserve Bout(LndxOut)
            Bout(LndxOut) = ModProtPI.lccUSb
            LngI = UBound(Bout) + UBound(Arg3) + 1
            ReDim Preserve Bout(LngI)

            For LndxPart = LBound(Arg3) To UBound(Arg3)
                LndxOut = LndxOut + 1
                If ArgNocEncode = 3 Then
                    Bout(LndxOut) = Arg3(LndxPart)
                Else
                    Bout(LndxOut) = Arg3(LndxPart) + &H80S
                End If
            Next
        End If

        If NumArg >= 4 Then
            LndxOut = LndxOut + 1
            ReDim Preserve Bout(LndxOut)
            Bout(LndxOut) = ModProtPI.lccUSb
            LngI = UBound(Bout) + UBound(Arg4) + 1
            ReDim Preserve Bout(LngI)

            For LndxPart = LBound(Arg4) To UBound(Arg4)
                LndxOut = LndxOut + 1
                If ArgNocEncode = 4 Then
                    Bout(LndxOut) = Arg4(LndxPart)
                Else
                    Bout(LndxOut) = Arg4(LndxPart) + &H80S
                End If
            Next
        End If

        If NumArg >= 5 Then
            LndxOut = LndxOut + 1
            ReDim Preserve Bout(LndxOut)
            Bout(LndxOut) = ModProtPI.lccUSb
            LngI = UBound(Bout) + UBound(Arg5) + 1
            ReDim Preserve Bout(LngI)

            For LndxPart = LBound(Arg5) To UBound(Arg5)
                LndxOut = LndxOut + 1
                If ArgNocEncode = 5 Then
                    Bout(LndxOut) = Arg5(LndxPart)
                Else
                    Bout(LndxOut) = Arg5(LndxPart) + &H80S
                End If
            Next
        End If

        ' DC2 closes the argument area and is the last byte the checksum covers. ValidateFrame
        ' copies the received frame from SOH through DC2 for the same computation, so both sides
        ' sum the same span.
        ReDim Preserve Bout(UBound(Bout) + 1)
        Bout(UBound(Bout)) = lccDC2b
        ' MakeCRC returns a Boolean stored in an Integer, so a failed computation arrives here as
        ' 0 and is raised as a checksum error into the handler.
        lngHi = MakeCRC(Bout, CRCBout)
        If lngHi = 0 Then
            Err.Raise(10001, , "CRC error ")
        End If

        'add the CRC to the message
        ReDim Preserve Bout(UBound(Bout) + 4)

        ' The four checksum bytes go out most significant digit first and each lies between 0x80
        ' and 0x8F, so none of them can be mistaken for SOH, EOT or a separator.
        Bout(UBound(Bout) - 3) = CRCBout(0)
        Bout(UBound(Bout) - 2) = CRCBout(1)
        Bout(UBound(Bout) - 1) = CRCBout(2)
        Bout(UBound(Bout)) = CRCBout(3)

        'add the trail byte EOT (04)
        ReDim Preserve Bout(UBound(Bout) + 1)

        ' EOT is the byte the WaitCMD functions key on when they look for complete frames in
        ' received data.
        Bout(UBound(Bout)) = lccEOTb  '04

        MakeMSG = True

        Exit Function
ErrHand:

        ' Any failure ends here, including a missing argument array or a byte that does not fit
        ' after the offset. ERROUT then starts with "MakeMSG error:" and Bout may hold a partly
        ' built frame.
        ERROUT = "MakeMSG error: " & Err.Description()

        MakeMSG = False

    End Function

    ''' <summary>
    ''' Same frame layout as MakeMSG, extended to six arguments. ProtPI_SendCMD_6ARG is its only
    ''' caller in this module, and it returns True, or False with ERROUT prefixed "MakeMSG_6ARG
    ''' error:".
    ''' </summary>
    Private Function MakeMSG_6ARG(ByRef CMD As Byte, ByRef Arg1() As Byte, ByRef Arg2() As Byte, ByRef Arg3() As Byte, ByRef Arg4() As Byte, ByRef Arg5() As Byte, ByRef Arg6() As Byte, ByRef NumArg As Integer, ByRef Bout() As Byte, ByRef ERROUT As String, Optional ByRef ArgNocEncode As Integer = -1) As Boolean
        'pack the frame based the number of args (up to 6)
        Dim LndxOut As Integer
        Dim LndxPart As Integer
        Dim lngHi As Integer
        Dim LngI As Integer
        Dim Lngx As Integer
        Dim CRCBout() As Byte

        On Error GoTo Errhand
        CRCBout = Nothing

        ' Bout starts over with just SOH and CMD whatever the caller passed in, so the ByRef array
        ' only carries the result out.
        ReDim Bout(1)
        Bout(0) = lccSOHb '01
        Bout(1) = CMD

        LndxOut = 1

        If NumArg >= 1 Then
            LndxOut = LndxOut + 1
            ReDim Preserve Bout(LndxOut)
            Bout(LndxOut) = lccSTXb
            LngI = UBound(Bout) + UBound(Arg1) + 1
            ReDim Preserve Bout(LngI)

            For LndxPart = LBound(Arg1) To UBound(Arg1)
                LndxOut = LndxOut + 1
                ' ArgNocEncode may here also be 6. Any value outside 1 to 6, such as the default
                ' -1, encodes every argument with the 0x80 offset.
                If ArgNocEncode = 1 Then
                    Bout(LndxOut) = Arg1(LndxPart)
                Else
                    Bout(LndxOut) = Arg1(LndxPart) + &H80S
                End If
            Next
        End If

        If NumArg >= 2 Then
            LndxOut = LndxOut + 1
            ReDim Preserve Bout(LndxOut)
            Bout(LndxOut) = ModProtPI.lccUSb
            LngI = UBound(Bout) + UBound(Arg2) + 1
            ReDim Preserve Bout(LngI)

            For LndxPart = LBound(Arg2) To UBound(Arg2)
                LndxOut = LndxOut + 1
                If ArgNocEncode = 2 Then
                    Bout(LndxOut) = Arg2(LndxPart)
                Else
                    Bout(LndxOut) = Arg2(LndxPart) + &H80S
                End If
            Next
        End If

        If NumArg >= 3 Then
            LndxOut = LndxOut + 1
            ReDim Preserve Bout(LndxOut)
            Bout(LndxOut) = ModProtPI.lccUSb
            LngI = UBound(Bout) + UBound(Arg3) + 1
            ReDim Preserve Bout(LngI)

            For LndxPart = LBound(Arg3) To UBound(Arg3)
                LndxOut = LndxOut + 1
                If ArgNocEncode = 3 Then
                    Bout(LndxOut) = Arg3(LndxPart)
                Else
                    Bout(LndxOut) = Arg3(LndxPart) + &H80S
                End If
            Next
        End If

        If NumArg >= 4 Then
            LndxOut = LndxOut + 1
            ReDim Preserve Bout(LndxOut)
            Bout(LndxOut) = ModProtPI.lccUSb
            LngI = UBound(Bout) + UBound(Arg4) + 1
            ReDim Preserve Bout(LngI)

            For LndxPart = LBound(Arg4) To UBound(Arg4)
                LndxOut = LndxOut + 1
                If ArgNocEncode = 4 Then
                    Bout(LndxOut) = Arg4(LndxPart)
                Else
                    Bout(LndxOut) = Arg4(LndxPart) + &H80S
                End If
            Next
        End If

        If NumArg >= 5 Then
            LndxOut = LndxOut + 1
            ReDim Preserve Bout(LndxOut)
            Bout(LndxOut) = ModProtPI.lccUSb
            LngI = UBound(Bout) + UBound(Arg5) + 1
            ReDim Preserve Bout(LngI)

            For LndxPart = LBound(Arg5) To UBound(Arg5)
                LndxOut = LndxOut + 1
                If ArgNocEncode = 5 Then
                    Bout(LndxOut) = Arg5(LndxPart)
                Else
                    Bout(LndxOut) = Arg5(LndxPart) + &H80S
                End If
            Next
        End If

        ' The sixth argument is the only addition over MakeMSG. It gets a US separator and the
        ' same offset, and is skipped entirely when NumArg is below 6.
        If NumArg >= 6 Then
            LndxOut = LndxOut + 1
            ReDim Preserve Bout(LndxOut)
            Bout(LndxOut) = ModProtPI.lccUSb
            LngI = UBound(Bout) + UBound(Arg6) + 1
            ReDim Preserve Bout(LngI)

            For LndxPart = LBound(Arg6) To UBound(Arg6)
                LndxOut = LndxOut + 1
                If ArgNocEncode = 6 Then
                    Bout(LndxOut) = Arg6(LndxPart)
                Else
                    Bout(LndxOut) = Arg6(LndxPart) + &H80S
                End If
            Next
        End If

        ' DC2 follows the last argument written, or the command byte when NumArg is 0, because no
        ' STX is emitted in that case.
        ReDim Preserve Bout(UBound(Bout) + 1)
        Bout(UBound(Bout)) = lccDC2b
        ' The checksum is a sum over SOH through DC2, so the number of arguments changes only the
        ' bytes summed, not the method.
        lngHi = MakeCRC(Bout, CRCBout)
        If lngHi = 0 Then
            Err.Raise(10001, , "CRC error ")
        End If

        'add the CRC to the message
        ReDim Preserve Bout(UBound(Bout) + 4)

        Bout(UBound(Bout) - 3) = CRCBout(0)
        Bout(UBound(Bout) - 2) = CRCBout(1)
        Bout(UBound(Bout) - 1) = CRCBout(2)
        Bout(UBound(Bout)) = CRCBout(3)

        'add the trail byte EOT (04)
        ReDim Preserve Bout(UBound(Bout) + 1)

        Bout(UBound(Bout)) = lccEOTb  '04

        MakeMSG_6ARG = True

        Exit Function
ErrHand:

        ' The caller raises this text again, so it reaches the user as "ProtPI_SendCMD_6ARG error:
        ' MakeMSG_6ARG error: ..." after a failure here.
        ERROUT = "MakeMSG_6ARG error: " & Err.Description()

        MakeMSG_6ARG = False

    End Function

    ''' <summary>
    ''' Eleven-argument version of the same frame builder, called only by ProtPI_SendCMD_11ARG.
    ''' Argument N is copied raw when ArgNocEncode equals N, for N from 1 to 11, and every other
    ''' argument carries the 0x80 offset.
    ''' </summary>
    Private Function MakeMSG_11ARG(ByRef CMD As Byte, ByRef Arg1() As Byte, ByRef Arg2() As Byte, ByRef Arg3() As Byte, ByRef Arg4() As Byte, ByRef Arg5() As Byte, ByRef Arg6() As Byte, ByRef Arg7() As Byte, ByRef Arg8() As Byte, ByRef Arg9() As Byte, ByRef Arg10() As Byte, ByRef Arg11() As Byte, ByRef NumArg As Integer, ByRef Bout() As Byte, ByRef ERROUT As String, Optional ByRef ArgNocEncode As Integer = -1) As Boolean
        'pack the frame based the number of args (up to 11)
        Dim LndxOut As Integer
        Dim LndxPart As Integer
        Dim lngHi As Integer
        Dim LngI As Integer
        Dim Lngx As Integer
        Dim CRCBout() As Byte

        On Error GoTo Errhand
        CRCBout = Nothing

        ' Size example: with NumArg = 2 and arguments of 3 and 4 bytes, the frame is SOH and CMD,
        ' STX, 3 bytes, US, 4 bytes, DC2, 4 checksum bytes and EOT, 17 bytes in all.
        ReDim Bout(1)
        Bout(0) = lccSOHb '01
        Bout(1) = CMD

        LndxOut = 1

        If NumArg >= 1 Then
            LndxOut = LndxOut + 1
            ReDim Preserve Bout(LndxOut)
            Bout(LndxOut) = lccSTXb
            LngI = UBound(Bout) + UBound(Arg1) + 1
            ReDim Preserve Bout(LngI)

            For LndxPart = LBound(Arg1) To UBound(Arg1)
                LndxOut = LndxOut + 1
                ' When Arg1 is the raw argument its bytes are copied unchanged, so values such as
                ' 0x01 or 0x04 inside it would look like framing bytes to any parser that splits
                ' by value.
                If ArgNocEncode = 1 Then
                    Bout(LndxOut) = Arg1(LndxPart)
                Else
                    Bout(LndxOut) = Arg1(LndxPart) + &H80S
                End If
            Next
        End If

        If NumArg >= 2 Then
            LndxOut = LndxOut + 1
            ReDim Preserve Bout(LndxOut)
            Bout(LndxOut) = ModProtPI.lccUSb
            LngI = UBound(Bout) + UBound(Arg2) + 1
            ReDim Preserve Bout(LngI)

            For LndxPart = LBound(Arg2) To UBound(Arg2)
                LndxOut = LndxOut + 1
                If ArgNocEncode = 2 Then
                    Bout(LndxOut) = Arg2(LndxPart)
                Else
                    Bout(LndxOut) = Arg2(LndxPart) + &H80S
                End If
            Next
        End If

        If NumArg >= 3 Then
            LndxOut = LndxOut + 1
            ReDim Preserve Bout(LndxOut)
            Bout(LndxOut) = ModProtPI.lccUSb
            LngI = UBound(Bout) + UBound(Arg3) + 1
            ReDim Preserve Bout(LngI)

            For LndxPart = LBound(Arg3) To UBound(Arg3)
                LndxOut = LndxOut + 1
                If ArgNocEncode = 3 Then
                    Bout(LndxOut) = Arg3(LndxPart)
                Else
                    Bout(LndxOut) = Arg3(LndxPart) + &H80S
                End If
            Next
        End If

        If NumArg >= 4 Then
            LndxOut = LndxOut + 1
            ReDim Preserve Bout(LndxOut)
            Bout(LndxOut) = ModProtPI.lccUSb
            LngI = UBound(Bout) + UBound(Arg4) + 1
            ReDim Preserve Bout(LngI)

            For LndxPart = LBound(Arg4) To UBound(Arg4)
                LndxOut = LndxOut + 1
                If ArgNocEncode = 4 Then
                    Bout(LndxOut) = Arg4(LndxPart)
                Else
                    Bout(LndxOut) = Arg4(LndxPart) + &H80S
                End If
            Next
        End If

        If NumArg >= 5 Then
            LndxOut = LndxOut + 1
            ReDim Preserve Bout(LndxOut)
            Bout(LndxOut) = ModProtPI.lccUSb
            LngI = UBound(Bout) + UBound(Arg5) + 1
            ReDim Preserve Bout(LngI)

            For LndxPart = LBound(Arg5) To UBound(Arg5)
                LndxOut = LndxOut + 1
                If ArgNocEncode = 5 Then
                    Bout(LndxOut) = Arg5(LndxPart)
                Else
                    Bout(LndxOut) = Arg5(LndxPart) + &H80S
                End If
            Next
        End If

        If NumArg >= 6 Then
            LndxOut = LndxOut + 1
            ReDim Preserve Bout(LndxOut)
            Bout(LndxOut) = ModProtPI.lccUSb
            LngI = UBound(Bout) + UBound(Arg6) + 1
            ReDim Preserve Bout(LngI)

            For LndxPart = LBound(Arg6) To UBound(Arg6)
                LndxOut = LndxOut + 1
                If ArgNocEncode = 6 Then
                    Bout(LndxOut) = Arg6(LndxPart)
                Else
                    Bout(LndxOut) = Arg6(LndxPart) + &H80S
                End If
            Next
        End If

        If NumArg >= 7 Then
            LndxOut = LndxOut + 1
            ReDim Preserve Bout(LndxOut)
            Bout(LndxOut) = ModProtPI.lccUSb
            LngI = UBound(Bout) + UBound(Arg7) + 1
            ReDim Preserve Bout(LngI)

            For LndxPart = LBound(Arg7) To UBound(Arg7)
                LndxOut = LndxOut + 1
                If ArgNocEncode = 7 Then
                    Bout(LndxOut) = Arg7(LndxPart)
                Else
                    Bout(LndxOut) = Arg7(LndxPart) + &H80S
                End If
            Next
        End If

        If NumArg >= 8 Then
            LndxOut = LndxOut + 1
            ReDim Preserve Bout(LndxOut)
            Bout(LndxOut) = ModProtPI.lccUSb
            LngI = UBound(Bout) + UBound(Arg8) + 1
            ReDim Preserve Bout(LngI)

            For LndxPart = LBound(Arg8) To UBound(Arg8)
                LndxOut = LndxOut + 1
                If ArgNocEncode = 8 Then
                    Bout(LndxOut) = Arg8(LndxPart)
                Else
                    Bout(LndxOut) = Arg8(LndxPart) + &H80S
                End If
            Next
        End If

        If NumArg >= 9 Then
            LndxOut = LndxOut + 1
            ReDim Preserve Bout(LndxOut)
            Bout(LndxOut) = ModProtPI.lccUSb
            LngI = UBound(Bout) + UBound(Arg9) + 1
            ReDim Preserve Bout(LngI)

            For LndxPart = LBound(Arg9) To UBound(Arg9)
                LndxOut = LndxOut + 1
                If ArgNocEncode = 9 Then
                    Bout(LndxOut) = Arg9(LndxPart)
                Else
                    Bout(LndxOut) = Arg9(LndxPart) + &H80S
                End If
            Next
        End If

        If NumArg >= 10 Then
            LndxOut = LndxOut + 1
            ReDim Preserve Bout(LndxOut)
            Bout(LndxOut) = ModProtPI.lccUSb
            LngI = UBound(Bout) + UBound(Arg10) + 1
            ReDim Preserve Bout(LngI)

            For LndxPart = LBound(Arg10) To UBound(Arg10)
                LndxOut = LndxOut + 1
                If ArgNocEncode = 10 Then
                    Bout(LndxOut) = Arg10(LndxPart)
                Else
                    Bout(LndxOut) = Arg10(LndxPart) + &H80S
                End If
            Next
        End If

        ' Arguments 7 to 11 extend the chain with the same block. The eleventh is the last one a
        ' frame from this builder can carry.
        If NumArg >= 11 Then
            LndxOut = LndxOut + 1
            ReDim Preserve Bout(LndxOut)
            Bout(LndxOut) = ModProtPI.lccUSb
            LngI = UBound(Bout) + UBound(Arg11) + 1
            ReDim Preserve Bout(LngI)

            For LndxPart = LBound(Arg11) To UBound(Arg11)
                LndxOut = LndxOut + 1
                If ArgNocEncode = 11 Then
                    Bout(LndxOut) = Arg11(LndxPart)
                Else
                    Bout(LndxOut) = Arg11(LndxPart) + &H80S
                End If
            Next
        End If

        ReDim Preserve Bout(UBound(Bout) + 1)
        Bout(UBound(Bout)) = lccDC2b
        ' A frame of any length is reduced to a 16-bit sum, so the checksum does not change if
        ' payload bytes are reordered; only their total matters.
        lngHi = MakeCRC(Bout, CRCBout)
        If lngHi = 0 Then
            Err.Raise(10001, , "CRC error ")
        End If

        'add the CRC to the message
        ReDim Preserve Bout(UBound(Bout) + 4)

        Bout(UBound(Bout) - 3) = CRCBout(0)
        Bout(UBound(Bout) - 2) = CRCBout(1)
        Bout(UBound(Bout) - 1) = CRCBout(2)
        Bout(UBound(Bout)) = CRCBout(3)

        'add the trail byte EOT (04)
        ReDim Preserve Bout(UBound(Bout) + 1)

        Bout(UBound(Bout)) = lccEOTb  '04

        MakeMSG_11ARG = True

        Exit Function
ErrHand:

        ' Failure leaves ERROUT prefixed with this function's name, which ProtPI_SendCMD_11ARG
        ' then raises again under its own prefix.
        ERROUT = "MakeMSG_11ARG error: " & Err.Description()

        MakeMSG_11ARG = False

    End Function

    ''' <summary>
    ''' Closes the port if it is already open, after reading away any unread input. It then applies
    ''' fixed settings of 8 data bits, no parity, one stop bit, no handshake and 2048-byte buffers,
    ''' with the rate from glComSettings, and opens COM&lt;ComPort&gt;. It returns True on success.
    ''' Any exception is caught, logged and returned as False with its message in ERROUT.
    ''' </summary>
    Public Function ProtPI_OpenPort(ByRef ComPort As Short, ByRef COMMObj As System.IO.Ports.SerialPort, ByRef ERROUT As String) As Boolean
        Try
            Ins2Log("ProtPI_OpenPort ... COM" & ComPort, True)
            ' A SerialPort refuses a change of PortName while open, so an already open port is
            ' closed before being reconfigured; the ReadExisting call discards what was still
            ' waiting in its input.
            If COMMObj.IsOpen Then
                COMMObj.ReadExisting()
                COMMObj.Close()
            End If
            ' These settings match no particular device state; they are applied on every open, so
            ' a caller cannot rely on earlier property changes surviving a reopen.
            COMMObj.DataBits = 8
            COMMObj.Parity = System.IO.Ports.Parity.None
            COMMObj.StopBits = IO.Ports.StopBits.One
            COMMObj.Handshake = IO.Ports.Handshake.None
            COMMObj.BaudRate = glComSettings
            ' DiscardNull False keeps 0x00 bytes in the received data. A raw argument may contain
            ' them and the checksum counts every byte, so dropping one would break validation.
            COMMObj.DiscardNull = False
            COMMObj.ParityReplace = 0
            COMMObj.WriteBufferSize = 2048
            COMMObj.ReadBufferSize = 2048
            ' The port name is built from the number alone, so ComPort 3 opens "COM3".
            COMMObj.PortName = "COM" & ComPort
            COMMObj.Open()
            ProtPI_OpenPort = True
            Ins2Log("ProtPI_OpenPort OK on COM" & ComPort, True)
        Catch ex As Exception
            ' The exception message alone goes to ERROUT; the log line adds the port number.
            ERROUT = ex.Message
            ProtPI_OpenPort = False
            Ins2Log("ProtPI_OpenPort KO on COM" & ComPort & " " & ex.Message, True)
        End Try
    End Function
    ''' <summary>
    ''' Opens the port, switches it to the rate in PicBootS.BitRate, writes a fixed five-byte
    ''' sequence ending in 0x04 and closes the port again; no reply is read. The result is True only
    ''' when the bytes were written. When the open fails, nothing is written, the close is still
    ''' called and ERROUT holds the open error unless the close overwrote it.
    ''' </summary>
    Public Function ProtPI_ResetDevice(ByRef ComPort As Short, ByRef COMMObj As System.IO.Ports.SerialPort, ByRef ERROUT As String) As Boolean
        Dim L_res As Boolean
        Dim LngI As Integer
        Dim BoutTemp() As Byte

        ' The Boolean from ProtPI_OpenPort becomes an Integer here, so True arrives as -1 and
        ' False as 0, which is what the next test relies on.
        LngI = ProtPI_OpenPort(ComPort, COMMObj, ERROUT)

        If LngI = -1 Then
            ' The rate is changed on the open port for this write only. The next ProtPI_OpenPort
            ' call sets BaudRate back to glComSettings.
            COMMObj.BaudRate = PicBootS.BitRate
            ReDim BoutTemp(4)
            BoutTemp(0) = &HF
            BoutTemp(1) = &HF
            BoutTemp(2) = &H0
            BoutTemp(3) = &H0
            BoutTemp(4) = &H4
            Ins2Log("TX<-RESET", False)
            ' No ACK is awaited after this write; the port is closed right after, whatever the
            ' device answers.
            COMMObj.Write(BoutTemp, 0, BoutTemp.Length)
            L_res = True
        End If

        ' The close result replaces LngI but does not affect the value returned, which depends
        ' only on whether the write was reached.
        LngI = ProtPI_ClosePort(ComPort, COMMObj, ERROUT)
        ProtPI_ResetDevice = L_res

    End Function
    ''' <summary>
    ''' Closes the port if open and reports True; a port that is already closed also gives True. A
    ''' close that raises is logged with the port number and returned as False with ERROUT set.
    ''' </summary>
    Public Function ProtPI_ClosePort(ByRef ComPort As Short, ByRef COMMObj As System.IO.Ports.SerialPort, ByRef ERROUT As String) As Boolean
        On Error GoTo Errhand
        Ins2Log("ProtPI_ClosePort ... COM" & ComPort, True)
        If COMMObj.IsOpen Then
            COMMObj.Close()
        End If
        ProtPI_ClosePort = True
        Exit Function
ErrHand:
        ERROUT = "ProtPI_ClosePort error: " & Err.Description()
        Ins2Log(ERROUT & " on COM" & ComPort, True)
        ProtPI_ClosePort = False
    End Function

    ''' <summary>
    ''' Waits up to five seconds for a valid frame whose command byte equals CMD2Wait and returns
    ''' its arguments, offset removed, in Arg1 to Arg5. BuffOut carries in bytes received earlier
    ''' and, on success, carries out the bytes received after the matched frame. Frames that
    ''' validate but carry another command are acknowledged and dropped. A frame that fails
    ''' validation is answered with NACK and ends the wait with False.
    ''' </summary>
    Public Function ProtPI_WaitCMD(ByRef CMD2Wait As Byte, ByRef Arg1() As Byte, ByRef Arg2() As Byte, ByRef Arg3() As Byte, ByRef Arg4() As Byte, ByRef Arg5() As Byte, ByRef NumArg As Integer, ByRef BuffOut() As Byte, ByRef COMMObj As System.IO.Ports.SerialPort, ByRef ERROUT As String) As Boolean
        'when get the SOH 01 -> assume as the first byte of the response frame
        'starting from there, try to search for the end of the frame (using the CRC 
        'Scan the whole set of bytes collected in a global buffer
        Dim BytesIn() As Byte
        Dim BytesBuff() As Byte
        Dim LngI As Integer
        Dim LngJ As Integer
        Dim BuffLenght As Integer
        Dim LndxSOH, LndxEOT As Integer
        Dim CMDFound As Byte
        Dim OKEx As Boolean
        Dim LngRetValue As Integer

        On Error GoTo Errhand

        Dim BufLen As Integer

        Dim dblTimeOut As Double
        ' The window is fixed at five seconds, longer than the three seconds the SendCMD functions
        ' give an ACK, and it is not restarted when data arrives.
        Const cslngTimeout As Integer = 5    'in seconds (30 for test)

        ' A closed port is reported as an error at once, before any buffer is touched.
        If COMMObj.IsOpen = False Then Err.Raise(10001, , "Serial Port not opened")

        ' Starts from the bytes passed in BuffOut, such as the remainder ProtPI_SendCMD leaves
        ' there after an ACK, so a response that arrived together with the ACK is not lost.
        BytesBuff = VB6.CopyArray(BuffOut)

        ' Microsoft.VisualBasic.Timer counts seconds since midnight. The window runs for five
        ' seconds from this moment, not from the last byte received.
        dblTimeOut = Microsoft.VisualBasic.Timer

        Do 'Timeout Loop

            ' Appends whatever is waiting on the port to BytesBuff. The loop polls without
            ' pausing, so it keeps checking the port until a frame is matched, the window ends or
            ' glAbort is set.
            If COMMObj.BytesToRead > 0 Then
                BufLen = COMMObj.BytesToRead
                ReDim BytesIn(BufLen - 1)
                'qualcosa mi  arrivato
                COMMObj.Read(BytesIn, 0, BufLen)

                'leggi eventuali bytes rimasti anche prima
                On Error Resume Next
                ' UBound raises while BytesBuff is still Nothing. Under Resume Next that error
                ' routes the first chunk into a plain copy instead of an append.
                BuffLenght = UBound(BytesBuff)
                If Err.Number <> 0 Then
                    BytesBuff = VB6.CopyArray(BytesIn)
                Else
                    BuffLenght = UBound(BytesBuff)
                    ' Example: with 4 bytes already held (UBound 3) and 3 new ones (UBound 2), the
                    ' new upper bound is 3 + 2 + 1 = 6 and the new bytes are copied to offsets 4
                    ' to 6.
                    ReDim Preserve BytesBuff(UBound(BytesBuff) + UBound(BytesIn) + 1)
                    Buffer.BlockCopy(BytesIn, 0, BytesBuff, BuffLenght + 1, UBound(BytesIn) + 1)
                End If

            End If

            ' Executing an On Error statement clears Err. The Err.Number test before the scan
            ' therefore reflects only the UBound call below: with nothing buffered yet, the scan
            ' is skipped for this pass.
            On Error Resume Next
            ' With DEBUG_APP set, the collected bytes are replaced on every pass by a fixed EOT
            ' and SOH pair instead of port data.
            If DEBUG_APP = True Then
                ReDim BytesBuff(1)
                BytesBuff(0) = lccEOTb
                BytesBuff(1) = lccSOHb
            End If

            BuffLenght = UBound(BytesBuff)

            'cerca  il CRC 01 00 00 00 04
            If Err.Number = 0 Then
                ' The scan stops at the first EOT in the buffer. Bytes after it wait for the next
                ' pass of the outer loop, so at most one frame is handled per pass and a frame is
                ' only parsed once its EOT has arrived.
                For LngI = LBound(BytesBuff) To UBound(BytesBuff)
                    Select Case BytesBuff(LngI)
                        Case lccEOTb
                            'matched

                            LndxEOT = LngI

                            ' The SOH search runs backward from this EOT. It stops at
                            ' the first 0x01 it meets, because both branches below leave this
                            ' loop.
                            For LngJ = LndxEOT To LBound(BytesBuff) Step -1
                                ' Checksum bytes and encoded argument bytes are all 0x80 or above.
                                ' So for a frame whose command byte and arguments hold no 0x01,
                                ' the nearest 0x01 before its EOT is its own SOH. Any bytes before
                                ' that SOH are dropped with the crop below.
                                Select Case BytesBuff(LngJ)
                                    Case lccSOHb
                                        LndxSOH = LngJ

                                        ' ValidateFrame returns a Boolean stored in an Integer, so
                                        ' a good frame reads -1 here. It fills Arg1 to Arg5 and
                                        ' CMDFound from whatever command the frame carries, so a
                                        ' frame for another command still overwrites the caller's
                                        ' arrays.
                                        LngRetValue = ValidateFrame(CMD2Wait, BytesBuff, LndxSOH, LndxEOT, CMDFound, Arg1, Arg2, Arg3, Arg4, Arg5, NumArg, ERROUT)
                                        ' In DEBUG_APP mode the result is forced to success and
                                        ' CMD2Wait is overwritten with the command found, so the
                                        ' caller's variable changes too.
                                        If DEBUG_APP = True Then
                                            LngRetValue = -1
                                            CMD2Wait = CMDFound
                                        End If
                                        If LngRetValue = -1 Then

                                            ' StripArg removes the 0x80 offset in place. Arg2 of
                                            ' an lcc_CMD_RISP_TESTO response is left as received,
                                            ' matching ValidateFrame, which logs that argument
                                            ' without removing the offset either.
                                            If NumArg >= 1 Then StripArg(Arg1)
                                            If NumArg >= 2 Then
                                                If CMD2Wait <> lcc_CMD_RISP_TESTO Then
                                                    StripArg(Arg2)
                                                End If
                                            End If
                                            If NumArg >= 3 Then StripArg(Arg3)
                                            If NumArg >= 4 Then StripArg(Arg4)
                                            If NumArg >= 5 Then StripArg(Arg5)

                                            ' Every frame that validates is acknowledged,
                                            ' including one for a different command, and the ACK
                                            ' result is not checked. Only a match with CMD2Wait
                                            ' sets OKEx; otherwise the frame is discarded and the
                                            ' wait goes on.
                                            LngRetValue = ProtPI_SendACK(COMMObj, ERROUT)
                                            'NO MORE. DO IT!
                                            If CMD2Wait = CMDFound Then OKEx = True : Exit For
                                            Exit For

                                        Else
                                            On Error GoTo Errhand
                                            ' A bad frame is answered with NACK and the raise ends
                                            ' the whole wait with False, without waiting for a
                                            ' resend. For a checksum mismatch ERROUT then reads
                                            ' "ProtPI_WaitCMD error: ValidateFrame error: CRC
                                            ' Error".
                                            LngRetValue = ProtPI_SendNACK(COMMObj, ERROUT)
                                            Err.Raise(10001, , ERROUT)
                                        End If
                                    Case Else

                                End Select
                            Next

                            'crop the buffer
                            If LngI < UBound(BytesBuff) Then
                                ' Drops everything up to and including this EOT, using BuffOut as
                                ' the copy buffer. With 10 bytes buffered (UBound 9) and the EOT
                                ' at 6, BuffOut receives the 3 bytes from index 7 and BytesBuff
                                ' becomes a copy of them. An EOT at the very end empties BytesBuff
                                ' instead.
                                ReDim BuffOut(UBound(BytesBuff) - LngI - 1)
                                Buffer.BlockCopy(BytesBuff, LngI + 1, BuffOut, 0, UBound(BytesBuff) - LngI)
                                BytesBuff = VB6.CopyArray(BuffOut)
                            Else
                                BytesBuff = Nothing
                            End If
                            ' On a match the remainder is handed back in BuffOut for the next
                            ' call, and the jump skips the timeout test. Otherwise the outer scan
                            ' is left and the loop polls the port again.
                            If OKEx = True Then
                                BuffOut = VB6.CopyArray(BytesBuff)
                                GoTo OKEx
                            End If
                            Exit For

                        Case Else

                    End Select
                Next
            End If

            'ri-calcola gli scandenti
            On Error GoTo Errhand
            ' Timer restarts at zero at midnight. Without moving the start to the new reading, the
            ' loop condition would stay true for almost a day; the cost is a fresh five-second
            ' window.
            If Timer < dblTimeOut Then dblTimeOut = Microsoft.VisualBasic.Timer
            'timeout-> stop loop
            If glAbort = True Then Err.Raise(10001, , "Operation cancelled by user") : Exit Do

        Loop While Microsoft.VisualBasic.Timer <= dblTimeOut + cslngTimeout

' Reached either by the jump after a match or by the end of the window; OKEx tells the two apart.
OKEx:
        If OKEx Then
            ProtPI_WaitCMD = True
        Else
            ERROUT = "Command not received"
            ProtPI_WaitCMD = False
        End If

        Exit Function
' Errors raised inside the loop, including a bad frame, a closed port and a cancel through
' glAbort, all end here with False and a prefixed ERROUT.
ErrHand:
        ERROUT = "ProtPI_WaitCMD error: " & Err.Description
        ProtPI_WaitCMD = False
    End Function
    ''' <summary>
    ''' Six-argument version of ProtPI_WaitCMD built on ValidateFrame_6ARG, with the same
    ''' five-second window, backward SOH search, acknowledgement and cropping. It replaces the
    ''' buffer with the same fixed bytes when DEBUG_APP is set, but does not force the validation
    ''' result as ProtPI_WaitCMD does.
    ''' </summary>
    Public Function ProtPI_WaitCMD_6ARG(ByRef CMD2Wait As Byte, ByRef Arg1() As Byte, ByRef Arg2() As Byte, ByRef Arg3() As Byte, ByRef Arg4() As Byte, ByRef Arg5() As Byte, ByRef Arg6() As Byte, ByRef NumArg As Integer, ByRef BuffOut() As Byte, ByRef COMMObj As System.IO.Ports.SerialPort, ByRef ERROUT As String) As Boolean
        'when get the SOH 01 -> assume as the first byte of the response frame
        'starting from there, try to search for the end of the frame (using the CRC 
        'Scan the whole set of bytes collected in a global buffer
        Dim BytesIn() As Byte
        Dim BytesBuff() As Byte
        Dim LngI As Integer
        Dim LngJ As Integer
        Dim BuffLenght As Integer
        Dim LndxSOH, LndxEOT As Integer
        Dim CMDFound As Byte
        Dim OKEx As Boolean
        Dim LngRetValue As Integer

        On Error GoTo Errhand

        Dim BufLen As Integer

        Dim dblTimeOut As Double
        Const cslngTimeout As Integer = 5    'in seconds (30 for test)

        ' A closed port ends the call with "ProtPI_WaitCMD_6ARG error: Serial Port not opened".
        If COMMObj.IsOpen = False Then
            Err.Raise(10001, , "Serial Port not opened")
        End If
        ' As in ProtPI_WaitCMD, the bytes passed in BuffOut are scanned together with anything
        ' read from the port, so a frame can start in one call's leftovers and end in new data.
        BytesBuff = VB6.CopyArray(BuffOut)

        dblTimeOut = Microsoft.VisualBasic.Timer

        Do 'Timeout Loop

            ' Reads in whatever chunk sizes the port delivers, so a frame can be split over
            ' several passes.
            If COMMObj.BytesToRead > 0 Then
                BufLen = COMMObj.BytesToRead
                ReDim BytesIn(BufLen - 1)
                COMMObj.Read(BytesIn, 0, BufLen)

                'qualcosa mi  arrivato

                'leggi eventuali bytes rimasti anche prima
                On Error Resume Next
                ' The first chunk is copied outright because UBound on the still-empty buffer
                ' raises under Resume Next; later chunks are appended.
                BuffLenght = UBound(BytesBuff)
                If Err.Number <> 0 Then
                    BytesBuff = VB6.CopyArray(BytesIn)
                Else
                    BuffLenght = UBound(BytesBuff)
                    ReDim Preserve BytesBuff(UBound(BytesBuff) + UBound(BytesIn) + 1)
                    Buffer.BlockCopy(BytesIn, 0, BytesBuff, BuffLenght + 1, UBound(BytesIn) + 1)
                End If

            End If

            ' Re-arming Resume Next clears Err, so the scan below only runs when BytesBuff holds
            ' at least one byte.
            On Error Resume Next
            If DEBUG_APP = True Then
                ReDim BytesBuff(1)
                BytesBuff(0) = lccEOTb
                BytesBuff(1) = lccSOHb
            End If

            BuffLenght = UBound(BytesBuff)

            'cerca  il CRC 01 00 00 00 04
            If Err.Number = 0 Then
                ' Only the first EOT per pass is examined; later frames in the same buffer are
                ' handled on following passes.
                For LngI = LBound(BytesBuff) To UBound(BytesBuff)
                    Select Case BytesBuff(LngI)
                        Case lccEOTb
                            'matched

                            LndxEOT = LngI

                            ' Backward search from the EOT for the frame's SOH. Without any 0x01
                            ' before the EOT no validation happens, and the bytes up to the EOT
                            ' are simply cropped away.
                            For LngJ = LndxEOT To LBound(BytesBuff) Step -1
                                Select Case BytesBuff(LngJ)
                                    Case lccSOHb
                                        LndxSOH = LngJ

                                        ' Success comes back as -1 through the Boolean-to-Integer
                                        ' conversion, with up to six arguments filled and NumArg
                                        ' set to the last slot written.
                                        LngRetValue = ValidateFrame_6ARG(CMD2Wait, BytesBuff, LndxSOH, LndxEOT, CMDFound, Arg1, Arg2, Arg3, Arg4, Arg5, Arg6, NumArg, ERROUT)
                                        If LngRetValue = -1 Then

                                            ' Each argument up to NumArg loses its 0x80 offset,
                                            ' except Arg2 of an lcc_CMD_RISP_TESTO response.
                                            If NumArg >= 1 Then StripArg(Arg1)
                                            If NumArg >= 2 Then
                                                If CMD2Wait <> lcc_CMD_RISP_TESTO Then
                                                    StripArg(Arg2)
                                                End If
                                            End If
                                            If NumArg >= 3 Then StripArg(Arg3)
                                            If NumArg >= 4 Then StripArg(Arg4)
                                            If NumArg >= 5 Then StripArg(Arg5)
                                            ' Arg6 is the only extra strip over ProtPI_WaitCMD;
                                            ' arrays beyond NumArg are left as ValidateFrame_6ARG
                                            ' set them.
                                            If NumArg >= 6 Then StripArg(Arg6)


                                            ' The ACK goes out before the command check, so the
                                            ' device sees every good frame acknowledged even when
                                            ' this call keeps waiting for another command.
                                            LngRetValue = ProtPI_SendACK(COMMObj, ERROUT)
                                            'NO MORE. DO IT!
                                            If CMD2Wait = CMDFound Then OKEx = True : Exit For
                                            Exit For

                                        Else
                                            ' The handler is restored before the NACK, so the
                                            ' raise that follows leaves through ErrHand rather
                                            ' than being resumed.
                                            On Error GoTo Errhand
                                            LngRetValue = ProtPI_SendNACK(COMMObj, ERROUT)
                                            Err.Raise(10001, , ERROUT)
                                        End If
                                    Case Else

                                End Select
                            Next

                            'crop the buffer
                            If LngI < UBound(BytesBuff) Then
                                ' Keeps only the bytes after this EOT, reusing BuffOut as the copy
                                ' buffer; the previous content of BuffOut is lost at this point.
                                ReDim BuffOut(UBound(BytesBuff) - LngI - 1)
                                Buffer.BlockCopy(BytesBuff, LngI + 1, BuffOut, 0, UBound(BytesBuff) - LngI)
                                BytesBuff = VB6.CopyArray(BuffOut)
                            Else
                                BytesBuff = Nothing
                            End If
                            ' A match returns the remainder in BuffOut and leaves the loop through
                            ' the label below.
                            If OKEx = True Then
                                BuffOut = VB6.CopyArray(BytesBuff)
                                GoTo OKEx
                            End If
                            Exit For

                        Case Else

                    End Select
                Next
            End If

            'ri-calcola gli scandenti
            On Error GoTo Errhand
            ' Midnight correction of the start time, as in ProtPI_WaitCMD.
            If Timer < dblTimeOut Then dblTimeOut = Microsoft.VisualBasic.Timer
            'timeout-> stop loop
            If glAbort = True Then Err.Raise(10001, , "Operation cancelled by user") : Exit Do

        Loop While Microsoft.VisualBasic.Timer <= dblTimeOut + cslngTimeout

' OKEx is only set after a validated frame with the awaited command, so reaching here by timeout
' always gives "Command not received".
OKEx:
        If OKEx Then
            ProtPI_WaitCMD_6ARG = True
        Else
            ERROUT = "Command not received"
            ProtPI_WaitCMD_6ARG = False
        End If

        Exit Function
ErrHand:
        ERROUT = "ProtPI_WaitCMD_6ARG error: " & Err.Description
        ProtPI_WaitCMD_6ARG = False
    End Function
    ''' <summary>
    ''' Eleven-argument version of ProtPI_WaitCMD built on ValidateFrame_11ARG. The backward SOH
    ''' search, acknowledgement, cropping and five-second window work the same way, and arguments up
    ''' to NumArg are returned with the 0x80 offset removed.
    ''' </summary>
    Public Function ProtPI_WaitCMD_11ARG(ByRef CMD2Wait As Byte, ByRef Arg1() As Byte, ByRef Arg2() As Byte, ByRef Arg3() As Byte, ByRef Arg4() As Byte, ByRef Arg5() As Byte, ByRef Arg6() As Byte, ByRef Arg7() As Byte, ByRef Arg8() As Byte, ByRef Arg9() As Byte, ByRef Arg10() As Byte, ByRef Arg11() As Byte, ByRef NumArg As Integer, ByRef BuffOut() As Byte, ByRef COMMObj As System.IO.Ports.SerialPort, ByRef ERROUT As String) As Boolean
        'when get the SOH 01 -> assume as the first byte of the response frame
        'starting from there, try to search for the end of the frame (using the CRC 
        'Scan the whole set of bytes collected in a global buffer
        Dim BytesIn() As Byte
        Dim BytesBuff() As Byte
        Dim LngI As Integer
        Dim LngJ As Integer
        Dim BuffLenght As Integer
        Dim LndxSOH, LndxEOT As Integer
        Dim CMDFound As Byte
        Dim OKEx As Boolean
        Dim LngRetValue As Integer

        On Error GoTo Errhand

        Dim BufLen As Integer

        Dim dblTimeOut As Double
        Const cslngTimeout As Integer = 5    'in seconds (30 for test)

        If COMMObj.IsOpen = False Then
            Err.Raise(10001, , "Serial Port not opened")
        End If
        ' Leftover bytes from BuffOut are scanned first; new port data is appended behind them.
        BytesBuff = VB6.CopyArray(BuffOut)

        ' The five-second window starts here, before the first read.
        dblTimeOut = Microsoft.VisualBasic.Timer

        Do 'Timeout Loop

            ' New bytes are only read when the port reports some; an idle port just lets the loop
            ' run to the timeout check.
            If COMMObj.BytesToRead > 0 Then
                BufLen = COMMObj.BytesToRead
                ReDim BytesIn(BufLen - 1)
                COMMObj.Read(BytesIn, 0, BufLen)

                'qualcosa mi  arrivato

                'leggi eventuali bytes rimasti anche prima
                On Error Resume Next
                ' UBound on an empty buffer raises under Resume Next and turns the first chunk
                ' into a plain copy.
                BuffLenght = UBound(BytesBuff)
                If Err.Number <> 0 Then
                    BytesBuff = VB6.CopyArray(BytesIn)
                Else
                    BuffLenght = UBound(BytesBuff)
                    ReDim Preserve BytesBuff(UBound(BytesBuff) + UBound(BytesIn) + 1)
                    Buffer.BlockCopy(BytesIn, 0, BytesBuff, BuffLenght + 1, UBound(BytesIn) + 1)
                End If

            End If

            ' Re-arming Resume Next clears Err before the emptiness test on the next lines.
            On Error Resume Next
            If DEBUG_APP = True Then
                ReDim BytesBuff(1)
                BytesBuff(0) = lccEOTb
                BytesBuff(1) = lccSOHb
            End If

            BuffLenght = UBound(BytesBuff)

            'cerca  il CRC 01 00 00 00 04
            If Err.Number = 0 Then
                ' At most one EOT is handled per pass; the rest of the buffer is kept for the next
                ' pass.
                For LngI = LBound(BytesBuff) To UBound(BytesBuff)
                    Select Case BytesBuff(LngI)
                        Case lccEOTb
                            'matched

                            LndxEOT = LngI

                            ' Searches back from the EOT to the nearest 0x01, which is taken as
                            ' the start of the frame.
                            For LngJ = LndxEOT To LBound(BytesBuff) Step -1
                                Select Case BytesBuff(LngJ)
                                    Case lccSOHb
                                        LndxSOH = LngJ

                                        ' ValidateFrame_11ARG sets all eleven argument arrays to
                                        ' Nothing before filling them, so arguments beyond the
                                        ' frame's count come back as Nothing.
                                        LngRetValue = ValidateFrame_11ARG(CMD2Wait, BytesBuff, LndxSOH, LndxEOT, CMDFound, Arg1, Arg2, Arg3, Arg4, Arg5, Arg6, Arg7, Arg8, Arg9, Arg10, Arg11, NumArg, ERROUT)
                                        If LngRetValue = -1 Then

                                            ' Decodes each argument up to NumArg in place; for
                                            ' lcc_CMD_RISP_TESTO the second argument keeps its
                                            ' received bytes.
                                            If NumArg >= 1 Then StripArg(Arg1)
                                            If NumArg >= 2 Then
                                                If CMD2Wait <> lcc_CMD_RISP_TESTO Then
                                                    StripArg(Arg2)
                                                End If
                                            End If
                                            If NumArg >= 3 Then StripArg(Arg3)
                                            If NumArg >= 4 Then StripArg(Arg4)
                                            If NumArg >= 5 Then StripArg(Arg5)
                                            If NumArg >= 6 Then StripArg(Arg6)
                                            If NumArg >= 7 Then StripArg(Arg7)
                                            If NumArg >= 8 Then StripArg(Arg8)
                                            If NumArg >= 9 Then StripArg(Arg9)
                                            If NumArg >= 10 Then StripArg(Arg10)
                                            If NumArg >= 11 Then StripArg(Arg11)

                                            ' Acknowledges the validated frame whether or not its
                                            ' command is the one awaited.
                                            LngRetValue = ProtPI_SendACK(COMMObj, ERROUT)
                                            'NO MORE. DO IT!
                                            If CMD2Wait = CMDFound Then OKEx = True : Exit For
                                            Exit For

                                        Else
                                            ' A frame that fails validation is answered with NACK,
                                            ' and the raise ends the wait with False.
                                            On Error GoTo Errhand
                                            LngRetValue = ProtPI_SendNACK(COMMObj, ERROUT)
                                            Err.Raise(10001, , ERROUT)
                                        End If
                                    Case Else

                                End Select
                            Next

                            'crop the buffer
                            If LngI < UBound(BytesBuff) Then
                                ' Example: a buffer of 6 bytes with the EOT at index 5 has nothing
                                ' after it, so BytesBuff becomes Nothing and the next pass works
                                ' on fresh port data only.
                                ReDim BuffOut(UBound(BytesBuff) - LngI - 1)
                                Buffer.BlockCopy(BytesBuff, LngI + 1, BuffOut, 0, UBound(BytesBuff) - LngI)
                                BytesBuff = VB6.CopyArray(BuffOut)
                            Else
                                BytesBuff = Nothing
                            End If
                            ' Returns the bytes received after the matched frame in BuffOut.
                            If OKEx = True Then
                                BuffOut = VB6.CopyArray(BytesBuff)
                                GoTo OKEx
                            End If
                            Exit For

                        Case Else

                    End Select
                Next
            End If

            'ri-calcola gli scandenti
            On Error GoTo Errhand
            ' Restarts the window if the timer wrapped past midnight.
            If Timer < dblTimeOut Then dblTimeOut = Microsoft.VisualBasic.Timer
            'timeout-> stop loop
            If glAbort = True Then Err.Raise(10001, , "Operation cancelled by user") : Exit Do

        Loop While Microsoft.VisualBasic.Timer <= dblTimeOut + cslngTimeout

' The result depends only on whether a matching frame validated within the window.
OKEx:
        If OKEx Then
            ProtPI_WaitCMD_11ARG = True
        Else
            ERROUT = "Command not received"
            ProtPI_WaitCMD_11ARG = False
        End If

        Exit Function
ErrHand:
        ERROUT = "ProtPI_WaitCMD_11ARG error: " & Err.Description
        ProtPI_WaitCMD_11ARG = False
    End Function
    ''' <summary>
    ''' Writes the single ACK byte 0x06 and logs it. It returns False with ERROUT set if the port is
    ''' closed or the write raises. The WaitCMD functions call it for every frame that validates and
    ''' do not check its result.
    ''' </summary>
    Public Function ProtPI_SendACK(ByRef COMMObj As System.IO.Ports.SerialPort, ByRef ERROUT As String) As Boolean
        On Error GoTo Errhand
        If COMMObj.IsOpen = False Then Err.Raise(10001, , "Serial Port not opened")

        Dim LngI As Integer
        Dim BoutTemp() As Byte

        ' A one-byte array is used because SerialPort.Write takes a byte array with offset and
        ' count.
        ReDim BoutTemp(0)
        BoutTemp(0) = lccACKb

        Ins2Log("TX<-ACK", False)

        'TX 
        COMMObj.Write(BoutTemp, 0, BoutTemp.Length)

        ProtPI_SendACK = True

Exit_:
        Exit Function

' Errors only set the result and ERROUT; the port stays as it was.
Errhand:
        ERROUT = "ProtPI_SendACK error: " & Err.Description

        ProtPI_SendACK = False
        GoTo Exit_
    End Function
    ''' <summary>
    ''' Writes the single NACK byte 0x15, the counterpart of ProtPI_SendACK, after a received frame
    ''' fails validation. Error handling is the same, and the WaitCMD functions raise their own
    ''' error right after calling it.
    ''' </summary>
    Public Function ProtPI_SendNACK(ByRef COMMObj As System.IO.Ports.SerialPort, ByRef ERROUT As String) As Boolean
        On Error GoTo Errhand
        If COMMObj.IsOpen = False Then Err.Raise(10001, , "Serial Port not opened")

        Dim LngI As Integer
        Dim BoutTemp() As Byte

        ReDim BoutTemp(0)
        BoutTemp(0) = lccNACKb

        Ins2Log("TX<-NACK", False)

        'TX 
        COMMObj.Write(BoutTemp, 0, BoutTemp.Length)

        ProtPI_SendNACK = True

Exit_:
        Exit Function

Errhand:
        ERROUT = "ProtPI_SendNACK error: " & Err.Description

        ProtPI_SendNACK = False
        GoTo Exit_
    End Function

    ''' <summary>
    ''' Builds a frame with MakeMSG, writes it and waits up to Pausa seconds for the device's
    ''' one-byte reply, repeating the write up to glcRetry4Cmd times. It returns -1 when an ACK
    ''' arrives. It returns 2 when no ACK came but at least one NACK did, and 0 for timeouts, DC1
    ''' replies, a failed build or any raised error, with ERROUT describing the failure.
    ''' </summary>
    Public Function ProtPI_SendCMD(ByRef CMD As Byte, ByRef Arg1() As Byte, ByRef Arg2() As Byte, ByRef Arg3() As Byte, ByRef Arg4() As Byte, ByRef Arg5() As Byte, ByRef NumArg As Integer, ByRef BuffOut() As Byte, ByRef COMMObj As System.IO.Ports.SerialPort, ByRef ERROUT As String, Optional ByRef ArgNocEncode As Integer = -1, Optional ByRef Pausa As Integer = 3) As Integer
        'pack the frame based the number of args (up to 5)
        'send it
        'wait answers
        'check errors/ACK/NACK

        Dim BytesIn() As Byte
        Dim BytesBuff() As Byte
        Dim BytesOut() As Byte
        Dim RetB As Boolean
        Dim LngJ As Integer
        Dim LngI As Integer
        Dim BuffLenght As Integer
        Dim MsgLog As String
        Dim OKEx As Boolean
        Dim Cntx As Integer
        Dim GotNACK As Boolean
        Dim LngRetValue As Integer

        On Error GoTo Errhand

        Dim BufLen As Integer

        Dim dblTimeOut As Double
        Const cslngTimeout As Integer = 3    'in seconds (30 for test)

        ' A closed port is reported before the frame is built, so nothing is written and the
        ' result is 0.
        If COMMObj.IsOpen = False Then
            Err.Raise(10001, , "Serial Port not opened")
        End If

        ' MakeMSG's Boolean lands in an Integer, so failure is 0 and compares equal to False.
        ' ERROUT already holds MakeMSG's message, which the raise carries into the handler.
        LngI = MakeMSG(CMD, Arg1, Arg2, Arg3, Arg4, Arg5, NumArg, BytesOut, ERROUT, ArgNocEncode)
        If LngI = False Then
            Err.Raise(10001, , ERROUT)
        End If

        ' The same frame is resent on each attempt. BytesBuff is declared outside this loop, so
        ' bytes left over from one attempt are still scanned in the next.
        For LngJ = 1 To glcRetry4Cmd

            ' MakeLogProt also writes the whole frame in hex to the log before this line adds the
            ' decoded summary and the timeout in use.
            If glLogging = True Then
                MsgLog = MakeLogProt(CMD, BytesOut, ArgNocEncode)
                Ins2Log("TX<-" & vbTab & MsgLog & " with TimeOut=" & Pausa, False)
            End If

            ' Each attempt gets its own window of Pausa seconds starting just before the write;
            ' the default is 3.
            dblTimeOut = Microsoft.VisualBasic.Timer

            'TX
            COMMObj.Write(BytesOut, 0, BytesOut.Length)

            Do 'Timeout Loop

                ' Bytes arrive in arbitrary chunks and are accumulated, so a reply byte that comes
                ' in a later chunk is still found.
                If COMMObj.BytesToRead > 0 Then
                    Dim AvailBytes As Integer = COMMObj.BytesToRead
                    ReDim BytesIn(AvailBytes - 1)
                    COMMObj.Read(BytesIn, 0, AvailBytes)

                    'qualcosa mi  arrivato

                    'leggi eventuali bytes rimasti anche prima
                    On Error Resume Next
                    ' As in the WaitCMD functions, UBound on a still-empty buffer raises under
                    ' Resume Next, which selects a plain copy for the first chunk.
                    BufLen = UBound(BytesBuff)
                    If Err.Number <> 0 Then
                        BytesBuff = VB6.CopyArray(BytesIn)
                    Else
                        BufLen = UBound(BytesBuff)
                        ReDim Preserve BytesBuff(UBound(BytesBuff) + UBound(BytesIn) + 1)
                        Buffer.BlockCopy(BytesIn, 0, BytesBuff, BufLen + 1, UBound(BytesIn) + 1)
                    End If

                End If

                ' Re-arming Resume Next clears Err, so the test before the scan only reflects
                ' whether BytesBuff holds anything.
                On Error Resume Next
                ' DEBUG_APP replaces the buffer with a single ACK on every pass, so the first
                ' attempt succeeds at once whatever the device sends.
                If DEBUG_APP = True Then
                    ReDim BytesBuff(0)
                    BytesBuff(0) = lccACKb
                End If

                BufLen = UBound(BytesBuff)
                'cerca l'ACK=06 o il NACK=15
                If Err.Number = 0 Then
                    ' Only the first ACK, NACK or DC1 in the buffer counts. Bytes before it are
                    ' discarded and bytes after it are kept, so a response frame sent right behind
                    ' the ACK survives.
                    For LngI = LBound(BytesBuff) To UBound(BytesBuff)
                        Select Case BytesBuff(LngI)
                            Case lccNACKb
                                'FOUND NACK
                                Ins2Log("RX->NACK", False)
                                ' A NACK ends this attempt and is remembered across attempts, so
                                ' the final result is 2 even if a later attempt only times out.
                                GotNACK = True
                                OKEx = False

                                'crop the buffer
                                If LngI < UBound(BytesBuff) Then
                                    ' The bytes after the NACK are kept for the next attempt,
                                    ' copied through BuffOut, which therefore also changes for the
                                    ' caller.
                                    ReDim BuffOut(UBound(BytesBuff) - LngI - 1)
                                    Buffer.BlockCopy(BytesBuff, LngI + 1, BuffOut, 0, UBound(BytesBuff) - LngI)
                                    BytesBuff = VB6.CopyArray(BuffOut)
                                Else
                                    BytesBuff = Nothing
                                End If
                                GoTo GotCMD
                            Case lccACKb
                                'FOUND ACK
                                Ins2Log("RX->ACK", False)
                                'crop the buffer
                                If LngI < UBound(BytesBuff) Then
                                    ' Example: buffered bytes 06 01 A5 with the ACK at index 0
                                    ' leave BuffOut holding 01 A5, the start of whatever the
                                    ' device sent after the ACK.
                                    ReDim BuffOut(UBound(BytesBuff) - LngI - 1)
                                    Buffer.BlockCopy(BytesBuff, LngI + 1, BuffOut, 0, UBound(BytesBuff) - LngI)
                                    BytesBuff = VB6.CopyArray(BuffOut)
                                Else
                                    BytesBuff = Nothing
                                End If
                                OKEx = True
                                GoTo GotCMD

                            ' DC1 fails this attempt like a timeout but without marking a NACK, so
                            ' if every attempt ends this way the result is 0.
                            Case lccDC1
                                Ins2Log("RX->CMD NO DISP", False)
                                OKEx = False
                                'crop the buffer
                                If LngI < UBound(BytesBuff) Then
                                    ReDim BuffOut(UBound(BytesBuff) - LngI - 1)
                                    Buffer.BlockCopy(BytesBuff, LngI + 1, BuffOut, 0, UBound(BytesBuff) - LngI)
                                    BytesBuff = VB6.CopyArray(BuffOut)
                                Else
                                    BytesBuff = Nothing
                                End If
                                GoTo GotCMD

                            Case Else

                        End Select
                    Next
                End If

                'ri-calcola gli scandenti
                On Error GoTo Errhand
                ' Moves the start of the window if the timer wrapped at midnight, giving the
                ' attempt a fresh Pausa seconds.
                If Timer < dblTimeOut Then dblTimeOut = Microsoft.VisualBasic.Timer
                'timeout-> stop loop
                If glAbort = True Then Err.Raise(10001, , "Operation cancelled by user") : Exit Do

            Loop While Microsoft.VisualBasic.Timer <= dblTimeOut + Pausa

' All three reply bytes jump here. Only an ACK stops the retries, while a NACK or DC1 leads
' straight to the next write without waiting out the window.
GotCMD:
            If OKEx Then Exit For
        Next

        ' -1 is also the Integer value of True, so the success code reads as True if converted to
        ' Boolean.
        If OKEx Then
            ProtPI_SendCMD = -1
        Else
            ' A NACK anywhere in the attempts takes precedence over timeouts in the return code,
            ' but both give the same ERROUT text.
            If GotNACK Then
                ProtPI_SendCMD = 2
                ERROUT = "Cannot send command to device"
                Exit Function
            Else
                ERROUT = "Cannot send command to device"
                ProtPI_SendCMD = 0
            End If
        End If

        Exit Function
' Errors, including a cancel through glAbort, return 0, the same code as a plain timeout; ERROUT
' tells them apart.
ErrHand:
        ERROUT = "ProtPI_SendCMD error: " & Err.Description
        ProtPI_SendCMD = 0
    End Function

    ''' <summary>
    ''' Six-argument counterpart of ProtPI_SendCMD using MakeMSG_6ARG. It makes three fixed attempts
    ''' with a fixed three-second window each, instead of glcRetry4Cmd and Pausa. Return values
    ''' follow the same convention: -1 for ACK, 2 after a NACK, 0 otherwise.
    ''' </summary>
    Public Function ProtPI_SendCMD_6ARG(ByRef CMD As Byte, ByRef Arg1() As Byte, ByRef Arg2() As Byte, ByRef Arg3() As Byte, ByRef Arg4() As Byte, ByRef Arg5() As Byte, ByRef Arg6() As Byte, ByRef NumArg As Integer, ByRef BuffOut() As Byte, ByRef COMMObj As System.IO.Ports.SerialPort, ByRef ERROUT As String, Optional ByRef ArgNocEncode As Integer = -1) As Integer
        'pack the frame based the number of args (up to 6)
        'send it
        'wait answers
        'check errors/ACK/NACK

        Dim BytesIn() As Byte
        Dim BytesBuff() As Byte
        Dim BytesOut() As Byte = Nothing
        Dim RetB As Boolean
        Dim LngJ As Integer
        Dim LngI As Integer
        Dim BuffLenght As Integer
        Dim MsgLog As String
        Dim OKEx As Boolean
        Dim Cntx As Integer
        Dim GotNACK As Boolean
        Dim LngRetValue As Integer

        On Error GoTo Errhand

        Dim BufLen As Integer

        Dim dblTimeOut As Double
        Const cslngTimeout As Integer = 3    'in seconds (30 for test)

        If COMMObj.IsOpen = False Then
            Err.Raise(10001, , "Serial Port not opened")
        End If

        ' A failure to build the frame is raised with MakeMSG_6ARG's message and ends with 0
        ' before anything is written.
        LngI = MakeMSG_6ARG(CMD, Arg1, Arg2, Arg3, Arg4, Arg5, Arg6, NumArg, BytesOut, ERROUT, ArgNocEncode)
        If LngI = False Then
            Err.Raise(10001, , ERROUT)
        End If

        ' At most three writes of the same frame; each waits up to cslngTimeout seconds for a
        ' reply.
        For LngJ = 1 To 3

            If glLogging = True Then
                MsgLog = MakeLogProt(CMD, BytesOut, ArgNocEncode)
                Ins2Log("TX<-" & vbTab & MsgLog, False)
            End If

            ' The window for this attempt starts before the write, so the write's own duration
            ' counts against the three seconds.
            dblTimeOut = Microsoft.VisualBasic.Timer

            'TX
            COMMObj.Write(BytesOut, 0, BytesOut.Length)


            Do 'Timeout Loop

                ' Incoming bytes are collected into BytesBuff, which persists across attempts.
                If COMMObj.BytesToRead > 0 Then
                    Dim AvailBytes As Integer = COMMObj.BytesToRead
                    ReDim BytesIn(AvailBytes - 1)
                    COMMObj.Read(BytesIn, 0, AvailBytes)


                    'qualcosa mi  arrivato

                    'leggi eventuali bytes rimasti anche prima
                    On Error Resume Next
                    BuffLenght = UBound(BytesBuff)
                    If Err.Number <> 0 Then
                        BytesBuff = VB6.CopyArray(BytesIn)
                    Else
                        BuffLenght = UBound(BytesBuff)
                        ReDim Preserve BytesBuff(UBound(BytesBuff) + UBound(BytesIn) + 1)
                        Buffer.BlockCopy(BytesIn, 0, BytesBuff, BuffLenght + 1, UBound(BytesIn) + 1)
                    End If

                End If

                ' DEBUG_APP forces a single ACK into the buffer, making the first attempt succeed.
                On Error Resume Next
                If DEBUG_APP = True Then
                    ReDim BytesBuff(0)
                    BytesBuff(0) = lccACKb
                End If

                BuffLenght = UBound(BytesBuff)
                'cerca l'ACK=06 o il NACK=15
                If Err.Number = 0 Then
                    ' The first reply byte found decides the attempt, as in ProtPI_SendCMD; bytes
                    ' before it are dropped.
                    For LngI = LBound(BytesBuff) To UBound(BytesBuff)
                        Select Case BytesBuff(LngI)
                            Case lccNACKb
                                'FOUND NACK
                                Ins2Log("RX->NACK", False)
                                ' GotNACK is never reset, so one NACK in any attempt makes the
                                ' final result 2 unless an ACK follows.
                                GotNACK = True
                                OKEx = False

                                'crop the buffer
                                If LngI < UBound(BytesBuff) Then
                                    ReDim BuffOut(UBound(BytesBuff) - LngI - 1)
                                    Buffer.BlockCopy(BytesBuff, LngI + 1, BuffOut, 0, UBound(BytesBuff) - LngI)
                                    BytesBuff = VB6.CopyArray(BuffOut)
                                Else
                                    BytesBuff = Nothing
                                End If
                                GoTo GotCMD

                            Case lccACKb
                                'FOUND ACK
                                Ins2Log("RX->ACK", False)
                                'crop the buffer
                                If LngI < UBound(BytesBuff) Then
                                    ' Bytes after the ACK are returned in BuffOut in the form
                                    ' ProtPI_WaitCMD_6ARG takes as its starting buffer.
                                    ReDim BuffOut(UBound(BytesBuff) - LngI - 1)
                                    Buffer.BlockCopy(BytesBuff, LngI + 1, BuffOut, 0, UBound(BytesBuff) - LngI)
                                    BytesBuff = VB6.CopyArray(BuffOut)
                                Else
                                    BytesBuff = Nothing
                                End If
                                OKEx = True
                                GoTo GotCMD

                            ' A DC1 reply is logged and the frame is resent on the next attempt.
                            Case lccDC1
                                Ins2Log("RX->CMD NO DISP", False)
                                OKEx = False
                                'crop the buffer
                                If LngI < UBound(BytesBuff) Then
                                    ReDim BuffOut(UBound(BytesBuff) - LngI - 1)
                                    Buffer.BlockCopy(BytesBuff, LngI + 1, BuffOut, 0, UBound(BytesBuff) - LngI)
                                    BytesBuff = VB6.CopyArray(BuffOut)
                                Else
                                    BytesBuff = Nothing
                                End If
                                GoTo GotCMD

                            Case Else

                        End Select
                    Next
                End If

                'ri-calcola gli scandenti
                On Error GoTo Errhand
                ' Midnight correction of the window start, as in the other wait loops.
                If Timer < dblTimeOut Then dblTimeOut = Microsoft.VisualBasic.Timer
                'timeout-> stop loop
                If glAbort = True Then Err.Raise(10001, , "Operation cancelled by user") : Exit Do

            Loop While Microsoft.VisualBasic.Timer <= dblTimeOut + cslngTimeout

' Leaves the retry loop only after an ACK.
GotCMD:
            If OKEx Then Exit For
        Next

        If OKEx Then
            ProtPI_SendCMD_6ARG = -1
        Else
            ' NACK gives 2 and any other failure 0, with the same ERROUT text for both.
            If GotNACK Then
                ProtPI_SendCMD_6ARG = 2
                ERROUT = "Cannot send command to device"
                Exit Function
            Else
                ERROUT = "Cannot send command to device"
                ProtPI_SendCMD_6ARG = 0
            End If
        End If

        Exit Function
ErrHand:
        ERROUT = "ProtPI_SendCMD_6ARG error: " & Err.Description
        ProtPI_SendCMD_6ARG = 0
    End Function
    ''' <summary>
    ''' Eleven-argument counterpart of ProtPI_SendCMD built on MakeMSG_11ARG. It also makes three
    ''' attempts of three seconds each and uses the -1, 2, 0 result convention.
    ''' </summary>
    Public Function ProtPI_SendCMD_11ARG(ByRef CMD As Byte, ByRef Arg1() As Byte, ByRef Arg2() As Byte, ByRef Arg3() As Byte, ByRef Arg4() As Byte, ByRef Arg5() As Byte, ByRef Arg6() As Byte, ByRef Arg7() As Byte, ByRef Arg8() As Byte, ByRef Arg9() As Byte, ByRef Arg10() As Byte, ByRef Arg11() As Byte, ByRef NumArg As Integer, ByRef BuffOut() As Byte, ByRef COMMObj As System.IO.Ports.SerialPort, ByRef ERROUT As String, Optional ByRef ArgNocEncode As Integer = -1) As Integer
        'pack the frame based the number of args (up to 11)
        'send it
        'wait answers
        'check errors/ACK/NACK

        Dim BytesIn() As Byte
        Dim BytesBuff() As Byte
        Dim BytesOut() As Byte
        Dim RetB As Boolean
        Dim LngJ As Integer
        Dim LngI As Integer
        Dim BuffLenght As Integer
        Dim MsgLog As String
        Dim OKEx As Boolean
        Dim Cntx As Integer
        Dim GotNACK As Boolean
        Dim LngRetValue As Integer

        On Error GoTo Errhand

        Dim BufLen As Integer

        Dim dblTimeOut As Double
        Const cslngTimeout As Integer = 3    'in seconds (30 for test)

        If COMMObj.IsOpen = False Then
            Err.Raise(10001, , "Serial Port not opened")
        End If

        ' The built frame is reused unchanged for every attempt below; a build failure ends the
        ' call with 0.
        LngI = MakeMSG_11ARG(CMD, Arg1, Arg2, Arg3, Arg4, Arg5, Arg6, Arg7, Arg8, Arg9, Arg10, Arg11, NumArg, BytesOut, ERROUT, ArgNocEncode)
        If LngI = False Then
            Err.Raise(10001, , ERROUT)
        End If

        ' Fixed three attempts; glcRetry4Cmd is not consulted here.
        For LngJ = 1 To 3

            If glLogging = True Then
                MsgLog = MakeLogProt(CMD, BytesOut, ArgNocEncode)
                Ins2Log("TX<-" & vbTab & MsgLog, False)
            End If

            dblTimeOut = Microsoft.VisualBasic.Timer

            'TX
            COMMObj.Write(BytesOut, 0, BytesOut.Length)

            Do 'Timeout Loop

                ' Reply bytes may arrive in any chunking and are accumulated before scanning.
                If COMMObj.BytesToRead > 0 Then
                    Dim AvailBytes As Integer = COMMObj.BytesToRead
                    ReDim BytesIn(AvailBytes - 1)
                    COMMObj.Read(BytesIn, 0, AvailBytes)

                    'qualcosa mi  arrivato

                    'leggi eventuali bytes rimasti anche prima
                    On Error Resume Next
                    BuffLenght = UBound(BytesBuff)
                    If Err.Number <> 0 Then
                        BytesBuff = VB6.CopyArray(BytesIn)
                    Else
                        BuffLenght = UBound(BytesBuff)
                        ReDim Preserve BytesBuff(UBound(BytesBuff) + UBound(BytesIn) + 1)
                        Buffer.BlockCopy(BytesIn, 0, BytesBuff, BuffLenght + 1, UBound(BytesIn) + 1)
                    End If

                End If

                On Error Resume Next
                ' In DEBUG_APP mode the buffer becomes a single ACK, so the call succeeds on the
                ' first pass.
                If DEBUG_APP = True Then
                    ReDim BytesBuff(0)
                    BytesBuff(0) = lccACKb
                End If

                BuffLenght = UBound(BytesBuff)
                'cerca l'ACK=06 o il NACK=15
                If Err.Number = 0 Then
                    ' The earliest ACK, NACK or DC1 in the accumulated bytes decides the attempt.
                    For LngI = LBound(BytesBuff) To UBound(BytesBuff)
                        Select Case BytesBuff(LngI)
                            Case lccNACKb
                                'FOUND NACK
                                Ins2Log("RX->NACK", False)
                                ' Marks that a NACK was seen; it is kept even if later attempts
                                ' time out.
                                GotNACK = True
                                OKEx = False

                                'crop the buffer
                                If LngI < UBound(BytesBuff) Then
                                    ReDim BuffOut(UBound(BytesBuff) - LngI - 1)
                                    Buffer.BlockCopy(BytesBuff, LngI + 1, BuffOut, 0, UBound(BytesBuff) - LngI)
                                    BytesBuff = VB6.CopyArray(BuffOut)
                                Else
                                    BytesBuff = Nothing
                                End If
                                GoTo GotCMD

                            Case lccACKb
                                'FOUND ACK
                                Ins2Log("RX->ACK", False)
                                'crop the buffer
                                If LngI < UBound(BytesBuff) Then
                                    ' Keeps the bytes after the ACK for the caller in BuffOut.
                                    ReDim BuffOut(UBound(BytesBuff) - LngI - 1)
                                    Buffer.BlockCopy(BytesBuff, LngI + 1, BuffOut, 0, UBound(BytesBuff) - LngI)
                                    BytesBuff = VB6.CopyArray(BuffOut)
                                Else
                                    BytesBuff = Nothing
                                End If
                                OKEx = True
                                GoTo GotCMD

                            ' DC1 fails the attempt and triggers an immediate resend.
                            Case lccDC1
                                Ins2Log("RX->CMD NO DISP", False)
                                OKEx = False
                                'crop the buffer
                                If LngI < UBound(BytesBuff) Then
                                    ReDim BuffOut(UBound(BytesBuff) - LngI - 1)
                                    Buffer.BlockCopy(BytesBuff, LngI + 1, BuffOut, 0, UBound(BytesBuff) - LngI)
                                    BytesBuff = VB6.CopyArray(BuffOut)
                                Else
                                    BytesBuff = Nothing
                                End If
                                GoTo GotCMD

                            Case Else

                        End Select
                    Next
                End If

                'ri-calcola gli scandenti
                On Error GoTo Errhand
                ' Restarts the window if the timer wrapped at midnight.
                If Timer < dblTimeOut Then dblTimeOut = Microsoft.VisualBasic.Timer
                'timeout-> stop loop
                If glAbort = True Then Err.Raise(10001, , "Operation cancelled by user") : Exit Do

            Loop While Microsoft.VisualBasic.Timer <= dblTimeOut + cslngTimeout

' An ACK ends the retries; anything else goes on to the next write.
GotCMD:
            If OKEx Then Exit For
        Next

        If OKEx Then
            ProtPI_SendCMD_11ARG = -1
        Else
            ' Returns 2 when a NACK was seen and no ACK followed, otherwise 0.
            If GotNACK Then
                ProtPI_SendCMD_11ARG = 2
                ERROUT = "Cannot send command to device"
                Exit Function
            Else
                ERROUT = "Cannot send command to device"
                ProtPI_SendCMD_11ARG = 0
            End If
        End If

        Exit Function
ErrHand:
        ERROUT = "ProtPI_SendCMD_11ARG error: " & Err.Description
        ProtPI_SendCMD_11ARG = 0
    End Function

    ''' <summary>
    ''' Writes the caller's bytes exactly as given, with no framing, encoding or checksum added, and
    ''' waits for an ACK with three attempts of three seconds. It returns True only on ACK. NACK,
    ''' DC1, timeout and errors all give False with the same ERROUT text for the first three, so a
    ''' NACK cannot be told apart from a timeout here.
    ''' </summary>
    Public Function ProtPI_SendCMDFREE(ByRef Bin() As Byte, ByRef BuffOut() As Byte, ByRef COMMObj As System.IO.Ports.SerialPort, ByRef ERROUT As String) As Boolean
        'send it
        'wait answers
        'check errors/ACK/NACK

        Dim BytesIn() As Byte
        Dim BytesBuff() As Byte = Nothing
        Dim BytesOut() As Byte = Nothing
        Dim RetB As Boolean
        Dim LngJ, LngI, LngNbytesRead As Integer
        Dim BuffLenght As Integer
        Dim MsgLog As String
        Dim OKEx As Boolean
        Dim Cntx As Integer
        Dim GotNACK As Boolean
        Dim LngRetValue As Integer

        On Error GoTo Errhand

        Dim BufLen As Integer

        Dim dblTimeOut As Double
        Const cslngTimeout As Integer = 3    'in seconds (30 for test)

        ' A closed port returns False with "ProtPI_SendCMDFREE error: Serial Port not opened"
        ' before anything is written.
        If COMMObj.IsOpen = False Then
            Err.Raise(10001, , "Serial Port not opened")
        End If

        BytesOut = VB6.CopyArray(Bin)

        ' Nothing is logged before the write, unlike the framed senders that call MakeLogProt.
        For LngJ = 1 To 3

            dblTimeOut = Microsoft.VisualBasic.Timer

            'TX
            COMMObj.Write(BytesOut, 0, BytesOut.Length)

            Do 'Timeout Loop

                ' Incoming bytes are gathered into BytesBuff, which starts as Nothing and persists
                ' across attempts.
                If COMMObj.BytesToRead > 0 Then
                    LngNbytesRead = COMMObj.BytesToRead
                    ReDim BytesIn(LngNbytesRead - 1)
                    COMMObj.Read(BytesIn, 0, LngNbytesRead)

                    'qualcosa mi  arrivato

                    'leggi eventuali bytes rimasti anche prima
                    On Error Resume Next
                    BuffLenght = UBound(BytesBuff)
                    If Err.Number <> 0 Then
                        BytesBuff = VB6.CopyArray(BytesIn)
                    Else
                        BuffLenght = UBound(BytesBuff)
                        ReDim Preserve BytesBuff(UBound(BytesBuff) + UBound(BytesIn) + 1)
                        Buffer.BlockCopy(BytesIn, 0, BytesBuff, BuffLenght + 1, UBound(BytesIn) + 1)
                    End If

                End If

                On Error Resume Next
                BuffLenght = UBound(BytesBuff)
                If DEBUG_APP = True Then
                    ReDim BytesBuff(0)
                    BytesBuff(0) = lccACKb
                End If

                'cerca l'ACK=06 o il NACK=15
                If Err.Number = 0 Then
                    ' Same first-reply-byte rule as ProtPI_SendCMD: the earliest ACK, NACK or DC1
                    ' in the buffer decides the attempt.
                    For LngI = LBound(BytesBuff) To UBound(BytesBuff)
                        Select Case BytesBuff(LngI)
                            Case lccNACKb
                                'FOUND NACK
                                Ins2Log("RX->NACK", False)
                                ' A NACK is logged and retried but, unlike in ProtPI_SendCMD, not
                                ' remembered.
                                OKEx = False

                                'crop the buffer
                                If LngI < UBound(BytesBuff) Then
                                    ReDim BuffOut(UBound(BytesBuff) - LngI - 1)
                                    Buffer.BlockCopy(BytesBuff, LngI + 1, BuffOut, 0, UBound(BytesBuff) - LngI)
                                    BytesBuff = VB6.CopyArray(BuffOut)
                                Else
                                    BytesBuff = Nothing
                                End If
                                GoTo GotCMD

                            Case lccACKb
                                'FOUND ACK
                                Ins2Log("RX->ACK", False)
                                'crop the buffer
                                If LngI < UBound(BytesBuff) Then
                                    ' Bytes received after the ACK come back in BuffOut.
                                    ReDim BuffOut(UBound(BytesBuff) - LngI - 1)
                                    Buffer.BlockCopy(BytesBuff, LngI + 1, BuffOut, 0, UBound(BytesBuff) - LngI)
                                    BytesBuff = VB6.CopyArray(BuffOut)
                                Else
                                    BytesBuff = Nothing
                                End If
                                OKEx = True
                                GoTo GotCMD

                            ' DC1 fails the attempt in the same way as a NACK.
                            Case lccDC1
                                Ins2Log("RX->CMD NO DISP", False)
                                OKEx = False
                                'crop the buffer
                                If LngI < UBound(BytesBuff) Then
                                    ReDim BuffOut(UBound(BytesBuff) - LngI - 1)
                                    Buffer.BlockCopy(BytesBuff, LngI + 1, BuffOut, 0, UBound(BytesBuff) - LngI)
                                    BytesBuff = VB6.CopyArray(BuffOut)
                                Else
                                    BytesBuff = Nothing
                                End If
                                GoTo GotCMD

                            Case Else

                        End Select
                    Next
                End If

                'ri-calcola gli scandenti
                On Error GoTo Errhand
                ' Midnight correction of the window start.
                If Timer < dblTimeOut Then dblTimeOut = Microsoft.VisualBasic.Timer
                'timeout-> stop loop
                If glAbort = True Then Err.Raise(10001, , "Operation cancelled by user") : Exit Do

            Loop While Microsoft.VisualBasic.Timer <= dblTimeOut + cslngTimeout

GotCMD:
            If OKEx Then Exit For
        Next

        ' Only the Boolean outcome is returned; the reason for a failure is in the log.
        If OKEx Then
            ProtPI_SendCMDFREE = True
        Else
            ERROUT = "Cannot send command to device"
            ProtPI_SendCMDFREE = False
        End If

        Exit Function
ErrHand:
        ERROUT = "ProtPI_SendCMDFREE error: " & Err.Description
        ProtPI_SendCMDFREE = False
    End Function

    ''' <summary>
    ''' Computes the four checksum bytes sent before EOT. All bytes of Bout are summed and the sum
    ''' kept to its low 16 bits. Each of its four hex digits, most significant first, becomes one
    ''' byte with 0x80 added. It returns True, or False if Bout cannot be read, in which case Bcrc
    ''' is left as it was.
    ''' </summary>
    Public Function MakeCRC(ByRef Bout() As Byte, ByRef Bcrc() As Byte) As Boolean
        Dim LngSum As Integer
        Dim lngx As Integer
        Dim LngI As Integer

        On Error GoTo Errhand
        ' Every byte counts, including SOH, the command and DC2, so the caller decides the span by
        ' what it passes in.
        For LngI = LBound(Bout) To UBound(Bout)
            LngSum = LngSum + Bout(LngI)
        Next
        'Modulo 65536 su 16 bits che rimangono :"0123456789ABCDEF"
        LngSum = LngSum And &HFFFF

        ' Bcrc is always rebuilt as four bytes, indexes 0 to 3.
        ReDim Bcrc(3)

        ' Example: a sum of 0x12A3F is first reduced to 0x2A3F, giving the digits 2, A, 3 and F
        ' and the bytes 0x82, 0x8A, 0x83 and 0x8F.
        lngx = LngSum And &HF000
        ' The mask leaves an exact multiple of 0x1000, so this division has no remainder and the
        ' result is the digit itself, 0 to 15.
        lngx = lngx / &H1000S
        ' Adding 128 puts every checksum byte in 0x80 to 0x8F, above all framing bytes, the same
        ' offset argument bytes carry.
        lngx = lngx + 128
        Bcrc(0) = lngx

        lngx = LngSum And &HF00S
        lngx = lngx / &H100S
        lngx = lngx + 128
        Bcrc(1) = lngx

        lngx = LngSum And &HF0S
        lngx = lngx / &H10S
        lngx = lngx + 128
        Bcrc(2) = lngx

        ' The lowest digit needs no shift; dividing by one leaves it unchanged.
        lngx = LngSum And &HFS
        lngx = lngx / &H1S
        lngx = lngx + 128
        Bcrc(3) = lngx

        MakeCRC = True
        Exit Function
Errhand:
        ' A failure leaves Bcrc untouched; MakeMSG compares the result with 0, and ValidateFrame's
        ' later comparison then fails on the missing array.
        MakeCRC = False
    End Function
    ''' <summary>
    ''' Turns an outgoing frame into a log line of the form CMD, ARG1, ARG2 and so on, then CRC,
    ''' each in hex. The 0x80 offset is removed except for the argument numbered by ArgNocEncode. It
    ''' also logs the whole frame in raw hex first. The frame is split purely by byte value, so it
    ''' relies on encoded argument and checksum bytes being 0x80 or more.
    ''' </summary>
    Public Function MakeLogProt(ByRef CMD As Byte, ByRef Bin() As Byte, Optional ByRef ArgNocEncode As Integer = 0) As String
        Dim Msg As String
        Dim LngI, LngJ As Integer
        Dim Cnt As Integer
        Dim ExtraX0 As Boolean
        Dim LngY As Integer
        Dim LngK, JOfArg As Integer

        'HeADER
        Msg = ""

        MakeLogProt = ""

        ' The raw frame is logged before any decoding, so it appears even if the decoded line
        ' comes out odd.
        Ins2Log("TX FRAMEOUT:" & Byte2HEX(Bin, LBound(Bin), UBound(Bin)) & vbTab, False)

        ' LngJ stays -1 until an STX is seen. DC2 only closes an argument when it has been, so a
        ' frame with no arguments logs just CMD and CRC.
        LngJ = -1
        For LngI = LBound(Bin) To UBound(Bin)
            Select Case Bin(LngI)

                ' The command byte after SOH is logged as stored, without removing any offset.
                Case Is = lccSOHb '01
                    MakeLogProt = "CMD:" & Byte2HEX(Bin, LngI + 1, LngI + 1) & vbTab
                    Msg = Msg & MakeLogProt

                Case Is = lccSTXb '02
                    ' LngK marks the first byte of the argument being collected; each closed
                    ' argument moves it past its delimiter.
                    LngK = LngI + 1
                    LngJ = LngI

                Case Is = ModProtPI.lccUSb '1F
                    ExtraX0 = False
                    ' For lcc_CMD_MEM_VOCE_MENU, a separator at frame index 24, 29 or 34 found
                    ' while exactly three arguments have been logged does not close an argument.
                    ' The fourth logged argument then runs across those separators. Every other
                    ' separator closes the current argument.
                    If CMD = ModProtPI.lcc_CMD_MEM_VOCE_MENU Then
                        Select Case LngI
                            '                        CONF_LCD_EXF  CONF_LCD5_GRA CONF_LCD_SIMB
                            Case 24, 29, 34
                                If Cnt = 3 Then
                                    ExtraX0 = False
                                Else
                                    ExtraX0 = True
                                End If
                            Case Else
                                ExtraX0 = True
                        End Select
                    Else
                        ExtraX0 = True
                    End If
                    If ExtraX0 Then
                        LngY = LngI - 1
                        Cnt = Cnt + 1
                        ' Cnt counts logged arguments from 1, the same positions ArgNocEncode uses
                        ' in MakeMSG, so the raw argument is printed without subtracting 128.
                        If ArgNocEncode = Cnt Then
                            MakeLogProt = "ARG" & Cnt & ":" & Byte2HEX(Bin, LngK, LngY) & vbTab
                        Else
                            ' Example: encoded bytes 85 8A are printed as 05 0A.
                            MakeLogProt = "ARG" & Cnt & ":" & Byte2HEX(Bin, LngK, LngY, 128) & vbTab
                        End If

                        Msg = Msg & MakeLogProt
                        LngK = LngI + 1
                    End If

                ' DC2 closes the last argument and then moves LngK to the first checksum byte, so
                ' the EOT case logs exactly the four bytes between.
                Case Is = ModProtPI.lccDC2b
                    If LngJ <> -1 Then
                        LngY = LngI - 1
                        Cnt = Cnt + 1
                        If ArgNocEncode = Cnt Then
                            MakeLogProt = "ARG" & Cnt & ":" & Byte2HEX(Bin, LngK, LngY) & vbTab
                        Else
                            MakeLogProt = "ARG" & Cnt & ":" & Byte2HEX(Bin, LngK, LngY, 128) & vbTab
                        End If

                        Msg = Msg & MakeLogProt
                    End If
                    ' LngK is moved even when no STX was seen, so the CRC part still starts right
                    ' after DC2.
                    LngK = LngI + 1

                Case Is = lccEOTb '04

                    ' With the frame 01 65 12 80 80 87 88 04 this yields CRC:80 80 87 88, printed
                    ' without offset removal.
                    LngY = LngI - 1
                    MakeLogProt = "CRC:" & Byte2HEX(Bin, LngK, LngY) & vbTab
                    Msg = Msg & MakeLogProt
                    LngK = LngI + 1

            End Select
        Next

        ' The accumulated line replaces the per-part strings assigned to the function name along
        ' the way.
        MakeLogProt = Msg

    End Function
    ''' <summary>
    ''' Formats Bin from StartB to StopB inclusive as two-digit uppercase hex values, each followed
    ''' by a space, after subtracting Minus. A byte below Minus prints as 00. It returns an empty
    ''' string when StartB is greater than StopB. Example: bytes 0x85 and 0x1F with Minus 128 give
    ''' "05 00 ".
    ''' </summary>
    Public Function Byte2HEX(ByRef Bin() As Byte, ByRef StartB As Object, ByRef StopB As Object, Optional ByRef Minus As Byte = 0S) As String
        'HEX converter
        Dim BoutX As String
        Dim strY As String

        Byte2HEX = ""

        ' StartB and StopB are Objects and are converted to Integer loop bounds at run time under
        ' Option Strict Off.
        For LngI As Integer = StartB To StopB
            ' The guard keeps the Byte subtraction from going below zero, which is why framing
            ' bytes inside an encoded range print as 00.
            If Bin(LngI) < Minus Then
                BoutX = "0"
            Else
                BoutX = Hex(Bin(LngI) - Minus)
            End If

            ' Hex gives no leading zero, so single digits are padded to keep columns aligned.
            If Len(BoutX) = 1 Then
                BoutX = "0" & BoutX
            End If

            Byte2HEX = Byte2HEX & BoutX & " "
        Next LngI

        Exit Function
    End Function

    ''' <summary>
    ''' Removes the 0x80 offset in place from every byte of 0x80 or more and leaves lower bytes
    ''' unchanged, such as the 0x1F separators ValidateFrame inserts into Arg3. Example: 85 1F 8A
    ''' becomes 05 1F 0A. An array left as Nothing makes LBound raise, which this Sub does not
    ''' handle.
    ''' </summary>
    Public Sub StripArg(ByRef arg() As Byte)
        'the 0x0f it is when the MSB is high. I have to do an extra char -128 to cancel
        Dim LngI As Integer

        For LngI = LBound(arg) To UBound(arg)
            ' Only bytes with the top bit set are changed, so running it twice on the same array
            ' leaves the result of the first run.
            If arg(LngI) >= &H80S Then
                arg(LngI) = arg(LngI) - &H80S
            End If
        Next LngI

    End Sub

    ''' <summary>
    ''' Parses the frame between PosSOH and PosEOT in DataBuffer. It records the command byte in
    ''' CMDFound and copies each argument, still carrying its 0x80 offset, into Arg1 to Arg5. NumArg
    ''' is set to the last slot written, and the four bytes before EOT are checked against MakeCRC
    ''' over SOH through DC2. It returns True when the checksum matches, False with ERROUT set
    ''' otherwise, logging the decoded parts in both cases. CMD2Wait only steers how arguments are
    ''' split and logged.
    ''' </summary>
    Private Function ValidateFrame(ByRef CMD2Wait As Byte, ByRef DataBuffer() As Byte, ByRef PosSOH As Integer, ByRef PosEOT As Integer, ByRef CMDFound As Byte, ByRef Arg1() As Byte, ByRef Arg2() As Byte, ByRef Arg3() As Byte, ByRef Arg4() As Byte, ByRef Arg5() As Byte, ByRef NumArg As Integer, ByRef ERROUT As String) As Boolean
        Dim LngI, LngJ, CntARG As Integer
        Dim BytesBuff() As Byte
        Dim MsgLog As String
        Dim MsgLogx As String
        Dim MsgLogARG As String
        Dim TempCrc1() As Byte
        Dim TempCRCCat() As Byte
        Dim Temp() As Byte
        Dim PosSOL As Integer
        Dim PosEOL As Integer
        Dim BufLen As Integer
        Dim ValCRC As Integer
        Dim TempCRC() As Byte
        Dim InitArg3 As Integer
        Dim JC As Integer

        MsgLog = ""
        MsgLogx = ""
        MsgLogARG = ""
        CntARG = 0
        ' PosSOL stays -1 until an STX is seen, so separators in a frame without an STX produce no
        ' arguments.
        PosSOL = -1
        Temp = Nothing
        TempCRCCat = Nothing
        TempCRC = Nothing

        ' All argument outputs are cleared first, so arguments the frame does not contain come
        ' back as Nothing. NumArg is not reset and keeps the caller's value when the frame has no
        ' arguments.
        Arg1 = Nothing : Arg2 = Nothing : Arg3 = Nothing : Arg4 = Nothing : Arg5 = Nothing
        On Error GoTo ErrHand

        ' Logs the whole buffer passed in, not only the frame being parsed.
        Ins2Log("RX FRAMEIN:" & Byte2HEX(DataBuffer, LBound(DataBuffer), UBound(DataBuffer)) & vbTab, False)

        'collect all the parts with index value
        For LngI = PosSOH To PosEOT
            Select Case DataBuffer(LngI)
                Case lccSOHb '01 The CMD

                    MsgLogx = "CMD:" & Byte2HEX(DataBuffer, LngI + 1, LngI + 1) & vbTab

                    ' The command is the byte straight after SOH, stored as received.
                    CMDFound = DataBuffer(LngI + 1)
                    MsgLog = MsgLog & MsgLogx

                Case lccSTXb '02 start ARG
                    ' LngJ is set to the first byte of the first argument; it moves past each
                    ' later separator.
                    PosSOL = LngI


                    LngJ = LngI + 1

                Case lccUSb '1F the ARG

                    ' BufLen is the last byte of the argument just closed, so the argument runs
                    ' from LngJ to BufLen. Two adjacent separators give BufLen = LngJ - 1 and a
                    ' zero-length argument.
                    BufLen = LngI - 1

                    If PosSOL <> -1 Then

                        CntARG = CntARG + 1
                        Select Case CntARG
                            Case 1
                                ' Example: an STX at 2 and a separator at 6 give LngJ = 3 and
                                ' BufLen = 5, so Arg1 receives the three bytes at 3 to 5.
                                ReDim Arg1(BufLen - LngJ) : Buffer.BlockCopy(DataBuffer, LngJ, Arg1, 0, BufLen - LngJ + 1)
                                NumArg = 1
                            Case 2
                                ReDim Arg2(BufLen - LngJ) : Buffer.BlockCopy(DataBuffer, LngJ, Arg2, 0, BufLen - LngJ + 1)
                                NumArg = 2
                            Case 3
                                ' 161 is lcc_CMD_RISP_VOCE_MENU. For that response the third piece
                                ' starts Arg3, and later pieces are added to it instead of filling
                                ' separate arrays.
                                If CMD2Wait = 161 Then
                                    If CntARG = 7 Then
                                        ReDim Arg4(BufLen - LngJ) : Buffer.BlockCopy(DataBuffer, LngJ, Arg4, 0, BufLen - LngJ + 1)
                                        NumArg = 4
                                    Else
                                        InitArg3 = 0
                                        ReDim Arg3(InitArg3 + BufLen - LngJ) : Buffer.BlockCopy(DataBuffer, LngJ, Arg3, InitArg3, BufLen - LngJ + 1)
                                        NumArg = 3
                                    End If
                                Else
                                    ReDim Arg3(BufLen - LngJ) : Buffer.BlockCopy(DataBuffer, LngJ, Arg3, 0, BufLen - LngJ + 1)
                                    NumArg = 3
                                End If
                            Case 4
                                If CMD2Wait = 161 Then
                                    If CntARG = 7 Then
                                        ReDim Arg4(BufLen - LngJ) : Buffer.BlockCopy(DataBuffer, LngJ, Arg4, 0, BufLen - LngJ + 1)
                                        NumArg = 4
                                    Else
                                        ' Appends this piece to Arg3 behind a re-inserted 0x1F.
                                        ' Example: Arg3 = 81 82 (UBound 1) and a one-byte piece 83
                                        ' give InitArg3 = 3, Arg3 resized to UBound 3, Arg3(2) =
                                        ' 1F and the piece at index 3, so Arg3 = 81 82 1F 83.
                                        ' StripArg later turns this into 01 02 1F 03.
                                        InitArg3 = UBound(Arg3) + 2
                                        ReDim Preserve Arg3(InitArg3 + BufLen - LngJ)
                                        Arg3(InitArg3 - 1) = lccUSb
                                        Buffer.BlockCopy(DataBuffer, LngJ, Arg3, InitArg3, BufLen - LngJ + 1)
                                        NumArg = 3
                                    End If
                                Else
                                    ReDim Arg4(BufLen - LngJ) : Buffer.BlockCopy(DataBuffer, LngJ, Arg4, 0, BufLen - LngJ + 1)
                                    NumArg = 4
                                End If

                            ' From the fifth piece on, responses other than 161 overwrite Arg5
                            ' each time, so Arg5 ends up holding the last piece. For 161 the
                            ' seventh piece goes to Arg4 and the others are appended to Arg3.
                            Case Is >= 5

                                If CMD2Wait = 161 Then
                                    If CntARG = 7 Then
                                        ReDim Arg4(BufLen - LngJ) : Buffer.BlockCopy(DataBuffer, LngJ, Arg4, 0, BufLen - LngJ + 1)
                                        NumArg = 4
                                    Else
                                        InitArg3 = UBound(Arg3) + 2
                                        ReDim Preserve Arg3(InitArg3 + BufLen - LngJ)
                                        Arg3(InitArg3 - 1) = lccUSb
                                        Buffer.BlockCopy(DataBuffer, LngJ, Arg3, InitArg3, BufLen - LngJ + 1)
                                        NumArg = 3
                                    End If
                                Else
                                    ReDim Arg5(BufLen - LngJ) : Buffer.BlockCopy(DataBuffer, LngJ, Arg5, 0, BufLen - LngJ + 1)
                                    NumArg = 5
                                End If
                            Case Else

                        End Select


                        ' 160 is lcc_CMD_RISP_TESTO. Its second argument is logged raw, the same
                        ' argument ProtPI_WaitCMD leaves unstripped.
                        If CntARG = 2 And CMD2Wait = 160 Then
                            MsgLogARG = "ARG" & CntARG & ":" & Byte2HEX(DataBuffer, LngJ, BufLen) & vbTab
                        Else
                            MsgLogARG = "ARG" & CntARG & ":" & Byte2HEX(DataBuffer, LngJ, BufLen, 128) & vbTab
                        End If
                        MsgLog = MsgLog & MsgLogARG
                    End If

                    ' The next argument starts after this separator whether or not an argument was
                    ' recorded.
                    LngJ = LngI + 1

                Case lccDC2b

                    ' Temp takes SOH through DC2 inclusive, the same span MakeMSG checksums on the
                    ' sending side.
                    ReDim Temp(LngI - PosSOH)
                    Buffer.BlockCopy(DataBuffer, PosSOH, Temp, 0, UBound(Temp) + 1)

                    BufLen = LngI - 1

                    'in case the control ctrl-Y is typed as last arg (some firmware change the content of the last ARG)
                    If PosSOL <> -1 Then

                        ' DC2 closes the final argument exactly as a separator would, with the
                        ' same 161 and 160 rules.
                        CntARG = CntARG + 1
                        Select Case CntARG
                            Case 1
                                ReDim Arg1(BufLen - LngJ) : Buffer.BlockCopy(DataBuffer, LngJ, Arg1, 0, BufLen - LngJ + 1)
                                NumArg = 1
                            Case 2
                                ReDim Arg2(BufLen - LngJ) : Buffer.BlockCopy(DataBuffer, LngJ, Arg2, 0, BufLen - LngJ + 1)
                                NumArg = 2
                            Case 3
                                If CMD2Wait = 161 Then
                                    If CntARG = 7 Then
                                        ReDim Arg4(BufLen - LngJ) : Buffer.BlockCopy(DataBuffer, LngJ, Arg4, 0, BufLen - LngJ + 1)
                                        NumArg = 4
                                    Else
                                        InitArg3 = 0
                                        ReDim Arg3(InitArg3 + BufLen - LngJ) : Buffer.BlockCopy(DataBuffer, LngJ, Arg3, InitArg3, BufLen - LngJ + 1)
                                        NumArg = 3
                                    End If
                                Else
                                    ReDim Arg3(BufLen - LngJ) : Buffer.BlockCopy(DataBuffer, LngJ, Arg3, 0, BufLen - LngJ + 1)
                                    NumArg = 3
                                End If
                            Case 4
                                If CMD2Wait = 161 Then
                                    If CntARG = 7 Then
                                        ReDim Arg4(BufLen - LngJ) : Buffer.BlockCopy(DataBuffer, LngJ, Arg4, 0, BufLen - LngJ + 1)
                                        NumArg = 4
                                    Else
                                        InitArg3 = UBound(Arg3) + 2
                                        ReDim Preserve Arg3(InitArg3 + BufLen - LngJ)
                                        Arg3(InitArg3 - 1) = lccUSb
                                        Buffer.BlockCopy(DataBuffer, LngJ, Arg3, InitArg3, BufLen - LngJ + 1)
                                        NumArg = 3
                                    End If
                                Else
                                    ReDim Arg4(BufLen - LngJ) : Buffer.BlockCopy(DataBuffer, LngJ, Arg4, 0, BufLen - LngJ + 1)
                                    NumArg = 4
                                End If

                            Case Is >= 5
                                If CMD2Wait = 161 Then
                                    If CntARG = 7 Then
                                        ReDim Arg4(BufLen - LngJ) : Buffer.BlockCopy(DataBuffer, LngJ, Arg4, 0, BufLen - LngJ + 1)
                                        NumArg = 4
                                    Else
                                        InitArg3 = UBound(Arg3) + 2
                                        ReDim Preserve Arg3(InitArg3 + BufLen - LngJ)
                                        Arg3(InitArg3 - 1) = lccUSb
                                        Buffer.BlockCopy(DataBuffer, LngJ, Arg3, InitArg3, BufLen - LngJ + 1)
                                        NumArg = 3
                                    End If
                                Else
                                    ReDim Arg5(BufLen - LngJ) : Buffer.BlockCopy(DataBuffer, LngJ, Arg5, 0, BufLen - LngJ + 1)
                                    NumArg = 5
                                End If
                            Case Else

                        End Select

                        If CntARG = 2 And CMD2Wait = 160 Then
                            MsgLogARG = "ARG" & CntARG & ":" & Byte2HEX(DataBuffer, LngJ, BufLen) & vbTab

                        Else
                            MsgLogARG = "ARG" & CntARG & ":" & Byte2HEX(DataBuffer, LngJ, BufLen, 128) & vbTab
                        End If
                        MsgLog = MsgLog & MsgLogARG
                    End If

                    ' After DC2, LngJ points at the first checksum byte, which the EOT case uses
                    ' for its log entry.
                    LngJ = LngI + 1

                Case lccEOTb '04

                    BufLen = LngI - 1

                    ' If no DC2 preceded the EOT, Temp is still Nothing, so MakeCRC fails and
                    ' leaves TempCRC as Nothing. The comparison loop below then raises and the
                    ' frame is rejected.
                    ValCRC = MakeCRC(Temp, TempCRC)

                    ReDim TempCrc1(3)
                    ' The received checksum is the four bytes just before EOT, in the order
                    ' MakeMSG writes them.
                    TempCrc1(0) = DataBuffer(LngI - 4)
                    TempCrc1(1) = DataBuffer(LngI - 3)
                    TempCrc1(2) = DataBuffer(LngI - 2)
                    TempCrc1(3) = DataBuffer(LngI - 1)

                    'ricalcola il CRC
                    MsgLogx = "CRC:" & Byte2HEX(DataBuffer, LngJ, BufLen) & vbTab
                    MsgLog = MsgLog & MsgLogx

                    ' Any differing byte rejects the frame; the computed bytes are logged for
                    ' comparison before the raise.
                    For JC = LBound(TempCRC) To UBound(TempCRC)
                        If TempCRC(JC) <> TempCrc1(JC) Then
                            Ins2Log("CRC ERROR calcotata:" & Byte2HEX(TempCRC, 0, 3) & vbTab, False)
                            Err.Raise(10001, , "CRC Error")
                        End If
                    Next
            End Select
        Next

        ' Reaching here means every byte up to EOT was parsed and the checksum matched.
        ValidateFrame = True
        Ins2Log("RX->" & vbTab & MsgLog, False)
        Exit Function
ErrHand:
        ' ERROUT starts with this function's name, and the WaitCMD caller adds its own prefix when
        ' it raises the text again.
        ERROUT = "ValidateFrame error: " & Err.Description
        Ins2Log("RX->" & vbTab & MsgLog, False)

        ValidateFrame = False

    End Function
    ''' <summary>
    ''' Same parser as ValidateFrame with a sixth argument slot. Pieces five and six go to Arg5 and
    ''' Arg6, and later pieces overwrite Arg6. The 161 and 160 rules are unchanged, and the checksum
    ''' check again covers SOH through DC2.
    ''' </summary>
    Private Function ValidateFrame_6ARG(ByRef CMD2Wait As Byte, ByRef DataBuffer() As Byte, ByRef PosSOH As Integer, ByRef PosEOT As Integer, ByRef CMDFound As Byte, ByRef Arg1() As Byte, ByRef Arg2() As Byte, ByRef Arg3() As Byte, ByRef Arg4() As Byte, ByRef Arg5() As Byte, ByRef Arg6() As Byte, ByRef NumArg As Integer, ByRef ERROUT As String) As Boolean
        Dim LngI, LngJ, CntARG As Integer
        Dim BytesBuff() As Byte
        Dim MsgLog As String
        Dim MsgLogx As String
        Dim MsgLogARG As String
        Dim TempCrc1() As Byte
        Dim TempCRCCat() As Byte
        Dim Temp() As Byte
        Dim PosSOL As Integer
        Dim PosEOL As Integer
        Dim BufLen As Integer
        Dim ValCRC As Integer
        Dim TempCRC() As Byte
        Dim InitArg3 As Integer
        Dim JC As Integer

        MsgLog = ""
        MsgLogx = ""
        MsgLogARG = ""
        CntARG = 0
        PosSOL = -1
        Temp = Nothing
        TempCRCCat = Nothing
        TempCRC = Nothing

        ' All six argument outputs start as Nothing; NumArg keeps its incoming value until an
        ' argument is recorded.
        Arg1 = Nothing : Arg2 = Nothing : Arg3 = Nothing : Arg4 = Nothing : Arg5 = Nothing : Arg6 = Nothing
        On Error GoTo ErrHand

        Ins2Log("RX FRAMEIN:" & Byte2HEX(DataBuffer, LBound(DataBuffer), UBound(DataBuffer)) & vbTab, False)

        'collect all the parts with index value
        For LngI = PosSOH To PosEOT
            Select Case DataBuffer(LngI)
                Case lccSOHb '01 The CMD

                    MsgLogx = "CMD:" & Byte2HEX(DataBuffer, LngI + 1, LngI + 1) & vbTab

                    ' CMDFound is returned whatever its value, and ProtPI_WaitCMD_6ARG compares it
                    ' with the awaited command.
                    CMDFound = DataBuffer(LngI + 1)

                    MsgLog = MsgLog & MsgLogx

                Case lccSTXb '02 start ARG
                    PosSOL = LngI


                    LngJ = LngI + 1

                Case lccUSb '1F the ARG

                    BufLen = LngI - 1

                    If PosSOL <> -1 Then


                        CntARG = CntARG + 1
                        ' CntARG counts closed arguments from 1 and picks the output slot.
                        Select Case CntARG
                            Case 1
                                ReDim Arg1(BufLen - LngJ) : Buffer.BlockCopy(DataBuffer, LngJ, Arg1, 0, BufLen - LngJ + 1)
                                NumArg = 1
                            Case 2
                                ReDim Arg2(BufLen - LngJ) : Buffer.BlockCopy(DataBuffer, LngJ, Arg2, 0, BufLen - LngJ + 1)
                                NumArg = 2
                            Case 3
                                If CMD2Wait = 161 Then
                                    If CntARG = 7 Then
                                        ReDim Arg4(BufLen - LngJ) : Buffer.BlockCopy(DataBuffer, LngJ, Arg4, 0, BufLen - LngJ + 1)
                                        NumArg = 4
                                    Else
                                        InitArg3 = 0
                                        ReDim Arg3(InitArg3 + BufLen - LngJ) : Buffer.BlockCopy(DataBuffer, LngJ, Arg3, InitArg3, BufLen - LngJ + 1)
                                        NumArg = 3
                                    End If
                                Else
                                    ReDim Arg3(BufLen - LngJ) : Buffer.BlockCopy(DataBuffer, LngJ, Arg3, 0, BufLen - LngJ + 1)
                                    NumArg = 3
                                End If
                            Case 4
                                If CMD2Wait = 161 Then
                                    If CntARG = 7 Then
                                        ReDim Arg4(BufLen - LngJ) : Buffer.BlockCopy(DataBuffer, LngJ, Arg4, 0, BufLen - LngJ + 1)
                                        NumArg = 4
                                    Else
                                        InitArg3 = UBound(Arg3) + 2
                                        ReDim Preserve Arg3(InitArg3 + BufLen - LngJ)
                                        Arg3(InitArg3 - 1) = lccUSb
                                        Buffer.BlockCopy(DataBuffer, LngJ, Arg3, InitArg3, BufLen - LngJ + 1)
                                        NumArg = 3
                                    End If
                                Else
                                    ReDim Arg4(BufLen - LngJ) : Buffer.BlockCopy(DataBuffer, LngJ, Arg4, 0, BufLen - LngJ + 1)
                                    NumArg = 4
                                End If
                            ' The fifth piece has its own slot here, while in ValidateFrame it
                            ' shares the branch with every later piece.
                            Case 5
                                If CMD2Wait = 161 Then
                                    If CntARG = 7 Then
                                        ReDim Arg4(BufLen - LngJ) : Buffer.BlockCopy(DataBuffer, LngJ, Arg4, 0, BufLen - LngJ + 1)
                                        NumArg = 4
                                    Else
                                        InitArg3 = UBound(Arg3) + 2
                                        ReDim Preserve Arg3(InitArg3 + BufLen - LngJ)
                                        Arg3(InitArg3 - 1) = lccUSb
                                        Buffer.BlockCopy(DataBuffer, LngJ, Arg3, InitArg3, BufLen - LngJ + 1)
                                        NumArg = 3
                                    End If
                                Else
                                    ReDim Arg5(BufLen - LngJ) : Buffer.BlockCopy(DataBuffer, LngJ, Arg5, 0, BufLen - LngJ + 1)
                                    NumArg = 5
                                End If
                            ' The sixth and later pieces land in Arg6, except for 161, where the
                            ' seventh goes to Arg4 and the rest join Arg3.
                            Case Is >= 6
                                If CMD2Wait = 161 Then
                                    If CntARG = 7 Then
                                        ReDim Arg4(BufLen - LngJ) : Buffer.BlockCopy(DataBuffer, LngJ, Arg4, 0, BufLen - LngJ + 1)
                                        NumArg = 4
                                    Else
                                        InitArg3 = UBound(Arg3) + 2
                                        ReDim Preserve Arg3(InitArg3 + BufLen - LngJ)
                                        Arg3(InitArg3 - 1) = lccUSb
                                        Buffer.BlockCopy(DataBuffer, LngJ, Arg3, InitArg3, BufLen - LngJ + 1)
                                        NumArg = 3
                                    End If
                                Else
                                    ReDim Arg6(BufLen - LngJ) : Buffer.BlockCopy(DataBuffer, LngJ, Arg6, 0, BufLen - LngJ + 1)
                                    NumArg = 6
                                End If

                            Case Else

                        End Select

                        ' For 160 the second argument is logged without removing the offset.
                        If CntARG = 2 And CMD2Wait = 160 Then
                            MsgLogARG = "ARG" & CntARG & ":" & Byte2HEX(DataBuffer, LngJ, BufLen) & vbTab
                        Else
                            MsgLogARG = "ARG" & CntARG & ":" & Byte2HEX(DataBuffer, LngJ, BufLen, 128) & vbTab
                        End If
                        MsgLog = MsgLog & MsgLogARG
                    End If

                    LngJ = LngI + 1

                Case lccDC2b

                    ' Copies SOH through DC2 for the checksum, as MakeMSG_6ARG sums that same
                    ' span.
                    ReDim Temp(LngI - PosSOH)
                    Buffer.BlockCopy(DataBuffer, PosSOH, Temp, 0, UBound(Temp) + 1)

                    BufLen = LngI - 1

                    'in case the control ctrl-Y is typed as last arg (some firmware change the content of the last ARG)
                    If PosSOL <> -1 Then

                        ' The argument closed by DC2 is counted like any other, so a frame with
                        ' one argument ends here with NumArg = 1.
                        CntARG = CntARG + 1
                        Select Case CntARG
                            Case 1
                                ReDim Arg1(BufLen - LngJ) : Buffer.BlockCopy(DataBuffer, LngJ, Arg1, 0, BufLen - LngJ + 1)
                                NumArg = 1
                            Case 2
                                ReDim Arg2(BufLen - LngJ) : Buffer.BlockCopy(DataBuffer, LngJ, Arg2, 0, BufLen - LngJ + 1)
                                NumArg = 2
                            Case 3
                                If CMD2Wait = 161 Then
                                    If CntARG = 7 Then
                                        ReDim Arg4(BufLen - LngJ) : Buffer.BlockCopy(DataBuffer, LngJ, Arg4, 0, BufLen - LngJ + 1)
                                        NumArg = 4
                                    Else
                                        InitArg3 = 0
                                        ReDim Arg3(InitArg3 + BufLen - LngJ) : Buffer.BlockCopy(DataBuffer, LngJ, Arg3, InitArg3, BufLen - LngJ + 1)
                                        NumArg = 3
                                    End If
                                Else
                                    ReDim Arg3(BufLen - LngJ) : Buffer.BlockCopy(DataBuffer, LngJ, Arg3, 0, BufLen - LngJ + 1)
                                    NumArg = 3
                                End If
                            Case 4
                                If CMD2Wait = 161 Then
                                    If CntARG = 7 Then
                                        ReDim Arg4(BufLen - LngJ) : Buffer.BlockCopy(DataBuffer, LngJ, Arg4, 0, BufLen - LngJ + 1)
                                        NumArg = 4
                                    Else
                                        InitArg3 = UBound(Arg3) + 2
                                        ReDim Preserve Arg3(InitArg3 + BufLen - LngJ)
                                        Arg3(InitArg3 - 1) = lccUSb
                                        Buffer.BlockCopy(DataBuffer, LngJ, Arg3, InitArg3, BufLen - LngJ + 1)
                                        NumArg = 3
                                    End If
                                Else
                                    ReDim Arg4(BufLen - LngJ) : Buffer.BlockCopy(DataBuffer, LngJ, Arg4, 0, BufLen - LngJ + 1)
                                    NumArg = 4
                                End If
                            Case 5
                                If CMD2Wait = 161 Then
                                    If CntARG = 7 Then
                                        ReDim Arg4(BufLen - LngJ) : Buffer.BlockCopy(DataBuffer, LngJ, Arg4, 0, BufLen - LngJ + 1)
                                        NumArg = 4
                                    Else
                                        InitArg3 = UBound(Arg3) + 2
                                        ReDim Preserve Arg3(InitArg3 + BufLen - LngJ)
                                        Arg3(InitArg3 - 1) = lccUSb
                                        Buffer.BlockCopy(DataBuffer, LngJ, Arg3, InitArg3, BufLen - LngJ + 1)
                                        NumArg = 3
                                    End If
                                Else
                                    ReDim Arg5(BufLen - LngJ) : Buffer.BlockCopy(DataBuffer, LngJ, Arg5, 0, BufLen - LngJ + 1)
                                    NumArg = 5
                                End If
                            Case Is >= 6
                                If CMD2Wait = 161 Then
                                    If CntARG = 7 Then
                                        ReDim Arg4(BufLen - LngJ) : Buffer.BlockCopy(DataBuffer, LngJ, Arg4, 0, BufLen - LngJ + 1)
                                        NumArg = 4
                                    Else
                                        InitArg3 = UBound(Arg3) + 2
                                        ReDim Preserve Arg3(InitArg3 + BufLen - LngJ)
                                        Arg3(InitArg3 - 1) = lccUSb
                                        Buffer.BlockCopy(DataBuffer, LngJ, Arg3, InitArg3, BufLen - LngJ + 1)
                                        NumArg = 3
                                    End If
                                Else
                                    ReDim Arg6(BufLen - LngJ) : Buffer.BlockCopy(DataBuffer, LngJ, Arg6, 0, BufLen - LngJ + 1)
                                    NumArg = 6
                                End If

                            Case Else

                        End Select

                        If CntARG = 2 And CMD2Wait = 160 Then
                            MsgLogARG = "ARG" & CntARG & ":" & Byte2HEX(DataBuffer, LngJ, BufLen) & vbTab
                        Else
                            MsgLogARG = "ARG" & CntARG & ":" & Byte2HEX(DataBuffer, LngJ, BufLen, 128) & vbTab
                        End If
                        MsgLog = MsgLog & MsgLogARG
                    End If

                    ' LngJ now marks the first checksum byte for the CRC log entry.
                    LngJ = LngI + 1

                Case lccEOTb '04

                    BufLen = LngI - 1

                    ' A missing DC2 leaves Temp as Nothing, and the comparison below then raises
                    ' and rejects the frame.
                    ValCRC = MakeCRC(Temp, TempCRC)

                    ReDim TempCrc1(3)
                    TempCrc1(0) = DataBuffer(LngI - 4)
                    TempCrc1(1) = DataBuffer(LngI - 3)
                    TempCrc1(2) = DataBuffer(LngI - 2)
                    TempCrc1(3) = DataBuffer(LngI - 1)

                    'ricalcola il CRC
                    MsgLogx = "CRC:" & Byte2HEX(DataBuffer, LngJ, BufLen) & vbTab
                    MsgLog = MsgLog & MsgLogx

                    ' Compares the computed checksum byte by byte with the four bytes before EOT.
                    For JC = LBound(TempCRC) To UBound(TempCRC)
                        If TempCRC(JC) <> TempCrc1(JC) Then
                            Ins2Log("CRC ERROR calcotata:" & Byte2HEX(TempCRC, 0, 3) & vbTab, False)
                            Err.Raise(10001, , "CRC Error")
                        End If
                    Next
            End Select
        Next

        ValidateFrame_6ARG = True
        Ins2Log("RX->" & vbTab & MsgLog, False)
        Exit Function
ErrHand:
        ' The caller turns this into "ProtPI_WaitCMD_6ARG error: ValidateFrame_6ARG error: ...".
        ERROUT = "ValidateFrame_6ARG error: " & Err.Description
        Ins2Log("RX->" & vbTab & MsgLog, False)

        ValidateFrame_6ARG = False

    End Function
    ''' <summary>
    ''' Eleven-slot version of ValidateFrame. Pieces 1 to 10 each get their own array, and the
    ''' eleventh and later overwrite Arg11. For 161 the third piece onward still collects into Arg3,
    ''' apart from the seventh, which goes to Arg4.
    ''' </summary>
    Private Function ValidateFrame_11ARG(ByRef CMD2Wait As Byte, ByRef DataBuffer() As Byte, ByRef PosSOH As Integer, ByRef PosEOT As Integer, ByRef CMDFound As Byte, ByRef Arg1() As Byte, ByRef Arg2() As Byte, ByRef Arg3() As Byte, ByRef Arg4() As Byte, ByRef Arg5() As Byte, ByRef Arg6() As Byte, ByRef Arg7() As Byte, ByRef Arg8() As Byte, ByRef Arg9() As Byte, ByRef Arg10() As Byte, ByRef Arg11() As Byte, ByRef NumArg As Integer, ByRef ERROUT As String) As Boolean
        Dim LngI, LngJ, CntARG As Integer
        Dim BytesBuff() As Byte
        Dim MsgLog As String
        Dim MsgLogx As String
        Dim MsgLogARG As String
        Dim TempCrc1() As Byte
        Dim TempCRCCat() As Byte
        Dim Temp() As Byte
        Dim PosSOL As Integer
        Dim PosEOL As Integer
        Dim BufLen As Integer
        Dim ValCRC As Integer
        Dim TempCRC() As Byte
        Dim InitArg3 As Integer
        Dim JC As Integer

        MsgLog = ""
        MsgLogx = ""
        MsgLogARG = ""
        CntARG = 0
        PosSOL = -1
        Temp = Nothing
        TempCRCCat = Nothing
        TempCRC = Nothing

        ' All eleven outputs are cleared before parsing, so unused slots come back as Nothing.
        Arg1 = Nothing : Arg2 = Nothing : Arg3 = Nothing : Arg4 = Nothing : Arg5 = Nothing
        Arg6 = Nothing : Arg7 = Nothing : Arg8 = Nothing : Arg9 = Nothing : Arg10 = Nothing : Arg11 = Nothing
        On Error GoTo ErrHand

        ' The log shows the full buffer passed in, which may include bytes outside this frame.
        Ins2Log("RX FRAMEIN:" & Byte2HEX(DataBuffer, LBound(DataBuffer), UBound(DataBuffer)) & vbTab, False)

        'collect all the parts with index value
        For LngI = PosSOH To PosEOT
            Select Case DataBuffer(LngI)
                Case lccSOHb '01 The CMD

                    MsgLogx = "CMD:" & Byte2HEX(DataBuffer, LngI + 1, LngI + 1) & vbTab

                    CMDFound = DataBuffer(LngI + 1)

                    MsgLog = MsgLog & MsgLogx

                Case lccSTXb '02 start ARG
                    PosSOL = LngI


                    LngJ = LngI + 1

                Case lccUSb '1F the ARG

                    BufLen = LngI - 1

                    If PosSOL <> -1 Then


                        CntARG = CntARG + 1
                        ' Each closed argument selects its slot by count.
                        Select Case CntARG
                            Case 1
                                ReDim Arg1(BufLen - LngJ) : Buffer.BlockCopy(DataBuffer, LngJ, Arg1, 0, BufLen - LngJ + 1)
                                NumArg = 1
                            Case 2
                                ReDim Arg2(BufLen - LngJ) : Buffer.BlockCopy(DataBuffer, LngJ, Arg2, 0, BufLen - LngJ + 1)
                                NumArg = 2
                            Case 3
                                If CMD2Wait = 161 Then
                                    If CntARG = 7 Then
                                        ReDim Arg4(BufLen - LngJ) : Buffer.BlockCopy(DataBuffer, LngJ, Arg4, 0, BufLen - LngJ + 1)
                                        NumArg = 4
                                    Else
                                        InitArg3 = 0
                                        ReDim Arg3(InitArg3 + BufLen - LngJ) : Buffer.BlockCopy(DataBuffer, LngJ, Arg3, InitArg3, BufLen - LngJ + 1)
                                        NumArg = 3
                                    End If
                                Else
                                    ReDim Arg3(BufLen - LngJ) : Buffer.BlockCopy(DataBuffer, LngJ, Arg3, 0, BufLen - LngJ + 1)
                                    NumArg = 3
                                End If
                            Case 4
                                If CMD2Wait = 161 Then
                                    If CntARG = 7 Then
                                        ReDim Arg4(BufLen - LngJ) : Buffer.BlockCopy(DataBuffer, LngJ, Arg4, 0, BufLen - LngJ + 1)
                                        NumArg = 4
                                    Else
                                        InitArg3 = UBound(Arg3) + 2
                                        ReDim Preserve Arg3(InitArg3 + BufLen - LngJ)
                                        Arg3(InitArg3 - 1) = lccUSb
                                        Buffer.BlockCopy(DataBuffer, LngJ, Arg3, InitArg3, BufLen - LngJ + 1)
                                        NumArg = 3
                                    End If
                                Else
                                    ReDim Arg4(BufLen - LngJ) : Buffer.BlockCopy(DataBuffer, LngJ, Arg4, 0, BufLen - LngJ + 1)
                                    NumArg = 4
                                End If
                            Case 5
                                If CMD2Wait = 161 Then
                                    If CntARG = 7 Then
                                        ReDim Arg4(BufLen - LngJ) : Buffer.BlockCopy(DataBuffer, LngJ, Arg4, 0, BufLen - LngJ + 1)
                                        NumArg = 4
                                    Else
                                        InitArg3 = UBound(Arg3) + 2
                                        ReDim Preserve Arg3(InitArg3 + BufLen - LngJ)
                                        Arg3(InitArg3 - 1) = lccUSb
                                        Buffer.BlockCopy(DataBuffer, LngJ, Arg3, InitArg3, BufLen - LngJ + 1)
                                        NumArg = 3
                                    End If
                                Else
                                    ReDim Arg5(BufLen - LngJ) : Buffer.BlockCopy(DataBuffer, LngJ, Arg5, 0, BufLen - LngJ + 1)
                                    NumArg = 5
                                End If
                            Case 6
                                If CMD2Wait = 161 Then
                                    If CntARG = 7 Then
                                        ReDim Arg4(BufLen - LngJ) : Buffer.BlockCopy(DataBuffer, LngJ, Arg4, 0, BufLen - LngJ + 1)
                                        NumArg = 4
                                    Else
                                        InitArg3 = UBound(Arg3) + 2
                                        ReDim Preserve Arg3(InitArg3 + BufLen - LngJ)
                                        Arg3(InitArg3 - 1) = lccUSb
                                        Buffer.BlockCopy(DataBuffer, LngJ, Arg3, InitArg3, BufLen - LngJ + 1)
                                        NumArg = 3
                                    End If
                                Else
                                    ReDim Arg6(BufLen - LngJ) : Buffer.BlockCopy(DataBuffer, LngJ, Arg6, 0, BufLen - LngJ + 1)
                                    NumArg = 6
                                End If
                            ' For 161 the seventh piece goes to Arg4; for other responses it fills
                            ' Arg7.
                            Case 7
                                If CMD2Wait = 161 Then
                                    If CntARG = 7 Then
                                        ReDim Arg4(BufLen - LngJ) : Buffer.BlockCopy(DataBuffer, LngJ, Arg4, 0, BufLen - LngJ + 1)
                                        NumArg = 4
                                    Else
                                        InitArg3 = UBound(Arg3) + 2
                                        ReDim Preserve Arg3(InitArg3 + BufLen - LngJ)
                                        Arg3(InitArg3 - 1) = lccUSb
                                        Buffer.BlockCopy(DataBuffer, LngJ, Arg3, InitArg3, BufLen - LngJ + 1)
                                        NumArg = 3
                                    End If
                                Else
                                    ReDim Arg7(BufLen - LngJ) : Buffer.BlockCopy(DataBuffer, LngJ, Arg7, 0, BufLen - LngJ + 1)
                                    NumArg = 7
                                End If
                            Case 8
                                If CMD2Wait = 161 Then
                                    If CntARG = 7 Then
                                        ReDim Arg4(BufLen - LngJ) : Buffer.BlockCopy(DataBuffer, LngJ, Arg4, 0, BufLen - LngJ + 1)
                                        NumArg = 4
                                    Else
                                        InitArg3 = UBound(Arg3) + 2
                                        ReDim Preserve Arg3(InitArg3 + BufLen - LngJ)
                                        Arg3(InitArg3 - 1) = lccUSb
                                        Buffer.BlockCopy(DataBuffer, LngJ, Arg3, InitArg3, BufLen - LngJ + 1)
                                        NumArg = 3
                                    End If
                                Else
                                    ReDim Arg8(BufLen - LngJ) : Buffer.BlockCopy(DataBuffer, LngJ, Arg8, 0, BufLen - LngJ + 1)
                                    NumArg = 8
                                End If
                            Case 9
                                If CMD2Wait = 161 Then
                                    If CntARG = 7 Then
                                        ReDim Arg4(BufLen - LngJ) : Buffer.BlockCopy(DataBuffer, LngJ, Arg4, 0, BufLen - LngJ + 1)
                                        NumArg = 4
                                    Else
                                        InitArg3 = UBound(Arg3) + 2
                                        ReDim Preserve Arg3(InitArg3 + BufLen - LngJ)
                                        Arg3(InitArg3 - 1) = lccUSb
                                        Buffer.BlockCopy(DataBuffer, LngJ, Arg3, InitArg3, BufLen - LngJ + 1)
                                        NumArg = 3
                                    End If
                                Else
                                    ReDim Arg9(BufLen - LngJ) : Buffer.BlockCopy(DataBuffer, LngJ, Arg9, 0, BufLen - LngJ + 1)
                                    NumArg = 9
                                End If
                            Case 10
                                If CMD2Wait = 161 Then
                                    If CntARG = 7 Then
                                        ReDim Arg4(BufLen - LngJ) : Buffer.BlockCopy(DataBuffer, LngJ, Arg4, 0, BufLen - LngJ + 1)
                                        NumArg = 4
                                    Else
                                        InitArg3 = UBound(Arg3) + 2
                                        ReDim Preserve Arg3(InitArg3 + BufLen - LngJ)
                                        Arg3(InitArg3 - 1) = lccUSb
                                        Buffer.BlockCopy(DataBuffer, LngJ, Arg3, InitArg3, BufLen - LngJ + 1)
                                        NumArg = 3
                                    End If
                                Else
                                    ReDim Arg10(BufLen - LngJ) : Buffer.BlockCopy(DataBuffer, LngJ, Arg10, 0, BufLen - LngJ + 1)
                                    NumArg = 10
                                End If
                            ' Pieces from the eleventh on overwrite Arg11, so only the last of
                            ' them is kept.
                            Case Is >= 11
                                If CMD2Wait = 161 Then
                                    If CntARG = 7 Then
                                        ReDim Arg4(BufLen - LngJ) : Buffer.BlockCopy(DataBuffer, LngJ, Arg4, 0, BufLen - LngJ + 1)
                                        NumArg = 4
                                    Else
                                        InitArg3 = UBound(Arg3) + 2
                                        ReDim Preserve Arg3(InitArg3 + BufLen - LngJ)
                                        Arg3(InitArg3 - 1) = lccUSb
                                        Buffer.BlockCopy(DataBuffer, LngJ, Arg3, InitArg3, BufLen - LngJ + 1)
                                        NumArg = 3
                                    End If
                                Else
                                    ReDim Arg11(BufLen - LngJ) : Buffer.BlockCopy(DataBuffer, LngJ, Arg11, 0, BufLen - LngJ + 1)
                                    NumArg = 11
                                End If

                            Case Else

                        End Select

                        ' The 160 case logs its second argument raw, matching the WaitCMD
                        ' functions, which do not strip it.
                        If CntARG = 2 And CMD2Wait = 160 Then
                            MsgLogARG = "ARG" & CntARG & ":" & Byte2HEX(DataBuffer, LngJ, BufLen) & vbTab
                        Else
                            MsgLogARG = "ARG" & CntARG & ":" & Byte2HEX(DataBuffer, LngJ, BufLen, 128) & vbTab
                        End If
                        MsgLog = MsgLog & MsgLogARG
                    End If

                    LngJ = LngI + 1

                Case lccDC2b

                    ' SOH through DC2 is copied for the checksum, whatever number of arguments the
                    ' frame had.
                    ReDim Temp(LngI - PosSOH)
                    Buffer.BlockCopy(DataBuffer, PosSOH, Temp, 0, UBound(Temp) + 1)

                    BufLen = LngI - 1

                    'in case the control ctrl-Y is typed as last arg (some firmware change the content of the last ARG)
                    If PosSOL <> -1 Then

                        CntARG = CntARG + 1
                        Select Case CntARG
                            Case 1
                                ReDim Arg1(BufLen - LngJ) : Buffer.BlockCopy(DataBuffer, LngJ, Arg1, 0, BufLen - LngJ + 1)
                                NumArg = 1
                            Case 2
                                ReDim Arg2(BufLen - LngJ) : Buffer.BlockCopy(DataBuffer, LngJ, Arg2, 0, BufLen - LngJ + 1)
                                NumArg = 2
                            Case 3
                                If CMD2Wait = 161 Then
                                    If CntARG = 7 Then
                                        ReDim Arg4(BufLen - LngJ) : Buffer.BlockCopy(DataBuffer, LngJ, Arg4, 0, BufLen - LngJ + 1)
                                        NumArg = 4
                                    Else
                                        InitArg3 = 0
                                        ReDim Arg3(InitArg3 + BufLen - LngJ) : Buffer.BlockCopy(DataBuffer, LngJ, Arg3, InitArg3, BufLen - LngJ + 1)
                                        NumArg = 3
                                    End If
                                Else
                                    ReDim Arg3(BufLen - LngJ) : Buffer.BlockCopy(DataBuffer, LngJ, Arg3, 0, BufLen - LngJ + 1)
                                    NumArg = 3
                                End If
                            Case 4
                                If CMD2Wait = 161 Then
                                    If CntARG = 7 Then
                                        ReDim Arg4(BufLen - LngJ) : Buffer.BlockCopy(DataBuffer, LngJ, Arg4, 0, BufLen - LngJ + 1)
                                        NumArg = 4
                                    Else
                                        InitArg3 = UBound(Arg3) + 2
                                        ReDim Preserve Arg3(InitArg3 + BufLen - LngJ)
                                        Arg3(InitArg3 - 1) = lccUSb
                                        Buffer.BlockCopy(DataBuffer, LngJ, Arg3, InitArg3, BufLen - LngJ + 1)
                                        NumArg = 3
                                    End If
                                Else
                                    ReDim Arg4(BufLen - LngJ) : Buffer.BlockCopy(DataBuffer, LngJ, Arg4, 0, BufLen - LngJ + 1)
                                    NumArg = 4
                                End If
                            Case 5
                                If CMD2Wait = 161 Then
                                    If CntARG = 7 Then
                                        ReDim Arg4(BufLen - LngJ) : Buffer.BlockCopy(DataBuffer, LngJ, Arg4, 0, BufLen - LngJ + 1)
                                        NumArg = 4
                                    Else
                                        InitArg3 = UBound(Arg3) + 2
                                        ReDim Preserve Arg3(InitArg3 + BufLen - LngJ)
                                        Arg3(InitArg3 - 1) = lccUSb
                                        Buffer.BlockCopy(DataBuffer, LngJ, Arg3, InitArg3, BufLen - LngJ + 1)
                                        NumArg = 3
                                    End If
                                Else
                                    ReDim Arg5(BufLen - LngJ) : Buffer.BlockCopy(DataBuffer, LngJ, Arg5, 0, BufLen - LngJ + 1)
                                    NumArg = 5
                                End If
                            Case 6
                                If CMD2Wait = 161 Then
                                    If CntARG = 7 Then
                                        ReDim Arg4(BufLen - LngJ) : Buffer.BlockCopy(DataBuffer, LngJ, Arg4, 0, BufLen - LngJ + 1)
                                        NumArg = 4
                                    Else
                                        InitArg3 = UBound(Arg3) + 2
                                        ReDim Preserve Arg3(InitArg3 + BufLen - LngJ)
                                        Arg3(InitArg3 - 1) = lccUSb
                                        Buffer.BlockCopy(DataBuffer, LngJ, Arg3, InitArg3, BufLen - LngJ + 1)
                                        NumArg = 3
                                    End If
                                Else
                                    ReDim Arg6(BufLen - LngJ) : Buffer.BlockCopy(DataBuffer, LngJ, Arg6, 0, BufLen - LngJ + 1)
                                    NumArg = 6
                                End If
                            Case 7
                                If CMD2Wait = 161 Then
                                    If CntARG = 7 Then
                                        ReDim Arg4(BufLen - LngJ) : Buffer.BlockCopy(DataBuffer, LngJ, Arg4, 0, BufLen - LngJ + 1)
                                        NumArg = 4
                                    Else
                                        InitArg3 = UBound(Arg3) + 2
                                        ReDim Preserve Arg3(InitArg3 + BufLen - LngJ)
                                        Arg3(InitArg3 - 1) = lccUSb
                                        Buffer.BlockCopy(DataBuffer, LngJ, Arg3, InitArg3, BufLen - LngJ + 1)
                                        NumArg = 3
                                    End If
                                Else
                                    ReDim Arg7(BufLen - LngJ) : Buffer.BlockCopy(DataBuffer, LngJ, Arg7, 0, BufLen - LngJ + 1)
                                    NumArg = 7
                                End If
                            Case 8
                                If CMD2Wait = 161 Then
                                    If CntARG = 7 Then
                                        ReDim Arg4(BufLen - LngJ) : Buffer.BlockCopy(DataBuffer, LngJ, Arg4, 0, BufLen - LngJ + 1)
                                        NumArg = 4
                                    Else
                                        InitArg3 = UBound(Arg3) + 2
                                        ReDim Preserve Arg3(InitArg3 + BufLen - LngJ)
                                        Arg3(InitArg3 - 1) = lccUSb
                                        Buffer.BlockCopy(DataBuffer, LngJ, Arg3, InitArg3, BufLen - LngJ + 1)
                                        NumArg = 3
                                    End If
                                Else
                                    ReDim Arg8(BufLen - LngJ) : Buffer.BlockCopy(DataBuffer, LngJ, Arg8, 0, BufLen - LngJ + 1)
                                    NumArg = 8
                                End If
                            Case 9
                                If CMD2Wait = 161 Then
                                    If CntARG = 7 Then
                                        ReDim Arg4(BufLen - LngJ) : Buffer.BlockCopy(DataBuffer, LngJ, Arg4, 0, BufLen - LngJ + 1)
                                        NumArg = 4
                                    Else
                                        InitArg3 = UBound(Arg3) + 2
                                        ReDim Preserve Arg3(InitArg3 + BufLen - LngJ)
                                        Arg3(InitArg3 - 1) = lccUSb
                                        Buffer.BlockCopy(DataBuffer, LngJ, Arg3, InitArg3, BufLen - LngJ + 1)
                                        NumArg = 3
                                    End If
                                Else
                                    ReDim Arg9(BufLen - LngJ) : Buffer.BlockCopy(DataBuffer, LngJ, Arg9, 0, BufLen - LngJ + 1)
                                    NumArg = 9
                                End If
                            Case 10
                                If CMD2Wait = 161 Then
                                    If CntARG = 7 Then
                                        ReDim Arg4(BufLen - LngJ) : Buffer.BlockCopy(DataBuffer, LngJ, Arg4, 0, BufLen - LngJ + 1)
                                        NumArg = 4
                                    Else
                                        InitArg3 = UBound(Arg3) + 2
                                        ReDim Preserve Arg3(InitArg3 + BufLen - LngJ)
                                        Arg3(InitArg3 - 1) = lccUSb
                                        Buffer.BlockCopy(DataBuffer, LngJ, Arg3, InitArg3, BufLen - LngJ + 1)
                                        NumArg = 3
                                    End If
                                Else
                                    ReDim Arg10(BufLen - LngJ) : Buffer.BlockCopy(DataBuffer, LngJ, Arg10, 0, BufLen - LngJ + 1)
                                    NumArg = 10
                                End If
                            Case Is >= 11
                                If CMD2Wait = 161 Then
                                    If CntARG = 7 Then
                                        ReDim Arg4(BufLen - LngJ) : Buffer.BlockCopy(DataBuffer, LngJ, Arg4, 0, BufLen - LngJ + 1)
                                        NumArg = 4
                                    Else
                                        InitArg3 = UBound(Arg3) + 2
                                        ReDim Preserve Arg3(InitArg3 + BufLen - LngJ)
                                        Arg3(InitArg3 - 1) = lccUSb
                                        Buffer.BlockCopy(DataBuffer, LngJ, Arg3, InitArg3, BufLen - LngJ + 1)
                                        NumArg = 3
                                    End If
                                Else
                                    ReDim Arg11(BufLen - LngJ) : Buffer.BlockCopy(DataBuffer, LngJ, Arg11, 0, BufLen - LngJ + 1)
                                    NumArg = 11
                                End If

                            Case Else

                        End Select

                        If CntARG = 2 And CMD2Wait = 160 Then
                            MsgLogARG = "ARG" & CntARG & ":" & Byte2HEX(DataBuffer, LngJ, BufLen) & vbTab
                        Else
                            MsgLogARG = "ARG" & CntARG & ":" & Byte2HEX(DataBuffer, LngJ, BufLen, 128) & vbTab
                        End If
                        MsgLog = MsgLog & MsgLogARG
                    End If

                    ' After DC2 the next bytes are the checksum, logged from here in the EOT case.
                    LngJ = LngI + 1

                Case lccEOTb '04

                    BufLen = LngI - 1

                    ' The checksum of the received span is recomputed with MakeCRC, the function
                    ' the sender used.
                    ValCRC = MakeCRC(Temp, TempCRC)

                    ReDim TempCrc1(3)
                    TempCrc1(0) = DataBuffer(LngI - 4)
                    TempCrc1(1) = DataBuffer(LngI - 3)
                    TempCrc1(2) = DataBuffer(LngI - 2)
                    TempCrc1(3) = DataBuffer(LngI - 1)

                    'ricalcola il CRC
                    MsgLogx = "CRC:" & Byte2HEX(DataBuffer, LngJ, BufLen) & vbTab
                    MsgLog = MsgLog & MsgLogx

                    ' A single mismatched byte rejects the frame with "CRC Error".
                    For JC = LBound(TempCRC) To UBound(TempCRC)
                        If TempCRC(JC) <> TempCrc1(JC) Then
                            Ins2Log("CRC ERROR calcotata:" & Byte2HEX(TempCRC, 0, 3) & vbTab, False)
                            Err.Raise(10001, , "CRC Error")
                        End If
                    Next
            End Select
        Next

        ' The frame is accepted and the decoded parts are logged.
        ValidateFrame_11ARG = True
        Ins2Log("RX->" & vbTab & MsgLog, False)
        Exit Function
ErrHand:
        ERROUT = "ValidateFrame_11ARG error: " & Err.Description
        Ins2Log("RX->" & vbTab & MsgLog, False)

        ValidateFrame_11ARG = False

    End Function
    ''' <summary>
    ''' Reads device data out of the decoded arguments of an info response. Arg1's first four bytes
    ''' must match the pattern for the current ARTCurrent value. Each output is then built from a
    ''' pair of bytes as high times 16 plus low, and for BrandCurrent 1 or 2, Arg9(0) must equal
    ''' that value. It returns True only when both checks pass.
    ''' </summary>
    Public Function GetINFODevice(ByRef Arg1() As Byte, ByRef Arg2() As Byte, ByRef Arg3() As Byte, ByRef Arg4() As Byte, ByRef Arg5() As Byte, ByRef Arg9() As Byte, ByRef Maj As Integer, ByRef Min As Integer, ByRef Rev As Integer, ByRef VerFPGA As Integer, ByRef NumSkin As Integer, ByRef VerHW As Integer, ByRef ERROUT As String) As Boolean
        ' Resume Next means a missing or too short argument array does not raise here; the
        ' statement that failed is skipped and the function carries on.
        On Error Resume Next

        Dim Lvalid As Boolean
        Dim Fase As Integer

        Lvalid = False

        ' Any ARTCurrent other than 1, 2 or 3 leaves Lvalid False, so the device is reported as
        ' not recognized.
        If ARTCurrent = 1 Then
            If Arg1(0) = &H0S And Arg1(1) = &H0S And Arg1(2) = &HAS And Arg1(3) = &H1S Then
                Lvalid = True
            End If
        ElseIf ARTCurrent = 2 Then
            If Arg1(0) = &H0S And Arg1(1) = &H0S And Arg1(2) = &H9S And Arg1(3) = &HCS Then
                Lvalid = True
            End If
        ElseIf ARTCurrent = 3 Then
            If Arg1(0) = &H0S And Arg1(1) = &H0S And Arg1(2) = &H9S And Arg1(3) = &HDS Then
                Lvalid = True
            End If
        End If


        ' The outputs are only written when Arg1 matched; otherwise they keep the caller's values.
        If Lvalid = True Then

            ' Example: Arg5(2) = 3 and Arg5(3) = 10 give NumSkin = 3 * 16 + 10 = 58. With stripped
            ' bytes each below 16, the pair reads as a two-digit hex number.
            Fase = CShort(Arg5(2) * 16S)
            Fase = Fase + Arg5(3)
            NumSkin = Fase

            Fase = CShort(Arg4(2) * 16S)
            Fase = Fase + Arg4(3)
            VerFPGA = Fase

            ' VerHW uses the first two bytes of Arg4 and VerFPGA the last two; Maj uses Arg2(2)
            ' and Arg2(3), while Min and Rev split Arg3 the same way.
            Fase = CShort(Arg4(0) * 16S)
            Fase = Fase + Arg4(1)
            VerHW = Fase


            ' Arg2's first two bytes are not used here; only its third and fourth form Maj.
            Fase = CShort(Arg2(2) * 16S)
            Fase = Fase + Arg2(3)
            Maj = Fase

            Fase = CShort(Arg3(0) * 16S)
            Fase = Fase + Arg3(1)
            Min = Fase


            Fase = CShort(Arg3(2) * 16S)
            Fase = Fase + Arg3(3)
            Rev = Fase

            'Creazione dell'apparecchio
            If BrandCurrent = 1 Then '3030
                ' Arg9(0) must equal BrandCurrent itself, 1 in this branch, for the device to be
                ' accepted.
                Fase = Arg9(0)
                If Fase <> &H1S Then
                    ERROUT = "Device non recognized"
                    GetINFODevice = False
                    Exit Function
                Else
                    GetINFODevice = True
                    Exit Function
                End If
            End If
            ' Same check for BrandCurrent 2. A BrandCurrent other than 1 or 2 falls through both
            ' checks and returns False with ERROUT untouched.
            If BrandCurrent = 2 Then '4040
                Fase = Arg9(0)
                If Fase <> &H2S Then
                    ERROUT = "Device non recognized"
                    GetINFODevice = False
                    Exit Function
                Else
                    GetINFODevice = True
                    Exit Function
                End If
            End If

        Else
            ' The Arg1 pattern failed, so no output was written.
            ERROUT = "Device non recognized"
            GetINFODevice = False
        End If
    End Function


    ''' <summary>
    ''' Same port setup as ProtPI_OpenPort, with RTS raised before opening. Its log calls pass False
    ''' where ProtPI_OpenPort passes True. It returns True on success, or False with the exception
    ''' message in ERROUT.
    ''' </summary>
    Public Function ProtPI_OpenPortWithRTSEnable(ByRef ComPort As Short, ByRef COMMObj As System.IO.Ports.SerialPort, ByRef ERROUT As String) As Boolean
        Try
            Ins2Log("rtsenable opening COM" & ComPort, False)
            ' An open port is drained and closed first, because PortName cannot change while the
            ' port is open.
            If COMMObj.IsOpen Then
                COMMObj.ReadExisting()
                COMMObj.Close()
            End If
            COMMObj.DataBits = 8
            COMMObj.Parity = System.IO.Ports.Parity.None
            COMMObj.StopBits = System.IO.Ports.StopBits.One
            COMMObj.Handshake = IO.Ports.Handshake.None
            COMMObj.BaudRate = glComSettings
            COMMObj.DiscardNull = False
            COMMObj.ParityReplace = 0
            COMMObj.WriteBufferSize = 2048
            COMMObj.ReadBufferSize = 2048
            COMMObj.PortName = "COM" & ComPort
            ' RtsEnable is set before Open, so the line is asserted as soon as the port opens. It
            ' stays set on this SerialPort object, and ProtPI_OpenPort does not clear it.
            COMMObj.RtsEnable = True
            COMMObj.Open()
            Ins2Log("rtsenabled on COM" & ComPort, False)
            ProtPI_OpenPortWithRTSEnable = True
        Catch ex As Exception
            ' Any failure in configuring or opening the port lands here.
            ERROUT = ex.Message
            Ins2Log("rtsenabled FAILURE on COM" & ComPort & " " & ex.Message, False)
            ProtPI_OpenPortWithRTSEnable = False
        End Try

    End Function
End Module
