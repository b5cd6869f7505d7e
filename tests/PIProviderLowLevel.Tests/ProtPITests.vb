Imports System.IO.Ports
Imports PIProviderLowLevel
Imports TestSupport

''' <summary>
''' The PI frame protocol of ModProtPI on a serial pseudo-terminal: the test plays the device on
''' the other end of the line.
''' </summary>
Public Class ProtPITests
    Implements IDisposable

    Private ReadOnly _line As New PtyPair("COM7")
    ''' <summary>
    ''' _port is the end handed to ModProtPI as its serial line; _device is the peer end, so bytes
    ''' written on one are read on the other.
    ''' </summary>
    Private ReadOnly _port As SerialPort
    Private ReadOnly _device As SerialPort

    Public Sub New()
        _port = PtyPair.Open(_line.PortPath)
        _device = PtyPair.Open(_line.PeerPath)
        ' ModProtPI and ModGenSft keep these settings in shared module state, so every test resets
        ' them; with three tries, a run of NACKs ends after three frames.
        ModProtPI.glcRetry4Cmd = 3
        ModGenSft.glAbort = False
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _port.Close()
        _device.Close()
        _line.Dispose()
    End Sub

    ''' <summary>SOH CMD [STX arg1 | US arg2 ...] DC2, each argument byte +0x80, then the checksum.</summary>
    Private Shared Function Frame(cmd As Byte, ParamArray args As Byte()()) As Byte()
        ' Example with no arguments: SOH 0x01, CMD 0x65 and DC2 0x12 sum to 0x78, so the checksum
        ' nibbles 0,0,7,8 go out as 0x80 0x80 0x87 0x88, then EOT 0x04.
        Dim body As New List(Of Byte) From {&H1, cmd}
        For i = 0 To args.Length - 1
            ' The first argument opens with STX, every later one with US.
            body.Add(If(i = 0, CByte(&H2), CByte(&H1F)))
            ' CByte throws OverflowException for a byte of 0x80 or more, so arguments given here
            ' must stay below 0x80.
            body.AddRange(args(i).Select(Function(b) CByte(b + &H80)))
        Next
        body.Add(&H12)
        ' The checksum covers every byte from SOH through DC2 and keeps only the low 16 bits.
        Dim sum = body.Sum(Function(b) CInt(b)) And &HFFFF
        ' Four nibbles, high to low, each carrying the same 0x80 offset as the argument bytes.
        For shift = 12 To 0 Step -4
            body.Add(CByte(((sum >> shift) And &HF) + &H80))
        Next
        body.Add(&H4)
        Return body.ToArray()
    End Function

    ''' <summary>Runs ProtPI_SendCMD while the device reads each frame and gives the next answer.</summary>
    Private Function SendWithAnswers(cmd As Byte, args As Byte()(), answers As Byte(), ByRef err As String, Optional pausa As Integer = 1) As Tuple(Of Integer, List(Of Byte()))
        ' Filled on the device task and read only after the wait below.
        Dim seen As New List(Of Byte())
        Dim device = Threading.Tasks.Task.Run(
            Sub()
                ' One reply per frame: the device reads up to EOT, records that frame, then writes
                ' one answer byte, so the length of answers also sets how many sends the test
                ' expects.
                For Each answer In answers
                    seen.Add(PtyPair.ReadUntil(_device, &H4))
                    _device.Write(New Byte() {answer}, 0, 1)
                Next
            End Sub)
        ' ProtPI_SendCMD takes five argument slots; unused ones stay Nothing and args.Length says
        ' how many are real. More than five arguments would make CopyTo throw.
        Dim a = New Byte()() {Nothing, Nothing, Nothing, Nothing, Nothing}
        args.CopyTo(a, 0)
        Dim buffOut As Byte() = Nothing
        Dim result = ModProtPI.ProtPI_SendCMD(cmd, a(0), a(1), a(2), a(3), a(4), args.Length, buffOut, _port, err, -1, pausa)
        ' Waits at most ten seconds for the device side; the outcome of the wait is not checked.
        device.Wait(10000)
        Return Tuple.Create(result, seen)
    End Function

    <Fact>
    Public Sub SendCMD_PutsTheFrameOnTheLineAndTakesTheAck()
        Dim args = New Byte()() {New Byte() {0, 0, 0, 1}, New Byte() {&H7F, 2}}
        Dim err As String = ""
        Dim r = SendWithAnswers(&H25, args, New Byte() {&H6}, err)
        ' -1 is the result for an acknowledged command.
        Assert.Equal(-1, r.Item1)
        Assert.Equal(Frame(&H25, args), r.Item2.Single())
        Dim noArgs = New Byte()() {}
        r = SendWithAnswers(&H65, noArgs, New Byte() {&H6}, err)
        Assert.Equal(New Byte() {&H1, &H65, &H12, &H80, &H80, &H87, &H88, &H4}, r.Item2.Single())
    End Sub

    <Fact>
    Public Sub SendCMD_ResendsOnNackAndDc1AndGivesUpWithTwo()
        Dim err As String = ""
        ' DC1 makes the port send the identical frame again, and the ACK that follows ends the
        ' call with -1.
        Dim r = SendWithAnswers(&H65, New Byte()() {}, New Byte() {&H11, &H6}, err)
        Assert.Equal(-1, r.Item1)
        Assert.Equal(2, r.Item2.Count)
        Assert.Equal(r.Item2(0), r.Item2(1))

        ' Three NACKs use up the three tries set in the constructor, so the result is 2 and err
        ' gets the message.
        r = SendWithAnswers(&H65, New Byte()() {}, New Byte() {&H15, &H15, &H15}, err)
        Assert.Equal(2, r.Item1)
        Assert.Equal(3, r.Item2.Count)
        Assert.Equal("Cannot send command to device", err)

        ' A stray byte ahead of the NACK, then the ACK of the resend.
        _device.Write(New Byte() {0}, 0, 1)
        r = SendWithAnswers(&H65, New Byte()() {}, New Byte() {&H15, &H6}, err)
        Assert.Equal(-1, r.Item1)
        Assert.Equal(2, r.Item2.Count)
    End Sub

    <Fact>
    Public Sub SendCMD_RefusesAnArgumentByteThatDoesNotFitTheOffset()
        Dim err As String = ""
        Dim a1 = New Byte() {&H80}
        Dim buffOut As Byte() = Nothing
        ' 0x80 cannot carry the 0x80 offset in one byte, so the call returns 0 before writing
        ' anything, which BytesToRead confirms.
        Dim result = ModProtPI.ProtPI_SendCMD(&H25, a1, Nothing, Nothing, Nothing, Nothing, 1, buffOut, _port, err, -1, 1)
        Assert.Equal(0, result)
        Assert.StartsWith("ProtPI_SendCMD error", err)
        Assert.Equal(0, _device.BytesToRead)
    End Sub

    <Fact>
    Public Sub WaitCMD_TakesTheDeviceFrameApartAndAcksIt()
        ' ProtPI_WaitCMD strips the 0x80 offset from each of the three arguments, then answers
        ' with ACK.
        Dim frameIn = Frame(&HA5, New Byte() {0, 0, &HA, 1}, New Byte() {0, 0, 1, 2}, New Byte() {3, 4, 5, 6})
        _device.Write(frameIn, 0, frameIn.Length)
        Dim a1, a2, a3, a4, a5, buffOut As Byte()
        Dim numArg As Integer
        Dim err As String = ""
        Dim ok = ModProtPI.ProtPI_WaitCMD(&HA5, a1, a2, a3, a4, a5, numArg, buffOut, _port, err)
        Assert.True(ok, err)
        Assert.Equal(3, numArg)
        Assert.Equal(New Byte() {0, 0, &HA, 1}, a1)
        Assert.Equal(New Byte() {0, 0, 1, 2}, a2)
        Assert.Equal(New Byte() {3, 4, 5, 6}, a3)
        Assert.Equal(New Byte() {&H6}, PtyPair.ReadUntil(_device, &H6))
    End Sub

    <Fact>
    Public Sub WaitCMD_PassesOverAnotherFrameAndTakesTheAwaitedOneAheadOfTheNext()
        Dim other = Frame(&HA6, New Byte() {0, 0, 0, 1}, New Byte() {0, 0, 0, 2})
        ' SOH and CMD of a next frame follow the awaited one; those two bytes must come back in
        ' buffOut.
        Dim awaited = Frame(&HA5, New Byte() {0, 0, &HA, 1}).Concat(New Byte() {&H1, &HA5}).ToArray()
        _device.Write(other, 0, other.Length)
        ' The device sends the awaited frame only after an ACK, so this passes only if the
        ' unwanted 0xA6 frame is acked too.
        Dim device = Threading.Tasks.Task.Run(
            Sub()
                PtyPair.ReadUntil(_device, &H6)
                _device.Write(awaited, 0, awaited.Length)
            End Sub)
        Dim a1, a2, a3, a4, a5, buffOut As Byte()
        Dim numArg As Integer
        Dim err As String = ""
        Dim ok = ModProtPI.ProtPI_WaitCMD(&HA5, a1, a2, a3, a4, a5, numArg, buffOut, _port, err)
        device.Wait(10000)
        Assert.True(ok, err)
        Assert.Equal(1, numArg)
        Assert.Equal(New Byte() {0, 0, &HA, 1}, a1)
        Assert.Equal(New Byte() {&H1, &HA5}, buffOut)
    End Sub

    <Fact>
    Public Sub WaitCMD_NacksAFrameWithABadChecksum()
        Dim frameIn = Frame(&HA5, New Byte() {0, 0, &HA, 1})
        ' Flips the low bit of the last checksum byte, just ahead of EOT, so the sum no longer
        ' matches.
        frameIn(frameIn.Length - 2) = CByte(frameIn(frameIn.Length - 2) Xor 1)
        _device.Write(frameIn, 0, frameIn.Length)
        Dim a1, a2, a3, a4, a5, buffOut As Byte()
        Dim numArg As Integer
        Dim err As String = ""
        Assert.False(ModProtPI.ProtPI_WaitCMD(&HA5, a1, a2, a3, a4, a5, numArg, buffOut, _port, err))
        Assert.StartsWith("ProtPI_WaitCMD error", err)
        ' A bad frame gets a NACK, 0x15, in place of the ACK.
        Assert.Equal(New Byte() {&H15}, PtyPair.ReadUntil(_device, &H15))
    End Sub

End Class
