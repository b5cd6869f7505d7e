' Runs a serial-port update of a device for a host that talks only to this class. InitClassWrapper
' stores the run settings in shared module state and hooks module log and progress events to this
' instance. FireCmdDWNWrapper then runs the whole sequence: it checks versions or requests boot
' mode, programs the firmware through the module PIC routines, resets and waits, and streams
' SEND_VOCI.BIN and GR_LAYER_CTLR.BIN. It finally reopens the port, reads the device info block
' and writes it back with patched fields. The helpers in this class all pass the single COMM
' object to the ProtPI_ calls and each opens and closes the port itself, so they run one after
' another. Failures travel as Boolean results turned into -1/0 by CInt, as -1/0/1 codes from
' ValidateObject and SetDeviceBootMode, and as Err.Raise into one cleanup handler.
Imports System.IO.Ports

''' <summary>
''' Besides COMM and a few version fields, most settings read and written here live in ModGenSft.
''' They are therefore shared by every instance of this class and by the module code itself.
''' </summary>
Public Class WrapperClass

    ''' <summary>
    ''' Only stored and reported: it is handed to AskIfContinueExMsgBox handlers so they know the
    ''' device state when they are asked whether to continue.
    ''' </summary>
    Dim alreadyInBootLoaderMode As Boolean
    ''' <summary>
    ''' Relayed from ModComm.NotifyModComm and ModGenSft.NotifyModGen once InitClassWrapper has
    ''' hooked this instance. SendAltro and SendFPGA also raise it directly, with Value out of
    ''' MaxValue as progress.
    ''' </summary>
    Event Notify(ByVal MsgId As enuMsgId, ByVal Value As Integer, ByVal MaxValue As Integer)
    ''' <summary>
    ''' Raised from InsLogForWrapperClass, which InitClassWrapper attaches to
    ''' ModGenSft.OnInsLogForWrapperClass. In this class LogLevelInfo is True for milestone messages
    ''' and False for step-by-step traces.
    ''' </summary>
    Event OnInsLog(ByVal msg As String, ByVal LogLevelInfo As Boolean)
    ''' <summary>
    ''' Raised when the connected device cannot be confirmed, or when ValidateObject finds the
    ''' device running newer firmware than the one being sent.
    ''' </summary>
    Event AskIfContinueExMsgBox(ByVal alreadyInBootLoaderMode As Boolean, ByVal MsgId As enuMsgId, ByVal msg As String)

    'The following is effectively determined by WrapperClass
    Public Property AlreadyInBootLoaderModeProperty() As Boolean
        Get
            Return alreadyInBootLoaderMode
        End Get
        Set(ByVal value As Boolean)
            alreadyInBootLoaderMode = value
        End Set
    End Property

    'THE FOLLOWING ARE INITIALIZED BY MODAPP MODULE IN PI Library 
    'SINCE THEY ARE SUPPOSED TO BE CONSTANT AT RUNTIME
    Public Property GlLoggingProperty() As Boolean
        Get
            ' Each Gl property reads or writes a ModGenSft field directly with no checks, so a
            ' value set through one instance is seen everywhere.
            Return ModGenSft.glLogging
        End Get
        Set(ByVal value As Boolean)
            ModGenSft.glLogging = value
        End Set
    End Property

    Public Property GlNOCheckProperty() As Boolean
        Get
            ' When True, ValidateObject skips every version comparison, and on runs without
            ' glPIC9600 FireCmdDWNWrapper always sends the FPGA data.
            Return ModGenSft.glNOCheck
        End Get
        Set(ByVal value As Boolean)
            ModGenSft.glNOCheck = value
        End Set
    End Property

    Public Property GlNoFRWProperty() As Boolean
        Get
            ' Chooses the opening path of FireCmdDWNWrapper: False allows the firmware programming
            ' block and the optional boot request, True runs ValidateObject instead and skips
            ' programming.
            Return ModGenSft.glNoFRW
        End Get
        Set(ByVal value As Boolean)
            ModGenSft.glNoFRW = value
        End Set
    End Property

    Public Property GlNoFPGAProperty() As Boolean
        Get
            ' True skips SendAltro and the firmware programming block but forces SendFPGA on runs
            ' without glPIC9600.
            Return ModGenSft.glNoFPGA
        End Get
        Set(ByVal value As Boolean)
            ModGenSft.glNoFPGA = value
        End Set
    End Property

    Public Property GlPIC9600Property() As Boolean
        Get
            ' True shortens the post-reset wait from about five seconds to about one and skips the
            ' whole SendAltro/SendFPGA stage.
            Return ModGenSft.glPIC9600
        End Get
        Set(ByVal value As Boolean)
            ModGenSft.glPIC9600 = value
        End Set
    End Property

    Public ReadOnly Property GlARTProperty() As Integer
        Get
            ' ARTCurrent and BrandCurrent are written by InitClassWrapper and decide what
            ' FireCmdDWNWrapper writes into ARG4 of the info block.
            Return ModGenSft.ARTCurrent
        End Get
    End Property

    Public ReadOnly Property GlBrandProperty() As Integer
        Get
            Return ModGenSft.BrandCurrent
        End Get
    End Property


    Public ReadOnly Property GlDEBUG_APPProperty() As Boolean
        Get
            ' Set from dbgValue by InitClassWrapper; this class only exposes it.
            Return ModGenSft.DEBUG_APP
        End Get
    End Property


    Public Property GlcDeviceNameProperty() As String
        Get
            Return ModGenSft.glcDeviceName
        End Get
        Set(ByVal value As String)
            ModGenSft.glcDeviceName = value
        End Set
    End Property

    Public Property GlcDeviceCodeProperty() As String
        Get
            Return ModGenSft.glcDeviceCode
        End Get
        Set(ByVal value As String)
            ModGenSft.glcDeviceCode = value
        End Set
    End Property


    ''' <summary>
    ''' One port object shared by every helper. FireCmdDWNWrapper replaces it with a new SerialPort
    ''' on each run, and all ProtPI_ calls receive it.
    ''' </summary>
    Friend WithEvents COMM As SerialPort

    Dim glFileToDWN As String
    Dim gltime As Integer
    Dim CountDown As Boolean
    Dim glTimerINI As Double
    Dim gcComPort As Integer
    Const WCmd As String = "B"
    Dim lcPBX As Integer
    Public lcPoiterStruct As Integer
    Dim lcTmpDir As String
    ''' <summary>
    ''' Version of the firmware being sent. ValidateObject compares its major, minor and revision,
    ''' in that order, with what the device reports.
    ''' </summary>
    Dim lcVerMajFRW As Integer
    Dim lcVerMinFRW As Integer
    Dim lcVerRevFRW As Integer
    ''' <summary>
    ''' FPGA major version compared with the device's FPGA version to decide whether SendFPGA runs,
    ''' then written as two nibbles into ARG3 of the info block.
    ''' </summary>
    Dim lcVerMajFPGA As Integer
    ''' <summary>
    ''' Remembers which instance currently has its handlers attached to the module events, so the
    ''' next InitClassWrapper can detach them first.
    ''' </summary>
    Private Shared lcHookedInstance As WrapperClass

    'This function is just used to test the capability of a CLR Component to be accessed by SSIS Tasks
    Function Hello() As String
        'Always the same one, but displayed in debug console of SSIS
        Hello = "hello"
    End Function

    ''' <summary>
    ''' These three wrappers forward their arguments unchanged to module routines and return the
    ''' routine's result, exposing them to hosts that only see this class.
    ''' </summary>
    Public Function PresetPicWrapper(ByRef COMMPORT As Integer, ByRef ERROUT As String) As Boolean
        PresetPicWrapper = PresetPic(COMMPORT, ERROUT)
    End Function

    Public Function MakeSingleDumpWrapper(ByRef InHEXFile As String, ByRef ERROUT As String) As Boolean
        MakeSingleDumpWrapper = MakeSingleDump(InHEXFile, ERROUT)
    End Function

    Public Sub ResetDataWrapper()
        ResetData()
    End Sub

    'NEWER VERSION 1.0.8, extended to pass upper levels settings from GUI
    Public Overloads Function FireCmdDWNWrapper(ByRef myComport As Integer, ByRef stopIfMsgDeviceNotReady As Boolean, ByRef stopAfterDisconnectPIC As Boolean, ByRef setBootMode As Boolean, ByRef ERROUT As String) As Boolean
        ' Returns True on success, or False with ERROUT prefixed by the method name. Each failing
        ' step raises error 10001 carrying its ERROUT, so the single handler at the end builds the
        ' message and cleans up. stopAfterDisconnectPIC ends the run right after programming.
        ' stopIfMsgDeviceNotReady chooses between raising AskIfContinueExMsgBox and only logging
        ' when the device is unknown. setBootMode sends the boot request first.
        ERROUT = ""
        ' Four-byte buffers filled and read by the ProtPI_ calls. The same set is kept through the
        ' final info exchange, so the values received in the reply are what gets sent back.
        Dim l_bytes_CMD(3) As Byte
        Dim l_bytes_ARG1(3) As Byte
        Dim l_bytes_ARG2(3) As Byte
        Dim l_bytes_ARG3(3) As Byte
        Dim l_bytes_ARG4(3) As Byte
        Dim l_bytes_ARG5(3) As Byte
        Dim l_bytes_ARG6(3) As Byte
        Dim l_bytes_ARG7(3) As Byte
        Dim l_bytes_ARG8(3) As Byte
        Dim l_bytes_ARG9(3) As Byte
        Dim l_bytes_Data(3) As Byte
        Dim l_bytes_Data_Len As Integer
        Dim l_bytes_AckChar() As Byte

        Dim lc_retVal As Boolean
        Dim myVerFPGA As Integer

        Dim setFPGA As Boolean
        ' Clears any abort left from an earlier ForceAbort, so SendFPGA reacts only to aborts
        ' requested during this run.
        glAbort = False
        myVerFPGA = 0

        ' Clearing the ack buffer runs under Resume Next; the error handler takes effect from the
        ' next statement on.
        On Error Resume Next
        l_bytes_AckChar = Nothing

        On Error GoTo end_FireCmdDWNWrapper
        gltime = 0
        glTimerINI = Timer
        CountDown = True

        'In case a O.S. update is required
        Dim lcvar As Integer
        Ins2Log("Connecting to device ...", False)
        ' The port name is built from the number, so myComport 3 gives COM3.
        COMM = New System.IO.Ports.SerialPort("COM" & myComport)
        ' Only one probe runs. With programming allowed, lcvar stays -1 unless setBootMode calls
        ' SetDeviceBootMode; otherwise ValidateObject checks versions without a boot request and
        ' fills myVerFPGA.
        If Not glNoFRW Then
            lcvar = -1
            If setBootMode Then
                Ins2Log("setting boot mode only (like tiaxolutedisplay) ... ", True)
                lcvar = SetDeviceBootMode(myComport, ERROUT)
            End If
        Else
            lcvar = ValidateObject(myComport, ERROUT, True, myVerFPGA)
        End If
        ' Probe codes: 0 means the device could not be confirmed and is reported or logged; 1
        ' means the port or exchange failed and ends the run; -1 goes straight on.
        If lcvar = 0 Then
            If stopIfMsgDeviceNotReady Then
                ' The handler gets the current boot-loader flag unchanged; execution resumes here
                ' after the handlers return.
                RaiseEvent AskIfContinueExMsgBox(alreadyInBootLoaderMode, enuMsgId.MsgDeviceNotReady, "Connected device unknown")
            Else
                Ins2Log("MsgDeviceNotReady: connected device unknown. Proceeding anyway ...", True)
            End If
        ElseIf lcvar = 1 Then
            Err.Raise(10001, , ERROUT)
        End If


        ' Programming runs only when both glNoFRW and glNoFPGA are False. A 0 from any step raises
        ' error 10001 with that step's ERROUT.
        If Not glNoFRW And Not glNoFPGA Then
            Ins2Log("Connecting to device on port " & myComport, False)
            lcvar = ConnectPIC(myComport, ERROUT)
            If lcvar = 0 Then Err.Raise(10001, , ERROUT)
            lcvar = ErasePIC(True, True, ERROUT)
            If lcvar = 0 Then Err.Raise(10001, , ERROUT)
            Ins2Log("STARTING DOWNLOAD FIRMWARE", True)
            lcvar = Write2PIC(ERROUT)
            If lcvar = 0 Then Err.Raise(10001, , ERROUT)
            Ins2Log("FIRMWARE DOWNLOADED.", True)
            Ins2Log("Disconnecting device...", False)
            lcvar = DisconnectPic()
            If lcvar = 0 Then Err.Raise(10001, , ERROUT)
            Ins2Log("Disconnected device", True)

            ' Returns True straight after the disconnect and a one-second pause, skipping the
            ' reset, the file transfers and the info exchange.
            If stopAfterDisconnectPIC Then
                System.Threading.Thread.Sleep(1000)
                FireCmdDWNWrapper = True
                Exit Function
            Else
                Ins2Log("Resetting device...", False)
                ' The reset's result goes into lcvar, but the wait below runs whatever it
                ' returned.
                lc_retVal = ProtPI_ResetDevice(myComport, COMM, ERROUT)
                lcvar = CInt(lc_retVal)
                System.Threading.Thread.Sleep(200)
                Dim lcT As Double
                ' Timer counts seconds since midnight, so a value below lcT means the clock
                ' wrapped, and the start is moved to the new value. The loop ends once Timer
                ' passes lcT + 5, or lcT + 1 with glPIC9600; for example, with lcT = 100.0 it
                ' stops at the first check above 105.0.
                lcT = Timer
                If Not glPIC9600 Then
                    Do
                        System.Threading.Thread.Sleep(100)
                        If Timer < lcT Then
                            lcT = Timer
                        End If
                    Loop Until Timer > lcT + 5
                Else
                    Do
                        System.Threading.Thread.Sleep(100)
                        If Timer < lcT Then
                            lcT = Timer
                        End If
                    Loop Until Timer > lcT + 1
                End If
            End If

        End If

        ' The file transfer stage runs only when glPIC9600 is False.
        If Not glPIC9600 Then
            If Not glNoFPGA Then
                Ins2Log("INVIO MENU ALTRO", False)
                ' CInt of the Boolean result, so a False from SendAltro becomes 0 and raises the
                ' error.
                lcvar = CInt(SendAltro(myComport, ERROUT))
                If lcvar = 0 Then Err.Raise(10001, , ERROUT)
            End If

            ' SendFPGA runs when the device FPGA version is unknown (0), older than lcVerMajFPGA,
            ' or when checks are off or glNoFPGA is set. myVerFPGA is filled only on the
            ' ValidateObject path, so on the firmware path it stays 0 and SendFPGA always runs.
            ' setFPGA records this for the info block below.
            If myVerFPGA = 0 Or lcVerMajFPGA > myVerFPGA Or glNOCheck Or glNoFPGA Then
                Ins2Log("INVIO DATI FPGA", False)
                lcvar = CInt(SendFPGA(myComport, lcVerMajFPGA, ERROUT))
                If lcvar = 0 Then Err.Raise(10001, , ERROUT)
                setFPGA = True
            End If

            If Not glNoFPGA Then
                Ins2Log("INVIO DATI RES", False)
                ' Only a two-second pause; lcvar still holds the result of the step before it.
                System.Threading.Thread.Sleep(2000)

                If lcvar = 0 Then Err.Raise(10001, , ERROUT)
            End If
        End If

        'Continue within this unique session
        '----------------------------------------------------------
        'OPEN COMMUNICATION WITH PIC
        '------------------------------------------------------
        'HERE WE HAVE THE RESET
        COMM.BaudRate = CInt(ModGenSft.glComSettings)
        ' Reopens the port at the baud setting stored by InitClassWrapper. Here success is tested
        ' as -1 rather than failure as 0; for a Boolean converted by CInt the outcome is the same.
        lcvar = CInt(ProtPI_OpenPort(CShort(myComport), COMM, ERROUT))
        If lcvar <> -1 Then Err.Raise(10001, , ERROUT)

        'Copied from labupdate
        '----------------------------------------------------------
        'READ OBJ TYPE TO DO
        '------------------------------------------------------

        l_bytes_Data_Len = 0
        ' The same object type request that ValidateObject sends.
        lcvar = CInt(ProtPI_SendCMD(lcc_CMD_ASK_INFO, l_bytes_CMD, l_bytes_ARG1, l_bytes_ARG2, l_bytes_ARG3, l_bytes_ARG4,
                             l_bytes_Data_Len, l_bytes_AckChar, COMM, ERROUT, -1, 3))
        ' A failed request ends the run before any wait for the reply.
        If lcvar = 0 Then Err.Raise(10001, , ERROUT)


        '----------------------------------------------------------
        'ATTENDO OBJ TYPE
        '------------------------------------------------------

        Ins2Log("Waiting object type", False)


        ' These ARG arrays are sent back with lcc_CMD_MEM_INFO below. Only ARG3 and ARG4 are
        ' overwritten in between.
        lc_retVal = ProtPI_WaitCMD_11ARG(lcc_CMD_RISP_INFO, l_bytes_CMD, l_bytes_ARG1, l_bytes_ARG2, l_bytes_ARG3,
                                            l_bytes_ARG4, l_bytes_ARG5, l_bytes_ARG6, l_bytes_ARG7, l_bytes_ARG8,
                                            l_bytes_ARG9, l_bytes_Data, l_bytes_Data_Len, l_bytes_AckChar,
                                            COMM, ERROUT)
        lcvar = CInt(lc_retVal)
        ' The reply fills ARG1 to ARG9 and the data buffer, which become the body of the MEM_INFO
        ' send.
        If lcvar = 0 Then Err.Raise(10001, , ERROUT)


        ''--------------------------------------------------------------------
        '' MIEI VALORI RES + VERSIONE FPGA se lo devo fare, sennn' lo faccio vabbè
        If setFPGA Then
            ' The FPGA version goes into ARG3 as two nibbles, low in byte 3 and high in byte 2:
            ' version 35 gives byte 3 = 3 and byte 2 = 2. At 4096 or more the high part exceeds
            ' 255, CByte overflows, and the handler reports an error.
            l_bytes_ARG3(3) = CByte(lcVerMajFPGA Mod 16)
            l_bytes_ARG3(2) = CByte(lcVerMajFPGA \ 16)
        End If

        '-----ART = SALTELLO
        If ModGenSft.ARTCurrent = 1 Then
            l_bytes_ARG4(0) = 0
            l_bytes_ARG4(1) = 0
            l_bytes_ARG4(2) = 0
            l_bytes_ARG4(3) = 1
        End If

        '-----ART = QUINTA
        If ModGenSft.ARTCurrent = 2 Then
            l_bytes_ARG4(0) = 0
            l_bytes_ARG4(1) = 0
            l_bytes_ARG4(2) = 0

            If ModGenSft.BrandCurrent = 1 Then
                l_bytes_ARG4(3) = 1
            End If

            If ModGenSft.BrandCurrent = 2 Then
                l_bytes_ARG4(3) = 4
            End If
        End If

        '-----ART = KRAFT
        If ModGenSft.ARTCurrent = 3 Then
            l_bytes_ARG4(0) = 0
            l_bytes_ARG4(1) = 0
            l_bytes_ARG4(2) = 0
            l_bytes_ARG4(3) = &H3
        End If


        l_bytes_Data_Len = 11
        lcvar = CInt(ProtPI_SendCMD_11ARG(lcc_CMD_MEM_INFO, l_bytes_CMD, l_bytes_ARG1, l_bytes_ARG2, l_bytes_ARG3,
                                          l_bytes_ARG4, l_bytes_ARG5, l_bytes_ARG6, l_bytes_ARG7, l_bytes_ARG8,
                                          l_bytes_ARG9, l_bytes_Data, l_bytes_Data_Len, l_bytes_AckChar,
                                          COMM, ERROUT, -1))

        ' Same failure test as the other steps: a False from the send becomes 0.
        If lcvar = 0 Then Err.Raise(10001, , ERROUT)

        ' The close result is not tested; success is already decided at this point.
        lcvar = CInt(ProtPI_ClosePort(CShort(myComport), COMM, ERROUT))

        FireCmdDWNWrapper = True
        Exit Function

