' Programs a PIC microcontroller over a serial bootloader link from an Intel HEX file. PresetPic
' sets the temporary dump paths and communication settings. MakeSingleDump validates the HEX file
' and splits it into per-region text dumps of 16-byte rows, which CorrectFRW merges. ConnectPIC
' opens the port, checks the bootloader version and loads the device's address ranges and block
' sizes. ErasePIC and Write2PIC then erase and program the device, and ACTPrg runs this whole
' sequence in that order. All steps share state through the global PicBootS record, and
' cancellation goes through the glAbort flag.
Option Explicit On

Imports System.IO

Module ModComm

    ''' <summary>
    ''' Raised by EraseRangeDevMemPIC, once with the Start id before the first block and then with
    ''' the Run id after each block, carrying the progress count and its maximum.
    ''' </summary>
    Public Event NotifyModComm(ByVal MsgId As enuMsgId, _
                               ByVal Value As Integer, _
                               ByVal MaxValue As Integer)

    ''' <summary>
    ''' Minimum bootloader version bytes: ConnectPIC rejects the device if the high byte is below
    ''' glcDevH or, failing that, the low byte is below glcDevL.
    ''' </summary>
    Private Const glcDevH As Short = 250
    Private Const glcDevL As Short = 4

    Public RECS() As REC

    Public Structure REC
        Dim Add As Integer
        Dim DATA() As Byte
    End Structure

    ''' <summary>
    ''' Erases the program range and/or the range between UserIDAddrL and UserIDAddrH, which is the
    ''' range the EEProm flag selects here. It returns False with ERROUT prefixed "ErasePIC error: "
    ''' when either erase does not return exactly 1.
    ''' </summary>
    Public Function ErasePIC(ByRef FLASH As Boolean, _
                             ByRef EEProm As Boolean, _
                             ByRef ERROUT As String) As Boolean

        On Error GoTo errErasePic

        ' Every routine in this module resets the current directory to the application folder
        ' before doing any work.
        ChDir(My.Application.Info.DirectoryPath)

        If FLASH Then
            Ins2Log("Flash memory deletion", True)

            ' PicBootS addresses are the per-device values that ConnectPIC loads, so ConnectPIC
            ' must run first.
            Select Case EraseRangeDevMemPIC(PicBootS.ProgMemAddrL, _
                                            PicBootS.ProgMemAddrH)

                ' EraseRangeDevMemPIC returns -100 when glAbort was set during the loop, and a
                ' negative SendGetPacket code for a link failure.
                Case -100
                    Err.Raise(10001, , "Operation cancelled by user")

                Case 1

                    'O.K.

                Case Else

                    Err.Raise(10001, , "Write operation failure")

            End Select

        End If

        If EEProm Then

            Ins2Log("eeprom memory deletion", True)
            Select Case EraseRangeDevMemPIC(PicBootS.UserIDAddrL, _
                                            PicBootS.UserIDAddrH)

                Case -100
                    Err.Raise(10001, , "Operation cancelled by user")

                Case 1

                    'O.K.

                Case Else

                    Err.Raise(10001, , "Write operation failure")

            End Select

        End If

        ' Explicit return so the error label below is reached only through On Error.
        Return True

errErasePic:

        ERROUT = "ErasePIC error: " & Err.Description

        Return False


    End Function

    ''' <summary>
    ''' Erases [AddrL, AddrH] one erase block at a time, with one command packet per block,
    ''' reporting progress through NotifyModComm. Returns 1 on success, -100 if glAbort is set, or
    ''' the first negative SendGetPacket result. If AddrH is below AddrL, no packet is sent and the
    ''' result is 1.
    ''' </summary>
    Public Function EraseRangeDevMemPIC(ByRef AddrL As Integer, _
                                        ByRef AddrH As Integer) As Short

        Dim c(10) As Byte
        Dim i_Addr As Integer
        Dim Ris As Short
        Dim TmpVar As Object

        i_Addr = AddrL

        ' Clears any earlier cancel request, so only an abort raised during this erase stops it.
        glAbort = False

        ChDir(My.Application.Info.DirectoryPath)

        pbr1_Value = 0

        ' Progress is measured in address units. For example, AddrL=&H200 and AddrH=&H3FF give a
        ' maximum of 512.
        pbr1_Maximum = AddrH + 1 - AddrL

        RaiseEvent NotifyModComm(enuMsgId.MsgEraseRangeDevMemPICStart, _
                                 pbr1_Value, _
                                 pbr1_Maximum)

        ' The start address of each block advances by DeviceErsBlock, so the last block may reach
        ' past AddrH. With a block size of 64, the range above takes 8 packets, at &H200, &H240
        ' and so on up to &H3C0.
        Do While i_Addr < AddrH + 1

            If glAbort Then Return -100

            c(0) = 3                           'BYTE  0   Erase command
            c(1) = 1                           'BYTE  1   # bytes available for data
            ' The address is sent as three bytes, low byte first. For example, &H012345 becomes
            ' 45, 23, 01.
            c(2) = i_Addr And &HFF             'BYTE  2
            c(3) = (i_Addr And &HFF00) \ &H100 'BYTE  3   Address in bytes
            c(4) = (i_Addr And &HFF0000) \ &H10000

            Ris = SendGetPacket(PicBootS.PortHandle, c(0), 5, &HFF, 5)
            ' A negative reply ends the erase at once and passes the code to the caller. Any other
            ' result counts as success.
            If Ris < 0 Then Return Ris

            i_Addr = i_Addr + PicBootS.DeviceErsBlock

            ' Progress is clamped to the maximum, because the last block step can overshoot AddrH.
            TmpVar = i_Addr - AddrL
            If TmpVar > pbr1_Maximum Then
                pbr1_Value = pbr1_Maximum
            Else
                pbr1_Value = TmpVar
            End If

            RaiseEvent NotifyModComm(enuMsgId.MsgEraseRangeDevMemPICRun, _
                                     pbr1_Value, _
                                     pbr1_Maximum)

        Loop

        Return 1

    End Function

    ''' <summary>
    ''' Prepares PicBootS for a session: it removes stale dump files and points the dump paths at
    ''' the common application-data locations, then reads timeout, retry, mode and serial settings
    ''' from the configuration. Returns False with a prefixed ERROUT if any step raises an error.
    ''' </summary>
    Public Function PresetPic(ByRef COMMPORT As Integer, _
                              ByRef ERROUT As String) As Boolean

        Dim Stringa As String
        Dim BAUD As Integer

        On Error GoTo errPresetPic
        '------mantis 1699
        If File.Exists(glPathCOMMON_APPDATA_progmem) Then File.Delete(glPathCOMMON_APPDATA_progmem)
        ' A file that is still present after deletion (for example, one locked by another process)
        ' aborts the preset, rather than leaving old data to be mixed into the new dump.
        If File.Exists(glPathCOMMON_APPDATA_progmem) Then Err.Raise(10001, , String.Concat("Impossibile eliminare file temporaneo ", glPathCOMMON_APPDATA_progmem))
        PicBootS.ProgMemFile = glPathCOMMON_APPDATA_progmem

        If File.Exists(glPathCOMMON_APPDATA_eedata) Then File.Delete(glPathCOMMON_APPDATA_eedata)
        If File.Exists(glPathCOMMON_APPDATA_eedata) Then Err.Raise(10001, , String.Concat("Impossibile eliminare file temporaneo ", glPathCOMMON_APPDATA_eedata))
        PicBootS.EEDataFile = glPathCOMMON_APPDATA_eedata

        If File.Exists(glPathCOMMON_APPDATA_userid) Then File.Delete(glPathCOMMON_APPDATA_userid)
        If File.Exists(glPathCOMMON_APPDATA_userid) Then Err.Raise(10001, , String.Concat("Impossibile eliminare file temporaneo ", glPathCOMMON_APPDATA_userid))
        PicBootS.UserIDFile = glPathCOMMON_APPDATA_userid

        If File.Exists(glPathCOMMON_APPDATA_config) Then File.Delete(glPathCOMMON_APPDATA_config)
        If File.Exists(glPathCOMMON_APPDATA_config) Then Err.Raise(10001, , String.Concat("Impossibile eliminare file temporaneo ", glPathCOMMON_APPDATA_config))
        PicBootS.ConfigFile = glPathCOMMON_APPDATA_config
        '------fine mantis 1699

        PicBootS.ErrorLogFile = GetSetting_Renamed("PIC18FBOOT", "errorlog")

        ' Val of a missing setting yields 0, so absent numeric keys leave these fields at zero
        ' instead of raising an error.
        PicBootS.CommTimeOut = Val(GetSetting_Renamed("PIC18FBOOT", "CommTimeOut"))
        PicBootS.DebugLevel = Val(GetSetting_Renamed("PIC18FBOOT", "debuglevel"))

        PicBootS.DeviceMode = Val(GetSetting_Renamed("PIC18FBOOT", "devicemode"))

        ' DeviceMode 1 is the only mode that ConnectPIC runs to completion. Mode 0 ends there with
        ' an error.
        If PicBootS.DeviceMode = 1 Then
            Ins2Log("presetPIC DeviceMode (from PIC18FBOOT/devicemode)=" & CStr(PicBootS.DeviceMode), True)
        Else
            Ins2Log("presetPIC DeviceMode Unexpected value(from PIC18FBOOT/devicemode)=" & CStr(PicBootS.DeviceMode), True)
        End If

        PicBootS.MaxRetry = Val(GetSetting_Renamed("PIC18FBOOT", "maxretry"))
        PicBootS.EditorFile = GetSetting_Renamed("PIC18FBOOT", "editor")

        Ins2Log("presetPIC deviceName=" & glcDeviceName, True)
        PicBootS.DeviceName = glcDeviceName

        Ins2Log("presetPIC deviceCode=" & glcDeviceCode, False)
        PicBootS.DeviceCode = glcDeviceCode
        Ins2Log("presetPIC deviceCode=" & PicBootS.DeviceCode, True)

        ' Placeholder ranges. ConnectPIC overwrites all eight address fields from the device's own
        ' settings section. The UserID value is 1024*2048 = 2097152.
        PicBootS.ProgMemAddrH = 512
        PicBootS.ProgMemAddrL = 512
        PicBootS.EEDataAddrH = 0
        PicBootS.EEDataAddrL = 0
        PicBootS.ConfigAddrH = &H300000
        PicBootS.ConfigAddrL = &H300000
        PicBootS.UserIDAddrH = 1024 * 2048
        PicBootS.UserIDAddrL = 1024 * 2048

        ' A port number of 0 means the port comes from the GENERALE/COMPORT setting. Any other
        ' number is used directly, so 3 gives "COM3". The BAUD variable briefly holds the port
        ' number here.
        If COMMPORT = 0 Then

            Stringa = "GENERALE"

            BAUD = Val(GetSetting_Renamed(Stringa, "COMPORT"))

            PicBootS.COMMPORT = "COM" & CStr(BAUD)

        Else

            PicBootS.COMMPORT = "COM" & CStr(COMMPORT)

        End If
        Ins2Log("presetPIC COMMPORT=" & PicBootS.COMMPORT, True)

        Stringa = "GENERALE"
        BAUD = Val(GetSetting_Renamed(Stringa, "BAUD"))
        PicBootS.BitRate = BAUD
        Ins2Log("presetPIC BitRate (from GENERALE/BAUD)=" & CStr(PicBootS.BitRate), True)

        Return True

errPresetPic:

        PresetPic = False
        ERROUT = "PresetPIC error: " & Err.Description

        Exit Function

    End Function

    ''' <summary>
    ''' Runs one complete programming cycle on COM1: preset, dump the HEX file, connect, erase flash
    ''' and the user ID range, write, and disconnect. Each step's ERROUT is raised as the error
    ''' text, so the caller receives the message of the first step that failed. The port is also
    ''' closed on failure.
    ''' </summary>
    Public Function ACTPrg(ByRef FileIn As String, _
                           ByRef ERROUT As String) As Boolean

        Dim Value As Integer

        On Error GoTo errACTPrg

        ' Assigning a Boolean to Integer gives -1 for True and 0 for False, so a comparison with 0
        ' detects a failed step.
        Value = PresetPic(1, ERROUT)
        If Value = 0 Then Err.Raise(10001, , ERROUT)

        Value = MakeSingleDump(FileIn, ERROUT)
        If Value = 0 Then Err.Raise(10001, , ERROUT)

        Value = ConnectPIC(1, ERROUT)
        If Value = 0 Then Err.Raise(10001, , ERROUT)

        Value = ErasePIC(True, True, ERROUT)
        If Value = 0 Then Err.Raise(10001, , ERROUT)

        Value = Write2PIC(ERROUT)
        If Value = 0 Then Err.Raise(10001, , ERROUT)

        Value = DisconnectPic()
        If Value = 0 Then Err.Raise(10001, , ERROUT)

        Return True