end_FireCmdDWNWrapper:
        ' Err.Description is the ERROUT text passed to Err.Raise, so the failing step's own
        ' message reaches the caller behind this prefix.
        ERROUT = "FireCmdDWNWrapper error:" & Err.Description
        FireCmdDWNWrapper = False
        ' Cleanup uses a separate string so a close error cannot overwrite the message built
        ' above. Both cleanup calls run whichever step failed.
        Dim ERROUTTMP As String = ""
        Call ProtPI_ClosePort(CShort(myComport), COMM, ERROUTTMP)
        Call DisconnectPic()
        Exit Function

    End Function

    ''' <summary>
    ''' Opens the port, requests the device info, reads its versions through GetINFODevice and
    ''' compares them with the firmware being sent. It then may send the boot request and closes the
    ''' port on every path. Returns -1 when the device may be updated, and 1 when the port, the
    ''' request, GetINFODevice or a version or hardware check fails. Returns 0 when the info reply
    ''' never arrives or the boot request fails. VerFPGA is passed by reference to GetINFODevice.
    ''' </summary>
    Private Function ValidateObject(ByRef ComPort As Integer, ByRef ERROUT As String, ByRef NoBootMode As Boolean,
                                    ByRef VerFPGA As Integer) As Integer
        Dim lcVerMajor As Integer
        Dim lcVerMinor As Integer
        Dim lcVerRev As Integer
        Dim lcVerMajFPGA As Integer
        Dim lcVersHW As Integer
        ' Close errors go here so the check message left in ERROUT reaches the caller.
        Dim ERROUTTMP As String = ""

        Dim RetVal As Boolean
        Dim ExVal As Integer
        Dim l_bytes_CMD() As Byte = Nothing
        Dim l_bytes_ARG1() As Byte = Nothing
        Dim l_bytes_ARG2() As Byte = Nothing
        Dim l_bytes_ARG3() As Byte = Nothing
        Dim l_bytes_ARG4() As Byte = Nothing
        Dim l_bytes_ARG5() As Byte = Nothing
        Dim l_bytes_ARG6() As Byte = Nothing
        Dim l_bytes_ARG7() As Byte = Nothing
        Dim l_bytes_ARG8() As Byte = Nothing
        Dim l_bytes_ARG9() As Byte = Nothing
        Dim l_bytes_Data_Len As Integer = Nothing
        Dim l_bytes_AckType() As Byte = Nothing
        Dim l_bytes_AckChar() As Byte = Nothing

        'questo valore mi indica se la versione da caricare è magicamente uguale
        'alla versione col quale è già stato caricato un device
        Dim ScriptValue_ProgVersMatch As Integer
        ScriptValue_ProgVersMatch = 0
        'apro la porta
        Ins2Log("Opening port ", False)
        ' CInt turns True into -1 and False into 0, which is why -1 is the success test
        ' throughout this class.
        RetVal = ProtPI_OpenPort(CShort(ComPort), COMM, ERROUT)
        ExVal = CInt(RetVal)
        If ExVal = -1 Then

            'VALIDATE CONTROLLER TYPE   ----------d
            Ins2Log("Requesting object type ...", False)
            RetVal = ProtPI_SendCMD(lcc_CMD_ASK_INFO, l_bytes_CMD, l_bytes_ARG1, l_bytes_ARG2, l_bytes_ARG3, l_bytes_ARG4,
                                    l_bytes_Data_Len, l_bytes_AckChar, COMM, ERROUT, -1, 3)
            ExVal = CInt(RetVal)
            If ExVal = -1 Then
                Ins2Log("Waiting object type ...", False)
                ' The reply's command bytes go into this separate buffer, leaving l_bytes_CMD as
                ' it was for GetINFODevice.
                Dim l_bytes_AckCMD(3) As Byte
                RetVal = ProtPI_WaitCMD_11ARG(lcc_CMD_RISP_INFO, l_bytes_AckCMD, l_bytes_ARG1, l_bytes_ARG2, l_bytes_ARG3,
                                              l_bytes_ARG4, l_bytes_ARG5, l_bytes_ARG6, l_bytes_ARG7, l_bytes_ARG8,
                                              l_bytes_ARG9, l_bytes_AckType, l_bytes_Data_Len, l_bytes_AckChar,
                                              COMM, ERROUT)
                ExVal = CInt(RetVal)
                If ExVal = -1 Then
                    'qua mi prendo le versioni..........
                    RetVal = GetINFODevice(l_bytes_CMD, l_bytes_ARG1, l_bytes_ARG2, l_bytes_ARG3, l_bytes_ARG4,
                                           l_bytes_ARG9, lcVerMajor, lcVerMinor, lcVerRev, VerFPGA, lcVerMajFPGA,
                                           lcVersHW, ERROUT)
                    ExVal = CInt(RetVal)
                    If ExVal = -1 Then

                        'here if not request to skip version checks
                        If Not glNOCheck Then
                            'the first check based on current mode (device type)
                            If glNoFRW Then
                                ' With glNoFRW, any difference in major, minor or revision gives
                                ' result 1 with both versions in ERROUT; only an exact match
                                ' continues.
                                If lcVerMajFRW = lcVerMajor And lcVerMinFRW = lcVerMinor And lcVerRevFRW =
                                    lcVerRev Then
                                    ExVal = -1

                                Else
                                    '~~> Well, we need to change version
                                    'Just a warning.
                                    ERROUT =
                                        "Sending to device a firmware version (%1) different from the current version (%2)"
                                    ERROUT = Replace(ERROUT, "%1",
                                                     lcVerMajFRW & "." & lcVerMinFRW & "." & lcVerRevFRW)
                                    ERROUT = Replace(ERROUT, "%2",
                                                     lcVerMajor & "." & lcVerMinor & "." & lcVerRev)
                                    ' Result 1 is the failure code that makes FireCmdDWNWrapper
                                    ' raise an error.
                                    ScriptValue_ProgVersMatch = 1
                                    ExVal = 0

                                End If

                            Else
                                ' Versions are compared major, then minor, then revision. Equal or
                                ' newer firmware passes. An older minor or revision only raises
                                ' AskIfContinueExMsgBox, and since ExVal still holds -1 from
                                ' GetINFODevice the flow goes on to the boot step. An older major
                                ' fails with 1.
                                If lcVerMajFRW = lcVerMajor Then
                                    If lcVerMinFRW = lcVerMinor Then

                                        If lcVerRevFRW = lcVerRev Then
                                            ExVal = -1

                                        ElseIf lcVerRevFRW < lcVerRev Then

                                            ERROUT =
                                                "Sending to device a firmware version (%1) older than current version (%2). Continue ?"
                                            ERROUT = Replace(ERROUT, "%1",
                                                             lcVerMajFRW & "." & lcVerMinFRW & "." & lcVerRevFRW)
                                            ERROUT = Replace(ERROUT, "%2",
                                                             lcVerMajor & "." & lcVerMinor & "." & lcVerRev)
                                            RaiseEvent AskIfContinueExMsgBox(AlreadyInBootLoaderModeProperty,
                                                                             enuMsgId.MsgFileFormatNotCorrect, ERROUT)

                                        ElseIf lcVerRevFRW > lcVerRev Then
                                            ExVal = -1

                                        End If

                                    ElseIf lcVerMinFRW < lcVerMinor Then


                                        ERROUT =
                                            "Sending to device a firmware version (%1) older than current version (%2). Continue ?"

                                        ERROUT = Replace(ERROUT, "%1",
                                                         lcVerMajFRW & "." & lcVerMinFRW & "." & lcVerRevFRW)
                                        ERROUT = Replace(ERROUT, "%2",
                                                         lcVerMajor & "." & lcVerMinor & "." & lcVerRev)
                                        RaiseEvent AskIfContinueExMsgBox(AlreadyInBootLoaderModeProperty,
                                                                         enuMsgId.MsgFileFormatNotCorrect, ERROUT)

                                    ElseIf lcVerMinFRW > lcVerMinor Then

                                        ExVal = -1

                                    End If

                                ElseIf lcVerMajFRW < lcVerMajor Then

                                    ERROUT =
                                        "Sending to device a firmware version (%1) older than current version (%2)."
                                    ERROUT = Replace(ERROUT, "%1",
                                                     lcVerMajFRW & "." & lcVerMinFRW & "." & lcVerRevFRW)
                                    ERROUT = Replace(ERROUT, "%2",
                                                     lcVerMajor & "." & lcVerMinor & "." & lcVerRev)
                                    ScriptValue_ProgVersMatch = 1
                                    ExVal = 0

                                ElseIf lcVersHW <> glcVersHW Then

                                    ERROUT =
                                        "Device hardware version (%1) not compatible with requested version (%2)."
                                    ERROUT = Replace(ERROUT, "%1", CStr(lcVersHW))
                                    ERROUT = Replace(ERROUT, "%2", glcVersHW)
                                    ExVal = 0
                                    ScriptValue_ProgVersMatch = 1

                                ElseIf lcVerMajFRW > lcVerMajor Then

                                    ExVal = -1

                                End If
                            End If
                        Else
                            ExVal = -1
                        End If

                        'request to upgrade
                        '------------------
                        If ExVal = -1 Then

                            'here if already in bootloader mode
                            If Not NoBootMode Then
                                ' With NoBootMode False this sends the same boot request as
                                ' SetDeviceBootMode, command bytes 0,0,0,&H8. FireCmdDWNWrapper
                                ' passes True, so there the result becomes -1 without sending
                                ' anything.
                                ReDim l_bytes_CMD(3)
                                l_bytes_CMD(0) = 0
                                l_bytes_CMD(1) = 0
                                l_bytes_CMD(2) = 0
                                l_bytes_CMD(3) = &H8
                                l_bytes_Data_Len = 1
                                Ins2Log("Sending update mode request", False)
                                RetVal = ProtPI_SendCMD(lcc_CMD_START_END_PROG, l_bytes_CMD, l_bytes_ARG1, l_bytes_ARG2, l_bytes_ARG3,
                                                        l_bytes_ARG4, l_bytes_Data_Len, l_bytes_AckChar, COMM,
                                                        ERROUT, -1, 3)
                                ExVal = CInt(RetVal)
                                If ExVal = -1 Then
                                    ScriptValue_ProgVersMatch = -1
                                End If

                            Else
                                ScriptValue_ProgVersMatch = -1
                            End If
                        End If
                    Else
                        ' GetINFODevice failed, so the versions could not be read.
                        ScriptValue_ProgVersMatch = 1
                    End If
                Else
                    ' A missing reply skips straight to closing, with the result still 0.
                    GoTo end_validate_objects
                End If
            Else
                ScriptValue_ProgVersMatch = 1
            End If
        Else
            ScriptValue_ProgVersMatch = 1

        End If
end_validate_objects:
        'chiudo la porta
        RetVal = ProtPI_ClosePort(CShort(ComPort), COMM, ERROUTTMP)
        ExVal = CInt(RetVal)
        ' The port is always closed before the result is returned.
        ValidateObject = ScriptValue_ProgVersMatch
    End Function

    ''' <summary>
    ''' Opens the port, sends a start command, streams SEND_VOCI.BIN from lcTmpDir line by line,
    ''' then sends the matching end command and closes the port. Returns True only if a file listed
    ''' in FILESFRW existed, no line failed and the end command succeeded. If no listed file is
    ''' present, it returns False.
    ''' </summary>
    Private Function SendAltro(ByRef ComPort As Integer, ByRef ERROUT As String) As Boolean
        Dim ERROUTTMP As String = ""
        Dim RetVal As Boolean
        Dim ExVal As Integer
        Dim l_bytes_CMD() As Byte = Nothing
        Dim l_bytes_ARG1() As Byte = Nothing
        Dim l_bytes_ARG2() As Byte = Nothing
        Dim l_bytes_ARG3() As Byte = Nothing
        Dim l_bytes_ARG4() As Byte = Nothing
        Dim l_bytes_Data_Len As Integer
        Dim l_bytes_AckChar() As Byte = Nothing
        Dim lcUnicaSessione As Boolean

        Ins2Log("Opening port ...", False)
        RetVal = ProtPI_OpenPort(CShort(ComPort), COMM, ERROUT)
        ExVal = CInt(RetVal)

        If ExVal = -1 Then
            Ins2Log("Starting voci send", False)
            ' Start command bytes are all zero; the end command below differs only in byte 1.
            ReDim l_bytes_CMD(3)
            l_bytes_CMD(3) = 0
            l_bytes_CMD(2) = 0
            l_bytes_CMD(1) = 0
            l_bytes_CMD(0) = 0
            l_bytes_Data_Len = 1
            RetVal = ProtPI_SendCMD(lcc_CMD_START_END_PROG, l_bytes_CMD, l_bytes_ARG1, l_bytes_ARG2, l_bytes_ARG3, l_bytes_ARG4,
                                    l_bytes_Data_Len, l_bytes_AckChar, COMM, ERROUT, -1, 3)
            ExVal = CInt(RetVal)
            If ExVal = -1 Then
                Dim lcFileDas As String
                Dim veraFiledas As String
                Dim lcCell As Integer
                Dim I As Integer
                Dim lcNrolineee As Integer
                Dim lcFilehexbyte() As Byte
                Dim lcdatatx() As Byte
                Dim lckk As Integer
                ' Each existing file in FILESFRW sets the result to True, but only SEND_VOCI.BIN,
                ' matched without regard to case, is actually sent.
                For I = LBound(FILESFRW) To UBound(FILESFRW)
                    veraFiledas = lcTmpDir & "\" & FILESFRW(I).NomeFile
                    RetVal = System.IO.File.Exists(veraFiledas)
                    ExVal = CInt(RetVal)
                    If ExVal = -1 Then
                        lcUnicaSessione = True
                        lcNrolineee = 0
                        Dim fi As New IO.FileInfo(veraFiledas)
                        If UCase(fi.Extension.ToString) = ".BIN" And UCase(FILESFRW(I).NomeFile) = "SEND_VOCI.BIN" Then
                            lcFileDas = Replace("Sending file %1 ", "%1", (New IO.FileInfo(veraFiledas)).Name)
                            Ins2Log(lcFileDas, False)
                            lcNrolineee = 0
                            ' The first pass only counts text lines to give the progress bar its
                            ' maximum.
                            lcCell = FreeFile()
                            FileOpen(lcCell, veraFiledas, OpenMode.Input)
                            Do While Not EOF(lcCell)
                                lcFileDas = LineInput(lcCell) 'Leggo la linea del file dati
                                lcNrolineee = lcNrolineee + 1
                            Loop
                            FileClose(lcCell) 'Chiudo il file dati
                            pbr1_Value = 0
                            pbr1_Maximum = lcNrolineee
                            RaiseEvent Notify(enuMsgId.MsgSendAltroStart, pbr1_Value, pbr1_Maximum)
                            'Calcola il numero di RX di ritorno
                            lcCell = FreeFile()
                            ' The second pass reads the whole file as bytes, and the lines are cut
                            ' from these bytes rather than from the text read above.
                            ReDim lcFilehexbyte(FileLen(veraFiledas) - 1)
                            FileOpen(lcCell, veraFiledas, OpenMode.Binary)
                            FileGet(lcCell, lcFilehexbyte)
                            FileClose(lcCell) 'Chiudo il file dati

                            'ora fai la divisone a blocchi del file in gruppi da 19 byte +CRCHI+CRCLO
                            Dim lc_lenbloccodatatx As Integer
                            Dim lc_tmp As Integer

                            lc_lenbloccodatatx = 0
                            lc_tmp = 0
                            lcNrolineee = 0
                            lcFileDas = ""
                            ' Each CR LF pair ends a line: bytes from lc_tmp up to just before the
                            ' CR are copied and sent, and lc_tmp moves past the LF. For bytes 41
                            ' 42 0D 0A 43 0D 0A, the CR at index 2 sends 41 42 and sets lc_tmp to
                            ' 4, then the CR at 5 sends 43. Bytes after the last CR LF pair are
                            ' never sent.
                            For lckk = LBound(lcFilehexbyte) To UBound(lcFilehexbyte)
                                If lcFilehexbyte(lckk) = &HD Then
                                    If (lckk + 1) <= UBound(lcFilehexbyte) Then
                                        If lcFilehexbyte(lckk + 1) = &HA Then
                                            lc_lenbloccodatatx = lckk - 1
                                            ReDim lcdatatx(lc_lenbloccodatatx - lc_tmp)
                                            Buffer.BlockCopy(lcFilehexbyte, lc_tmp, lcdatatx, 0, lc_lenbloccodatatx - lc_tmp + 1)
                                            lc_tmp = lckk + 2
                                            lcFileDas = Byte2HEX(lcdatatx, LBound(lcdatatx), UBound(lcdatatx), 0)
                                            Ins2Log("TX<-" & lcFileDas, False)
                                            ' The line's bytes go out as they are, without command
                                            ' framing from this class.
                                            RetVal = ProtPI_SendCMDFREE(lcdatatx, l_bytes_AckChar, COMM, ERROUT)
                                            ExVal = CInt(RetVal)
                                            lcNrolineee = lcNrolineee + 1
                                            ' Clamped so a byte pass that finds more lines than
                                            ' the text pass counted never pushes progress past its
                                            ' maximum.
                                            If lcNrolineee <= pbr1_Maximum Then
                                                pbr1_Value = lcNrolineee
                                            Else
                                                pbr1_Value = pbr1_Maximum
                                            End If
                                            RaiseEvent Notify(enuMsgId.MsgSendAltroRun, pbr1_Value, pbr1_Maximum)
                                            ' A failed line stops this file, and the check after
                                            ' the loop leaves the file loop too; the end command
                                            ' is still sent.
                                            If ExVal = 0 Then
                                                lcUnicaSessione = False
                                                Exit For
                                            End If
                                        End If
                                    End If
                                End If
                            Next
                            If Not lcUnicaSessione Then Exit For

                        End If

                    End If
                Next
                Ins2Log("Stopping voci send", False)

                ReDim l_bytes_CMD(3)
                l_bytes_CMD(3) = 0
                l_bytes_CMD(2) = 0
                ' End marker: same as the start command except byte 1 = &H1.
                l_bytes_CMD(1) = &H1
                l_bytes_CMD(0) = 0

                l_bytes_Data_Len = 1
                RetVal = ProtPI_SendCMD(lcc_CMD_START_END_PROG, l_bytes_CMD, l_bytes_ARG1, l_bytes_ARG2, l_bytes_ARG3, l_bytes_ARG4,
                                        l_bytes_Data_Len, l_bytes_AckChar, COMM, ERROUT, -1, 3)
                ExVal = CInt(RetVal)
                ' Only a failed end command changes the result here; success keeps whatever the
                ' file loop produced.
                If Not ExVal = -1 Then lcUnicaSessione = False
            End If
        End If
        RetVal = ProtPI_ClosePort(CShort(ComPort), COMM, ERROUTTMP)
        ExVal = CInt(RetVal)
        SendAltro = lcUnicaSessione
        Exit Function
    End Function

    ''' <summary>
    ''' Opens the port, sends a start command with byte 3 = &amp;HA, streams GR_LAYER_CTLR.BIN in
    ''' 24-byte blocks, sends the end command and closes the port. Returns True only if a listed
    ''' file existed and no block send, abort or end command failed. On Error Resume Next covers the
    ''' whole function, so a runtime error skips the failing statement instead of leaving it.
    ''' </summary>
    Private Function SendFPGA(ByRef ComPort As Integer, ByRef VerMajFPGA As Integer, ByRef ERROUT As String) As Boolean
        Dim lcFileDas As String
        Dim lcVeraFileDas As String

        Dim ERROUTTMP As String = ""

        Dim RetVal As Boolean
        Dim ExVal As Integer
        On Error Resume Next
        Dim l_bytes_CMD() As Byte = Nothing
        Dim l_bytes_ARG1() As Byte = Nothing
        Dim l_bytes_ARG2() As Byte = Nothing
        Dim l_bytes_ARG3() As Byte = Nothing
        Dim l_bytes_ARG4() As Byte = Nothing
        Dim l_bytes_Data_Len As Integer
        Dim l_bytes_AckChar() As Byte = Nothing

        Dim lcFileDasLoop As Integer
        Dim lcUnicaSessione As Boolean
        Ins2Log("opening port ...", False)
        RetVal = ProtPI_OpenPort(CShort(ComPort), COMM, ERROUT)
        ExVal = CInt(RetVal)
        If ExVal = -1 Then
            Ins2Log("Opening data FPGA send", False)

            ReDim l_bytes_CMD(3)
            l_bytes_CMD(3) = &HA
            l_bytes_CMD(2) = 0
            l_bytes_CMD(1) = 0
            l_bytes_CMD(0) = 0

            l_bytes_Data_Len = 1
            RetVal = ProtPI_SendCMD(lcc_CMD_START_END_PROG, l_bytes_CMD, l_bytes_ARG1, l_bytes_ARG2, l_bytes_ARG3, l_bytes_ARG4,
                                    l_bytes_Data_Len, l_bytes_AckChar, COMM, ERROUT, -1, 3)
            ExVal = CInt(RetVal)

            If ExVal = -1 Then
                For lcFileDasLoop = LBound(FILESFRW) To UBound(FILESFRW)
                    lcVeraFileDas = lcTmpDir & "\" & FILESFRW(lcFileDasLoop).NomeFile
                    RetVal = System.IO.File.Exists(lcVeraFileDas)
                    ExVal = CInt(RetVal)

                    If ExVal = -1 Then
                        ' Any existing listed file sets the result to True before the name test,
                        ' as in SendAltro.
                        lcUnicaSessione = True
                        pbr1_Value = 0

                        Dim fi As New IO.FileInfo(lcVeraFileDas)
                        If UCase(fi.Extension.ToString) = ".BIN" And UCase(FILESFRW(lcFileDasLoop).NomeFile) =
                            "GR_LAYER_CTLR.BIN" Then
                            lcFileDas = Replace("Invio file %1", "%1", (New IO.FileInfo(lcVeraFileDas)).Name)
                            Ins2Log(lcFileDas, False)
                            Dim lcdatctolHEXSend() As Byte
                            Dim lcdatatx() As Byte
                            Dim IN_i As Integer

                            Dim fila As Integer
                            fila = FreeFile()
                            ' The whole file is read into memory and sent from this buffer.
                            ReDim lcdatctolHEXSend(FileLen(lcVeraFileDas) - 1)
                            FileOpen(fila, lcVeraFileDas, OpenMode.Binary)
                            FileGet(fila, lcdatctolHEXSend)
                            FileClose(fila) 'Chiudo il file dati

                            Dim lcLenghCopyblocchi As Integer
                            ' Maximum is the index of the last block: a 50-byte file has UBound
                            ' 49, giving Fix(49 / 24) = 2, and blocks start at 0, 24 and 48.
                            pbr1_Maximum = Fix((UBound(lcdatctolHEXSend) - 0) / 24)
                            RaiseEvent Notify(enuMsgId.MsgSendAltroRun, pbr1_Value, pbr1_Maximum)

                            For IN_i = 0 To UBound(lcdatctolHEXSend) Step 24
                                Ins2Log("Blocco byte inviato:" & CStr(IN_i), False)
                                ReDim lcdatatx(23)
                                ' The buffer is refilled through FillMemoryArrayByte before each
                                ' copy, so a short last block carries that filler after the data
                                ' instead of bytes from the previous block.
                                FillMemoryArrayByte(lcdatatx, 24, 255)
                                ' Copies a full 24 bytes while more than 24 remain, otherwise the
                                ' rest; in the 50-byte file the block at 48 copies 2 bytes.
                                If (IN_i + 24) <= UBound(lcdatctolHEXSend) Then
                                    Buffer.BlockCopy(lcdatctolHEXSend, IN_i, lcdatatx, 0, 24)
                                Else
                                    Buffer.BlockCopy(lcdatctolHEXSend, IN_i, lcdatatx, 0, UBound(lcdatctolHEXSend) - IN_i + 1)
                                End If

                                'via la prima parte
                                '-----------------

                                ReDim l_bytes_CMD(5)
                                ' The block's byte offset goes into CMD as six nibbles, most
                                ' significant in CMD(0), covering offsets up to &HFFFFFF. Offset
                                ' 48 (&H30) gives CMD(4) = 3 and all others 0.
                                l_bytes_CMD(5) = CByte(((IN_i - 0) And &HF) \ &H1)
                                l_bytes_CMD(4) = CByte(((IN_i - 0) And &HF0) \ &H10)
                                l_bytes_CMD(3) = CByte(((IN_i - 0) And &HF00) \ &H100)
                                l_bytes_CMD(2) = CByte(((IN_i - 0) And &HF000) \ &H1000)
                                l_bytes_CMD(1) = CByte(((IN_i - 0) And &HF0000) \ &H10000)
                                l_bytes_CMD(0) = CByte(((IN_i - 0) And &HF00000) \ &H100000)


                                'via la seconda parte
                                '--------------------
                                ReDim l_bytes_ARG1(47)
                                ' Each data byte becomes two nibble bytes, high first, so 24 bytes
                                ' fill the 48-byte ARG1; &HA7 becomes &H0A then &H07.
                                For lcLenghCopyblocchi = LBound(lcdatatx) To UBound(lcdatatx)
                                    l_bytes_ARG1(lcLenghCopyblocchi * 2) = CByte((lcdatatx(lcLenghCopyblocchi) And &HF0) _
                                                                                 \ 16)
                                    l_bytes_ARG1((lcLenghCopyblocchi * 2) + 1) =
                                        CByte((lcdatatx(lcLenghCopyblocchi) And &HF) \ &H1)
                                Next

                                l_bytes_Data_Len = 2
                                RetVal = ProtPI_SendCMD(lcc_CMD_MEM_FPGA, l_bytes_CMD, l_bytes_ARG1, l_bytes_ARG2,
                                                        l_bytes_ARG3, l_bytes_ARG4, l_bytes_Data_Len,
                                                        l_bytes_AckChar, COMM, ERROUT, -1, 4)
                                ExVal = CInt(RetVal)
                                ' Progress is the block index, matching the maximum computed
                                ' above.
                                pbr1_Value = CInt(((IN_i - 0) \ 24))
                                If ExVal <> -1 Then
                                    lcUnicaSessione = False
                                    Exit For
                                End If

                                ' Polled after every block, so a ForceAbort call stops the
                                ' transfer within one block; the end command below is still sent.
                                If glAbort Then
                                    lcUnicaSessione = False
                                    Exit For
                                End If

                            Next
                            ' ExVal holds the last block's result here, and either failure also
                            ' leaves the file loop.
                            If ExVal = 0 Then
                                lcUnicaSessione = False
                                Exit For
                            End If
                            If glAbort Then
                                lcUnicaSessione = False
                                Exit For
                            End If

                        End If
                    End If
                Next

                '----------------------------------------------------------
                'IVIO IL CODA DA CUI IL MIO PIC, IN ATTESA DEL RIAVVIO LEGGE
                '------------------------------------------------------
                Ins2Log("Closing data FPGA send", False)

                ReDim l_bytes_CMD(3)
                ' End marker: same as the start command except byte 1 = &H1.
                l_bytes_CMD(3) = &HA
                l_bytes_CMD(2) = 0
                l_bytes_CMD(1) = &H1
                l_bytes_CMD(0) = 0

                l_bytes_Data_Len = 1
                RetVal = ProtPI_SendCMD(lcc_CMD_START_END_PROG, l_bytes_CMD, l_bytes_ARG1, l_bytes_ARG2, l_bytes_ARG3, l_bytes_ARG4,
                                        l_bytes_Data_Len, l_bytes_AckChar, COMM, ERROUT, -1, 3)
                ExVal = CInt(RetVal)
                If ExVal <> -1 Then
                    lcUnicaSessione = False
                End If

            End If
        End If
        ' The port is closed on every path, with close errors kept out of ERROUT.
        RetVal = ProtPI_ClosePort(CShort(ComPort), COMM, ERROUTTMP)
        ExVal = CInt(RetVal)
        SendFPGA = lcUnicaSessione


    End Function

    'InitClassWrapper : Initializes the class, avoiding any use to the Ini file by the library
    'The sub must provide a file folder (same as app, in the callback), where creating settings files (like  setting.bin)
    'The sub will copy the PICCFG.INI file into this folder, in order to read values from there for device-dependent operations
    Public Function InitClassWrapper(ByVal artValue As Integer, ByVal brandValue As Integer,
                                     ByVal comSettingsBaudRate As String, ByVal dbgValue As Boolean,
                                     ByVal tmpDestFolder As String, ByVal picCfgIniPath As String,
                                     ByRef ERROUT As String) As Boolean
        ' Stores ART, brand, debug flag, baud setting and work-folder paths in module state and
        ' moves the log and notify hooks to this instance. Returns True only if the file at
        ' picCfgIniPath exists. Everything except the ini path is stored before that check, so a
        ' False result still leaves the new settings and hooks in place.
        ERROUT = ""
        InitClassWrapper = False
        'the following settings CAN be overridden later from the ModApp module
        ARTCurrent = artValue
        BrandCurrent = brandValue
        DEBUG_APP = dbgValue
        ' Removes the handlers of whichever instance was hooked last, so module events reach only
        ' one instance, and calling this twice on the same instance does not attach duplicates.
        If lcHookedInstance IsNot Nothing Then
            RemoveHandler ModGenSft.OnInsLogForWrapperClass, AddressOf lcHookedInstance.InsLogForWrapperClass
            RemoveHandler ModComm.NotifyModComm, AddressOf lcHookedInstance.NotifyModCommWrapperClass
            RemoveHandler ModGenSft.NotifyModGen, AddressOf lcHookedInstance.NotifyModCommWrapperClass
        End If
        lcHookedInstance = Me
        'the Ins2Log routine is overidden
        AddHandler ModGenSft.OnInsLogForWrapperClass, AddressOf InsLogForWrapperClass
        'similarly the NotifyModComm routine is overidden
        AddHandler ModComm.NotifyModComm, AddressOf NotifyModCommWrapperClass
        AddHandler ModGenSft.NotifyModGen, AddressOf NotifyModCommWrapperClass
        glPathCOMMON_APPDATA_progmem = tmpDestFolder & "\" & "progmem"
        glPathCOMMON_APPDATA_eedata = tmpDestFolder & "\" & "eedata"
        glPathCOMMON_APPDATA_userid = tmpDestFolder & "\" & "userid"
        glPathCOMMON_APPDATA_config = tmpDestFolder & "\" & "config"

        'retries allowed if comand fails on ComPort
        glcRetry4Cmd = 3
        ' Read back by FireCmdDWNWrapper, which converts it with CInt to set the baud rate, so it
        ' must hold a number.
        glComSettings = comSettingsBaudRate
        'check if the configuration file can be found
        If System.IO.File.Exists(picCfgIniPath) = 0 Then
            ERROUT = picCfgIniPath & " not found"
            InitClassWrapper = False
            Exit Function
        Else
            glPathCOMMON_APPDATA_PICCFG_INI = picCfgIniPath
        End If
        InitClassWrapper = True
    End Function


    'This function used to reach boot block
    Private Function SetDeviceBootMode(ByRef ComPort As Integer, ByRef ERROUT As String) As Integer

        ' Opens the port, sends the boot request (command bytes 0,0,0,&H8) and closes the port.
        ' Returns -1 when the request was sent and 1 when the port could not be opened. Returns
        ' the Integer default 0 when the send failed. FireCmdDWNWrapper treats 0 as an unknown
        ' device and 1 as a fatal error.
        Dim ERROUTTMP As String = ""
        Dim RetVal As Boolean
        Dim ExVal As Integer
        Dim l_bytes_CMD() As Byte = Nothing
        Dim l_bytes_ARG1() As Byte = Nothing
        Dim l_bytes_ARG2() As Byte = Nothing
        Dim l_bytes_ARG3() As Byte = Nothing
        Dim l_bytes_ARG4() As Byte = Nothing
        Dim l_bytes_Data_Len As Integer
        Dim l_bytes_AckChar() As Byte = Nothing

        Ins2Log("Opening port ", False)
        RetVal = ProtPI_OpenPort(CShort(ComPort), COMM, ERROUT)
        ExVal = CInt(RetVal)
        If ExVal = -1 Then
            ReDim l_bytes_CMD(3)
            l_bytes_CMD(0) = 0
            l_bytes_CMD(1) = 0
            l_bytes_CMD(2) = 0
            l_bytes_CMD(3) = &H8

            l_bytes_Data_Len = 1
            Ins2Log("Sending update mode request", True)
            RetVal = ProtPI_SendCMD(lcc_CMD_START_END_PROG, l_bytes_CMD, l_bytes_ARG1, l_bytes_ARG2, l_bytes_ARG3, l_bytes_ARG4,
                                    l_bytes_Data_Len, l_bytes_AckChar, COMM, ERROUT, -1, 3)
            ExVal = CInt(RetVal)
            If ExVal = -1 Then
                SetDeviceBootMode = -1
            End If
        Else
            SetDeviceBootMode = 1
        End If

        ' The port is closed on every path, with close errors kept out of ERROUT.
        RetVal = ProtPI_ClosePort(CShort(ComPort), COMM, ERROUTTMP)
        ExVal = CInt(RetVal)

    End Function

    'Routine dedicated to Wrapper Class
    Public Sub InsLogForWrapperClass(ByVal msg As String, ByVal LogLevelInfo As Boolean)
        ' Attached to ModGenSft.OnInsLogForWrapperClass by InitClassWrapper, it turns module log
        ' calls into this instance's OnInsLog event.
        RaiseEvent OnInsLog(msg, LogLevelInfo)
    End Sub

    'Routine dedicated to Wrapper Class
    Public Sub NotifyModCommWrapperClass(ByVal MsgId As enuMsgId, ByVal Value As Integer, ByVal MaxValue As Integer)
        ' Serves both ModComm.NotifyModComm and ModGenSft.NotifyModGen, so the host sees progress
        ' from both modules and from this class through one Notify event.
        RaiseEvent Notify(MsgId, Value, MaxValue)
    End Sub

    'Force abortion
    Public Shared Sub ForceAbort()
        ' Shared and instance-free: it sets the module flag that FireCmdDWNWrapper clears at start
        ' and SendFPGA checks after each block, so it affects whichever run is active.
        ModGenSft.glAbort = True
    End Sub

End Class