errACTPrg:

        ACTPrg = False
        ERROUT = Err.Description

        ' The port is closed again on the failure path, so a later ConnectPIC opens it afresh.
        Value = DisconnectPic()

        Exit Function

    End Function

    ''' <summary>
    ''' Opens the serial port if no handle is held, checks the bootloader version, and loads the
    ''' device's memory ranges and block sizes from the settings section named after
    ''' PicBootS.DeviceName. Fails with a prefixed ERROUT when the port cannot be opened, the
    ''' version is too low, or a setting cannot be converted.
    ''' </summary>
    Public Function ConnectPIC(ByRef COMMPORT As Integer, _
                               ByRef ERROUT As String) As Boolean

        Dim devH As Byte
        Dim devL As Byte
        Dim Ris1 As Integer
        Dim c(10) As Byte

        On Error GoTo errConnectPIC

        ChDir(My.Application.Info.DirectoryPath)

        If COMMPORT > 0 Then PicBootS.COMMPORT = "COM" & CStr(COMMPORT)

        ' A positive handle is reused, so calling this again while connected does not reopen the
        ' port. DisconnectPic resets the handle to -1.
        If PicBootS.PortHandle <= 0 Then PicBootS.PortHandle = OpenPIC(PicBootS.COMMPORT, PicBootS.BitRate, PicBootS.CommTimeOut)

        If PicBootS.PortHandle < 0 Then Err.Raise(10001, , Replace("Device not found on port %1", "%1", PicBootS.COMMPORT))

        Ins2Log("reading VersionPIC", True)
        Ris1 = ReadVersionPIC(devH, devL)
        If Ris1 = 0 Then
            Err.Raise(10001, , Replace("Device connected on port %1 unknown", "%1", PicBootS.COMMPORT))
        Else
            Ins2Log("read VersionPIC devH=" & CStr(devH) & " devL=" & CStr(devL), True)
            ' Because of the ElseIf, the low byte is checked only when the high byte passes. Both
            ' must be at least their minimum: devH=251 with devL=2 is rejected.
            If devH < glcDevH Then
                Err.Raise(10001, , Replace("Device connected on port %1 version unknown", "%1", PicBootS.COMMPORT))
            ElseIf devL < glcDevL Then
                Err.Raise(10001, , Replace("Device connected on port %1 version unknown", "%1", PicBootS.COMMPORT))
            End If
        End If

        ' In mode 0 the connected device's ID is read and matched against the expected name, but
        ' this branch always ends in an error. Only other modes reach the range loading below.
        If PicBootS.DeviceMode = 0 Then

            Ins2Log("reading DeviceIDPIC", True)
            PicBootS.DeviceCode = ReadDeviceIDPIC()
            Ins2Log("read DeviceIDPIC code=" & PicBootS.DeviceCode, True)

            PicBootS.DeviceName = GetSetting_Renamed("DEVICELIST", PicBootS.DeviceCode)
            Ins2Log("read from DEVICELIST DeviceName=" & PicBootS.DeviceName, True)

            If UCase(PicBootS.DeviceName) <> UCase(glcDeviceName) Then
                Err.Raise(10001, , Replace("Device connected on port %1 not supported or unexpected", "%1", PicBootS.COMMPORT))
            End If
            Err.Raise(10001, , "Unsupported flow for DeviceMode=0; reconfigure .INI/.XML for DeviceMode,Code,Name")

        End If

        ' Each setting holds hex digits without a prefix. Adding "&H" lets the implicit
        ' string-to-Integer conversion parse them, so "7FFF" becomes 32767.
        PicBootS.ProgMemAddrL = "&H" & GetSetting_Renamed(PicBootS.DeviceName, "pmrangelow")
        PicBootS.ProgMemAddrH = "&H" & GetSetting_Renamed(PicBootS.DeviceName, "pmrangehigh")
        PicBootS.EEDataAddrL = "&H" & GetSetting_Renamed(PicBootS.DeviceName, "eerangelow")
        PicBootS.EEDataAddrH = "&H" & GetSetting_Renamed(PicBootS.DeviceName, "eerangehigh")
        PicBootS.UserIDAddrL = "&H" & GetSetting_Renamed(PicBootS.DeviceName, "usrrangelow")
        PicBootS.UserIDAddrH = "&H" & GetSetting_Renamed(PicBootS.DeviceName, "usrrangehigh")
        PicBootS.ConfigAddrL = "&H" & GetSetting_Renamed(PicBootS.DeviceName, "cfgrangelow")
        PicBootS.ConfigAddrH = "&H" & GetSetting_Renamed(PicBootS.DeviceName, "cfgrangehigh")

        ' CInt of an empty or non-numeric setting raises an exception, which sends control to the
        ' error handler.
        PicBootS.DevBytesPerAddr = CInt(GetSetting_Renamed(PicBootS.DeviceName, "bytesperaddr"))
        PicBootS.MaxPacketSize = CInt(GetSetting_Renamed(PicBootS.DeviceName, "maxpacketsize"))
        PicBootS.DeviceErsBlock = CInt(GetSetting_Renamed(PicBootS.DeviceName, "eraseblock"))
        PicBootS.DeviceRdBlock = CInt(GetSetting_Renamed(PicBootS.DeviceName, "readblock"))
        PicBootS.DeviceWrtBlock = CInt(GetSetting_Renamed(PicBootS.DeviceName, "writeblock"))
        PicBootS.DeviceType = CInt(GetSetting_Renamed(PicBootS.DeviceName, "devicetype"))

        Return True

errConnectPIC:

        ConnectPIC = False

        ERROUT = "ConnectPIC error: " & Err.Description

        Exit Function

    End Function

    ''' <summary>
    ''' Closes the port if a handle is open and marks it closed with -1. Errors are ignored and the
    ''' result is always True.
    ''' </summary>
    Public Function DisconnectPic() As Boolean

        On Error Resume Next

        ChDir(My.Application.Info.DirectoryPath)

        If PicBootS.PortHandle > 0 Then

            Call ClosePIC(PicBootS.PortHandle)
            PicBootS.PortHandle = -1

        End If

        Return True

    End Function

    ''' <summary>
    ''' Converts the HEX file into up to four dump files (program, EEPROM, user ID, config). Each
    ''' dump line is a six-digit hex address followed by 16 space-separated hex bytes, with gaps
    ''' filled by FF. Region files that receive no data are deleted. The rest are passed through
    ''' CorrectFRW, so that each address appears once.
    ''' </summary>
    Public Function MakeSingleDump(ByRef InHEXFile As String, _
                                   ByRef ERROUT As String) As Boolean

        Dim bProgMem As Boolean
        Dim bEEProm As Boolean
        Dim bUserID As Boolean
        Dim bConfig As Boolean
        Dim ExtAddr As Integer

        On Error GoTo ErrInsSingleDump

        ChDir(My.Application.Info.DirectoryPath)

        Dim Addr As Integer
        Dim BytesPerRow As Byte
        Dim DATA2write(256) As Byte
        Dim i As Integer
        Dim l As Byte
        Dim Ris As Integer
        Dim n As Byte
        Dim datastring As Object
        Dim STR As String
        Dim ADR As Integer
        Dim TYP As Byte

        Dim NFProg As Integer
        Dim NFEeProm As Integer
        Dim NFConfig As Integer
        Dim NFFor As Integer
        Dim NFUserID As Integer

        Dim tmpDATA As String

        Dim INHR As Integer

        ' The file is validated in full before anything is written, so a bad checksum never leaves
        ' partial dumps behind.
        Ris = ValidateHEXFilePIC(InHEXFile, ERROUT)
        If Ris = 0 Then Err.Raise(10001, , ERROUT)

        If File.Exists(PicBootS.ProgMemFile) Then File.Delete(PicBootS.ProgMemFile)
        If File.Exists(PicBootS.EEDataFile) Then File.Delete(PicBootS.EEDataFile)
        If File.Exists(PicBootS.UserIDFile) Then File.Delete(PicBootS.UserIDFile)
        If File.Exists(PicBootS.ConfigFile) Then File.Delete(PicBootS.ConfigFile)

        INHR = FreeFile()
        FileOpen(INHR, InHEXFile, OpenMode.Input)

        NFFor = FreeFile()
        FileOpen(NFFor, PicBootS.ProgMemFile, OpenMode.Output)

        NFEeProm = FreeFile()
        FileOpen(NFEeProm, PicBootS.EEDataFile, OpenMode.Output)

        NFUserID = FreeFile()
        FileOpen(NFUserID, PicBootS.UserIDFile, OpenMode.Output)

        NFConfig = FreeFile()
        FileOpen(NFConfig, PicBootS.ConfigFile, OpenMode.Output)

        Do While Not EOF(INHR)

            datastring = LineInput(INHR)

            ' The row buffer is refilled with FF for every record, so bytes a record does not
            ' cover read as erased.
            For i = 0 To 255
                DATA2write(i) = &HFF
            Next i

            n = 0

            If Mid(datastring, 1, 1) = ":" Then
                ' Intel HEX layout: characters 2-3 give the byte count, 4-7 the 16-bit address,
                ' 8-9 the record type, and data starts at character 10.
                BytesPerRow = Val("&H" & Mid(datastring, 2, 2))
                ' Prefixing "1" and masking to 16 bits keeps the address non-negative. "&H1FFF0"
                ' is 131056, and masking gives &HFFF0 (65520), where "&HFFF0" alone could be read
                ' as negative.
                Addr = (Val("&H1" & Mid(datastring, 4, 4)) And &HFFFF&)
                n = Val("&H" & Mid(datastring, 8, 2))
                tmpDATA = Mid(datastring, 10, BytesPerRow * 2)

                Select Case n
                    Case 0
                        Dim infc, TT As Integer
                        ' TT is the offset of the first byte inside its 16-byte row. For example,
                        ' Addr=&H1234 gives TT=4, so data is placed from DATA2write(4).
                        TT = Addr Mod 16
                        For i = 0 To BytesPerRow - 1
                            DATA2write(i + TT) = Val("&H" & Mid(tmpDATA, i * 2 + 1, 2))
                        Next i

                        ' The upper address word from the last type 4 record chooses the target
                        ' file: 0-31 program memory, 32 user ID, 48 config, 240 EEPROM. Other
                        ' values drop the record.
                        Select Case ExtAddr
                            Case 0 To 31
                                infc = ExtAddr * &H10000 + (Addr And &HFFF0)
                                l = 0
                                ' One dump line is written per 16-byte row touched. Addr=&H1234
                                ' with 16 bytes (TT=4) runs while l<20, giving rows at 001230 and
                                ' 001240.
                                Do While l < BytesPerRow + TT
                                    STR = Dec2Hex(infc, 6) & " "
                                    For i = l To l + 15
                                        STR = STR & Dec2Hex(DATA2write(i), 2) & " "
                                        infc = infc + 1
                                    Next i
                                    l = l + 16
                                    PrintLine(NFFor, STR)
                                    bProgMem = True
                                Loop
                            Case 32
                                infc = ExtAddr * &H10000 + CShort(Addr And &HFFF0)
                                l = 0
                                Do While l < BytesPerRow + TT
                                    STR = Dec2Hex(infc, 6) & " "
                                    For i = l To l + 15
                                        STR = STR & Dec2Hex(DATA2write(i), 2) & " "
                                        infc = infc + 1
                                    Next i
                                    l = l + 16
                                    PrintLine(NFUserID, STR)
                                    bUserID = True
                                Loop
                            Case 48
                                infc = ExtAddr * &H10000 + CShort(Addr And &HFFF0)
                                l = 0
                                Do While l < BytesPerRow + TT
                                    STR = Dec2Hex(infc, 6) & " "
                                    For i = l To l + 15
                                        STR = STR & Dec2Hex(DATA2write(i), 2) & " "
                                        infc = infc + 1
                                    Next i
                                    l = l + 16
                                    PrintLine(NFConfig, STR)
                                    bConfig = True
                                Loop
                            Case 240
                                ' EEPROM rows keep only the low 16-bit address. The upper word is
                                ' not added here.
                                infc = Addr And &HFFF0
                                l = 0
                                Do While l < BytesPerRow + TT
                                    STR = Dec2Hex(infc, 6) & " "
                                    For i = l To l + 15
                                        STR = STR & Dec2Hex(DATA2write(i), 2) & " "
                                        infc = infc + 1
                                    Next i
                                    l = l + 16
                                    PrintLine(NFEeProm, STR)
                                    bEEProm = True
                                Loop
                        End Select

                    Case 1

                        ' The type 1 end-of-file record stops reading, so anything after it is
                        ' ignored.
                        Exit Do

                    Case 4

                        ' The extended linear address is the upper 16 bits for all following data
                        ' records. It is masked the same way as the record address.
                        ExtAddr = Val("&H1" & Mid(datastring, 10, 4)) And &HFFFF&

                End Select

            End If

        Loop

        FileClose(INHR)
        FileClose(NFFor)
        FileClose(NFEeProm)
        FileClose(NFUserID)
        FileClose(NFConfig)

        ' Deleting unused region files matters because Write2PIC programs a region only when its
        ' file exists.
        If Not bProgMem Then
            File.Delete(PicBootS.ProgMemFile)
        Else
            ' Rows from overlapping records are merged so that each address is sent to the device
            ' only once.
            Ris = CorrectFRW(PicBootS.ProgMemFile, ERROUT)
            If Ris = 0 Then Err.Raise(10001, , ERROUT)
        End If

        If Not bEEProm Then
            File.Delete(PicBootS.EEDataFile)
        Else
            Ris = CorrectFRW(PicBootS.EEDataFile, ERROUT)
            If Ris = 0 Then Err.Raise(10001, , ERROUT)
        End If

        If Not bUserID Then
            File.Delete(PicBootS.UserIDFile)
        Else
            Ris = CorrectFRW(PicBootS.UserIDFile, ERROUT)
            If Ris = 0 Then Err.Raise(10001, , ERROUT)
        End If

        If Not bConfig Then
            File.Delete(PicBootS.ConfigFile)
        Else
            Ris = CorrectFRW(PicBootS.ConfigFile, ERROUT)
            If Ris = 0 Then Err.Raise(10001, , ERROUT)
        End If

        Return True

ErrInsSingleDump:

        MakeSingleDump = False
        ERROUT = "MakeSingleDump error: " & Err.Description

        ' Handles are closed on the error path as well, so the dump files are not left locked for
        ' the next attempt.
        FileClose(INHR)
        FileClose(NFFor)
        FileClose(NFEeProm)
        FileClose(NFUserID)
        FileClose(NFConfig)

        Exit Function

    End Function

    ''' <summary>
    ''' Removes the four temporary dump files. Errors are ignored, so a locked file is left in place
    ''' silently.
    ''' </summary>
    Public Sub ResetData()

        On Error Resume Next

        'MANTIS 1699 tolto delete file temporanei nella gestione risorse fissa in appdata
        'Abgiunto delete file presetPic, sono riporto dalla cDinstallPIP perche' mancante
        If File.Exists(glPathCOMMON_APPDATA_progmem) Then File.Delete(glPathCOMMON_APPDATA_progmem)
        If File.Exists(glPathCOMMON_APPDATA_eedata) Then File.Delete(glPathCOMMON_APPDATA_eedata)
        If File.Exists(glPathCOMMON_APPDATA_userid) Then File.Delete(glPathCOMMON_APPDATA_userid)
        If File.Exists(glPathCOMMON_APPDATA_config) Then File.Delete(glPathCOMMON_APPDATA_config)

    End Sub

    ''' <summary>
    ''' Checks that every non-blank line is an Intel HEX record with a valid checksum, and that a
    ''' type 1 record appears before the end of the file. An empty file, any other leading
    ''' character, a bad checksum or a missing end record returns False with ERROUT set.
    ''' </summary>
    Public Function ValidateHEXFilePIC(ByRef InHEXFile As String, _
                                       ByRef ERROUT As String) As Boolean

        Dim NFHex As Integer

        Dim recordType As Short
        Dim datastring As String
        Dim linecount As Integer
        Dim addr As Integer

        Dim checksum, j, datacount As Short

        On Error GoTo errValidate

        NFHex = FreeFile()
        FileOpen(NFHex, InHEXFile, OpenMode.Input)

        ChDir(My.Application.Info.DirectoryPath)

        If EOF(NFHex) Then Err.Raise(10001, , "Invalid selected file")

        Do While Not EOF(NFHex)

            datastring = LineInput(NFHex)

            recordType = 0

            ' An empty line is given code 32, so it falls into the ignored whitespace case.
            If Mid(datastring, 1, 1) = "" Then
                j = 32
            Else
                j = Asc(Mid(datastring, 1, 1))
            End If

            Select Case j

                Case 58 ':

                    recordType = Val("&H" & Mid(datastring, 8, 2))

                    datacount = Val("&H" & Mid(datastring, 2, 2))
                    addr = (Val("&H1" & Mid(datastring, 4, 4)) And &HFFFF&)

                    checksum = 0
                    ' The checksum covers the count, the two address bytes, the type, the data
                    ' bytes and the checksum byte itself, which is datacount+5 bytes. The low byte
                    ' of the sum must be 0. For ":00000001FF", 00+00+00+01+FF = &H100, so it
                    ' passes.
                    For linecount = 0 To datacount + 4
                        checksum = checksum + Val("&H" & Mid(datastring, 2 * linecount + 2, 2))
                    Next

                    If (checksum And &HFF) <> 0 Then
                        Err.Raise(10001, , "Invalid selected file")
                    End If

                Case 32, 9, 13, 10
                    'Ignora
                Case Else
                    Err.Raise(10001, , "Invalid selected file")
            End Select

            If recordType = 1 Then Exit Do

            ' Reaching end of file without a type 1 record counts as invalid.
            If EOF(NFHex) Then Err.Raise(10001, , "Invalid selected file")

        Loop

        ValidateHEXFilePIC = True

        FileClose(NFHex)

        Exit Function

errValidate:

        ValidateHEXFilePIC = False
        ERROUT = "ValidateHEXFilePIC error: " & Err.Description

        FileClose(NFHex)

    End Function

    ''' <summary>
    ''' Reads two bytes from a fixed boot address with ReadPIC and returns the combined value as a
    ''' decimal string, or "0" if the read fails. ConnectPIC uses the result as a DEVICELIST key.
    ''' </summary>
    Public Function ReadDeviceIDPIC() As String

        Dim RisS As String

        Dim c(10) As Byte

        Dim Ris As Short
        Dim Risp As PIC

        ChDir(My.Application.Info.DirectoryPath)

        c(0) = 0
        c(1) = 0

        Risp.BootAddr = 4194302
        Risp.BootCmd = 1
        Risp.BootDatLen = 2
        Risp.MaxRetrys = PicBootS.MaxRetry
        Risp.BytesPerBlock = 1     'qui solo bitsperblock viene considerato
        Risp.BytesPerAddr = 1

        Ris = ReadPIC(PicBootS.PortHandle, Risp, c(0))

        If Ris <= 0 Then

            RisS = "0"

        Else

            ' The two bytes form a value with the low byte first, and the low five bits are
            ' dropped by dividing by &H20. For example, c(1)=&H12 and c(0)=&H45 give &H1245 =
            ' 4677, and 4677 \ 32 = 146.
            RisS = CStr((c(1) * &H100 + c(0)) \ &H20)

        End If

        Return RisS

    End Function

    ''' <summary>
    ''' Sends a two-byte request and returns the reply's version bytes: c(3) as DevH and c(2) as
    ''' DevL. Returns False, leaving both bytes unchanged, when SendGetPacket returns zero or less.
    ''' </summary>
    Public Function ReadVersionPIC(ByRef DevH As Byte, ByRef DevL As Byte) As Boolean

        Dim Ris As Short
        Dim c(10) As Byte

        ChDir(My.Application.Info.DirectoryPath)

        c(0) = 0
        c(1) = 2

        Ris = SendGetPacket(PicBootS.PortHandle, c(0), 2, 10, 3)

        If Ris <= 0 Then

            ReadVersionPIC = False

        Else

            DevH = c(3)   'deve essere = a glcDevh
            DevL = c(2)   'deve essere = a glcDevl

            Return True

        End If

    End Function

    ''' <summary>
    ''' Programs each region whose dump file exists, with verification after every row. Program
    ''' memory uses command 2 and the device's write block and bytes per address. EEPROM uses
    ''' command 5 with one byte per block and per address. User ID uses command 2 with the write
    ''' block and one byte per address. The config dump is not written here.
    ''' </summary>
    Public Function Write2PIC(ByRef ERROUT As String) As Boolean

        Dim Ris As Integer

        On Error GoTo errWrite2PIC

        ChDir(My.Application.Info.DirectoryPath)

        If File.Exists(PicBootS.ProgMemFile) Then

            Ins2Log("Download flash", True)
            Ris = WriteRangeDevMemPIC(PicBootS.DeviceWrtBlock, _
                                      PicBootS.DevBytesPerAddr, _
                                      2, _
                                      PicBootS.ProgMemFile, _
                                      ERROUT)
            If Ris = 0 Then Err.Raise(10001, , ERROUT)

        End If

        If File.Exists(PicBootS.EEDataFile) Then

            Ins2Log("Download eeprom", True)
            Ris = WriteRangeDevMemPIC(1, _
                                      1, _
                                      5, _
                                      PicBootS.EEDataFile, _
                                      ERROUT)
            If Ris = 0 Then Err.Raise(10001, , ERROUT)

        End If

        If File.Exists(PicBootS.UserIDFile) Then

            Ins2Log("Download Userid", True)
            Ris = WriteRangeDevMemPIC(PicBootS.DeviceWrtBlock, _
                                      1, _
                                      2, _
                                      PicBootS.UserIDFile, _
                                      ERROUT)
            If Ris = 0 Then Err.Raise(10001, , ERROUT)

        End If

        Return True

errWrite2PIC:

        Write2PIC = False
        ERROUT = "Write2PIC error: " & Err.Description

    End Function

    ''' <summary>
    ''' Sends one dump file to the device, one 16-byte row at a time. Each row is written with
    ''' command BCom and read back for verification with BCom-1. Any write or verify failure, or
    ''' setting glAbort, ends the loop with False and a prefixed ERROUT.
    ''' </summary>
    Public Function WriteRangeDevMemPIC(ByRef BlockSize As Byte, _
                                        ByRef BytsPerAddr As Byte, _
                                        ByRef BCom As Byte, _
                                        ByRef InFile As String, _
                                        ByRef ERROUT As String) As Boolean

        Dim NFFile As Integer
        Dim Rigac As String
        Dim rigan As Integer
        Dim Ris As Short
        Dim Stato As Short
        Dim Risp As PIC
        Dim b(50) As Byte
        Dim n As Integer

        On Error GoTo errWriteRangeDevMemPIC

        NFFile = FreeFile()
        FileOpen(NFFile, InFile, OpenMode.Input)

        glAbort = False
        Stato = 1

        ChDir(My.Application.Info.DirectoryPath)

        Do While Not EOF(NFFile)

            rigan = rigan + 1
            Ins2Log(Replace("Writing memory row %1", _
                            "%1", _
                            rigan), True)

            Rigac = LineInput(NFFile)

            ' The cancel flag is checked before every row, so an abort takes effect between rows
            ' and never during a packet.
            If glAbort Then
                Stato = -100
                Err.Raise(10001, , "Operation cancelled by user")
            End If

            ' The dump address is a byte address, converted to a device address by dividing by
            ' BytsPerAddr. For example, "000200" gives &H200 = 512, which becomes 256 at 2 bytes
            ' per address. The "1" prefix and 24-bit mask keep the value non-negative.
            Risp.BootAddr = (CInt(Val("&H1" & Mid(Rigac, 1, 6))) And &HFFFFFF) \ BytsPerAddr
            Risp.BootCmd = BCom
            Risp.BytesPerAddr = BytsPerAddr
            Risp.BytesPerBlock = BlockSize
            Risp.MaxRetrys = PicBootS.MaxRetry
            Risp.BootDatLen = 16

            ' Byte n of a row starts at character n*3+8, after the six address digits and a space.
            For n = 0 To 15
                b(n) = Val("&H" & Mid(Rigac, n * 3 + 8, 2))
            Next

            Ins2Log("<- TX " & Rigac, False)

            Ris = WritePIC(PicBootS.PortHandle, Risp, b(0))

            If Ris < 0 Then
                Err.Raise(10001, , "Error during programming")
            End If

            ' Verification uses the command one below the write command: 1 for program and user
            ' ID, 4 for EEPROM.
            Risp.BootCmd = BCom - 1

            Ris = VerifyPIC(PicBootS.PortHandle, Risp, b(0))

            If Ris < 0 Then

                ' -12 is logged as a row that failed to validate. Every negative result raises the
                ' same verification error.
                If Ris = -12 Then

                    Ins2Log("-> RX riga NON validata", True)
                    Err.Raise(10001, , "Error during programming verification")
                    Stato = -101

                Else

                    Ins2Log("-> RX ERRORE", True)
                    Err.Raise(10001, , "Error during programming verification")

                    Exit Function

                End If

            Else

                Ins2Log("-> RX riga validata", False)
                Stato = 1

            End If

        Loop

        WriteRangeDevMemPIC = True

        FileClose(NFFile)

        Exit Function

errWriteRangeDevMemPIC:

        WriteRangeDevMemPIC = False

        FileClose(NFFile)

        ERROUT = "WriteRangeDevMemPIC error: " & Err.Description

    End Function

    ''' <summary>
    ''' Rewrites a dump file so each six-character address appears once. When a later line repeats
    ''' an address, its bytes other than FF overwrite the stored ones. For example, "01 02 FF"
    ''' followed by "FF FF 03" at the same address becomes "01 02 03". Output follows the
    ''' enumeration order of ROWS.
    ''' </summary>
    Public Function CorrectFRW(ByRef FileIn As String, _
                               ByRef ERROUT As String) As Boolean

        Dim i As Integer
        Dim RigaLetta As String

        Dim rigan As Integer
        Dim RigaGiaLetta As String

        Dim ColonnaNew() As String
        Dim ColonnaOld() As String
        Dim Sum, Indice As Integer

        Dim rowP As ROW
        Dim ROWS As New ROWS

        On Error GoTo errCorrectFRW

        'file automat sono caricati con Programmi nuovi 
        '-> informazioni di riga presenti hanno priorita' a quelle gia' memorizzate

        rigan = FreeFile()
        FileOpen(rigan, FileIn, OpenMode.Input)

        Do While Not EOF(rigan)             'legge il file in input

            RigaLetta = ""                 'riga letta

            RigaLetta = LineInput(rigan)  'riga nuova
            i = Val("&H" & Mid(RigaLetta, 1, 6))  'trasforma indirizzo in valore esadec e pasa in i
            Dim chiave As String = Mid(RigaLetta, 1, 6)
            ' The data part starts after the address and its separating space.
            Dim dati As String = Mid(RigaLetta, 8)

            On Error Resume Next

            rowP = Nothing

            ' Errors are ignored during the lookup, so a failing Contain leaves Sum at its earlier
            ' value instead of jumping to the handler.
            Sum = ROWS.Contain(chiave)

            If Sum = 0 Then

                On Error GoTo errCorrectFRW

                rowP = ROWS.Add(chiave)

                rowP.DataRow = dati
                rowP.Key = chiave

            Else

                rowP = ROWS(chiave)

                ColonnaNew = Split(dati, " ")
                ColonnaOld = Split(rowP.DataRow, " ")

                For Indice = 0 To UBound(ColonnaNew)
                    ' Empty fields, such as the one left by the trailing space, and FF bytes never
                    ' replace existing data, so an erased byte cannot hide data from an earlier
                    ' line.
                    If ColonnaNew(Indice) <> "" Then
                        If ColonnaNew(Indice) <> "FF" Then
                            ColonnaOld(Indice) = ColonnaNew(Indice)
                        End If
                    End If
                Next Indice

                rowP.DataRow = Join(ColonnaOld, " ")

            End If

        Loop

        FileClose(rigan)

        ' The input is deleted and recreated under the same name, so callers keep using the same
        ' path.
        File.Delete(FileIn)

        rigan = FreeFile()
        FileOpen(rigan, FileIn, OpenMode.Output)

        For Each rowP In ROWS

            RigaGiaLetta = ""

            RigaGiaLetta = rowP.Key & " " & rowP.DataRow
            If RigaGiaLetta <> "" Then PrintLine(rigan, RigaGiaLetta)

        Next

        ' FileClose with no arguments closes every file opened with FileOpen, not only this one.
        FileClose()

        ROWS = Nothing

        Return True

errCorrectFRW:

        ERROUT = "CorrectFRW error: " & Err.Description

        ROWS = Nothing

        FileClose()

        Exit Function

    End Function

End Module
