Imports System.IO.Ports
Imports RFScan
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Through ASI4API against the reader stand-in that tests/run starts with the tags
' E004010000000001 and E0040100000000A2, on the port in READER_PORT.
Public Class ASI4APIStandInTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit makes a new instance for every test, so each test opens its own ASI4API here and
    ''' closes it in Dispose. Modes, RF power, I/O values and tag memory live on in the one
    ''' ReaderStandIn process from test to test, and the assembly runs tests one at a time so their
    ''' requests do not interleave.
    ''' </summary>
    Private ReadOnly reader As New ASI4API()
    ''' <summary>
    ''' These literals exceed Long.MaxValue, so VB keeps them as negative Longs with the same 64
    ''' bits; Unsigned turns them back into ULong for the calls that take one.
    ''' </summary>
    Private ReadOnly uids() As Long = {&HE004010000000001, &HE0040100000000A2}

    Public Sub New()
        ' Every test here fails at once if the port named in READER_PORT cannot be opened.
        Assert.True(reader.Open(Environment.GetEnvironmentVariable("READER_PORT")))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        reader.Close()
    End Sub

    Private Shared Function Unsigned(ByVal uid As Long) As ULong
        ' Copies the bits rather than converting the value, since CULng would overflow on these
        ' negative Longs.
        Return BitConverter.ToUInt64(BitConverter.GetBytes(uid), 0)
    End Function

    <Fact>
    Public Sub OpenAndCloseThePort()
        Assert.True(reader.IsOpen)
        Assert.True(reader.Close())
        Assert.False(reader.IsOpen)
        ' A port that does not exist is reported as False, not as an exception.
        Assert.False(reader.Open("/nonexistent/port"))
    End Sub

    <Fact>
    Public Sub ThePacketMonitorSeesEachFrameSentAndReceived()
        Dim frames As New List(Of String)
        reader.OnIOPacket = Sub(type, packet, size, status, time)
                                ' Both frame kinds start with STX and address; byte 2 is the
                                ' command in a request and the status in a reply (0x30 for ACK
                                ' from ReaderStandIn), and byte 4 is the first data byte.
                                Dim name = If(type = ASI4API.PacketType.TX_PACKET, ASI4API.GetCommandName(packet(2), packet(4)), ASI4API.ByteToHex(packet(2)))
                                frames.Add(type.ToString() & " " & name & " " & size)
                            End Sub
        Dim version As String = "", versionDate As String = ""
        Assert.Equal(0, reader.GetVersion(version, versionDate))
        ' Each size is 4 header bytes, the data and 3 trailer bytes: the request has 2 data bytes
        ' (4 + 2 + 3 = 9), and the reply echoes 0x90 and then adds 9 ASCII bytes of version and
        ' date (4 + 10 + 3 = 17).
        Assert.Equal({"TX_PACKET 4F(90):ROMバージョン取得 9", "RX_PACKET 30 17"}, frames)
    End Sub

    <Fact>
    Public Sub GetVersionReadsTheVersionAndItsDate()
        Dim version As String = "", versionDate As String = ""
        Assert.Equal(0, reader.GetVersion(version, versionDate))
        ' ReaderStandIn sends the two strings run together, so these results show where GetVersion
        ' splits them.
        Assert.Equal("1.0", version)
        Assert.Equal("261201", versionDate)
    End Sub

    <Fact>
    Public Sub GetModeReturnsWhatSetModeSet()
        Dim mode As ASI4API.ModeType, flag As ASI4API.ModeFlag
        ' ReaderStandIn keeps the mode and flag bytes from the last SetMode and hands them back to
        ' GetMode.
        Assert.Equal(0, reader.SetMode(ASI4API.ModeType.INVENTORY, ASI4API.ModeFlag.RF_CONTINUE))
        Assert.Equal(0, reader.GetMode(mode, flag))
        Assert.Equal(ASI4API.ModeType.INVENTORY, mode)
        Assert.Equal(ASI4API.ModeFlag.RF_CONTINUE, flag)
        ' Called without a flag, SetMode sends one that GetMode reads back as NORMAL_POWER.
        Assert.Equal(0, reader.SetMode(ASI4API.ModeType.COMMAND))
        Assert.Equal(0, reader.GetMode(mode, flag))
        Assert.Equal(ASI4API.ModeType.COMMAND, mode)
        Assert.Equal(ASI4API.ModeFlag.NORMAL_POWER, flag)
    End Sub

    <Fact>
    Public Sub InventoryFindsTheFirstTagOnlyWhileRFIsOn()
        Dim uid As ULong
        ' ReaderStandIn NAKs Inventory while RF is off, and ASI4API reports this as STS_ERR. RF is
        ' switched back on so that later tests find tags.
        Assert.Equal(0, reader.SetRFPower(False))
        Assert.Equal(ASI4API.AsiStatus.STS_ERR, reader.Inventory(uid))
        Assert.Equal(0, reader.SetRFPower(True))
        Assert.Equal(0, reader.Inventory(uid))
        ' Inventory returns only the first tag, and UID2Hex writes it with the most significant
        ' digit first.
        Assert.Equal("E004010000000001", reader.UID2Hex(uid))
    End Sub

    <Fact>
    Public Sub IOControlsGetModeReturnsTheValueSetBefore()
        ' ReaderStandIn stores the value from a set mode and echoes it for the matching get mode,
        ' so 0x5A comes back even though value was cleared.
        Dim value As Byte = &H5A
        Assert.Equal(0, reader.IOControl(ASI4API.IOMode.SetIOValue, value))
        value = 0
        Assert.Equal(0, reader.IOControl(ASI4API.IOMode.GetIOValue, value))
        Assert.Equal(&H5A, value)
    End Sub

    <Theory>
    <InlineData(1, 2, &HE)>
    <InlineData(2, 6, &HD)>
    <InlineData(20, 20, 20)>
    Public Sub SelectAntennaSendsTheChannelsCode(ByVal antennas As Integer, ByVal channel As Integer, ByVal code As Byte)
        Dim value As Byte
        Select Case antennas
            Case 1
                reader.SelectAntenna(channel)
            Case 2
                reader.SelectAntenna2(channel)
            Case 20
                reader.SelectAntenna20(channel)
        End Select
        ' SelectAntenna20 leaves its code in the in/out setting and the other two leave theirs in
        ' the I/O value, so the readback mode follows the antenna count. For example,
        ' SelectAntenna(2) must leave 0x0E.
        Dim getMode = If(antennas = 20, ASI4API.IOMode.GetInOut, ASI4API.IOMode.GetIOValue)
        Assert.Equal(0, reader.IOControl(getMode, value))
        Assert.Equal(code, value)
    End Sub

    <Fact>
    Public Sub Inventory2AndGetUIDsListEveryTag()
        Dim count As Byte
        Dim found() As Long = Nothing
        ' The count is ReaderStandIn's number of tags.
        Assert.Equal(0, reader.Inventory2(count))
        Assert.Equal(2, count)
        Assert.Equal(0, reader.GetUIDs(0, count, found))
        ' Only the first two entries of found are compared.
        Assert.Equal(uids, found.Take(2))
        Assert.Equal(0, reader.GetUIDs(1, 1, found))
        Assert.Equal(uids(1), found(0))
        ' Start 1 plus count 2 runs past the two tags, so ReaderStandIn NAKs and the call returns
        ' STS_ERR.
        Assert.Equal(ASI4API.AsiStatus.STS_ERR, reader.GetUIDs(1, 2, found))
    End Sub

    <Fact>
    Public Sub ReadSingleAndMultiBlockReadBackExactlyWhatWasWrittenByUID()
        Dim data() As Byte = Nothing
        ' ReaderStandIn matches request bytes against the UID least significant byte first, so
        ' these writes reach the second tag only if ASI4API sends the UID in that order.
        Assert.Equal(0, reader.WriteSingleBlock(4, {1, 2, 3, 4}, Unsigned(uids(1))))
        Assert.Equal(0, reader.WriteSingleBlock(5, {5, 6, 7, 8}, Unsigned(uids(1))))
        ' ReadSingleBlock takes the UID as a Long, while the write calls take a ULong.
        Assert.Equal(0, reader.ReadSingleBlock(5, data, uids(1), ASI4API.OptionFlag.UID_DIRECT))
        Assert.Equal({5, 6, 7, 8}, data)
        ' Blocks 4 and 5, 4 bytes each, come back as one 8-byte array.
        Assert.Equal(0, reader.ReadMultiBlock(4, 2, data, Unsigned(uids(1)), ASI4API.OptionFlag.UID_DIRECT))
        Assert.Equal({1, 2, 3, 4, 5, 6, 7, 8}, data)
    End Sub

    <Fact>
    Public Sub WriteSingleBlockWithoutAUIDWritesTheFirstTagAndWithOneThatTag()
        Dim data() As Byte = Nothing
        ' With no UID, the request's UID flag is clear and ReaderStandIn writes to the first tag.
        Assert.Equal(0, reader.WriteSingleBlock(7, {9, 9, 9, 9}))
        Assert.Equal(0, reader.WriteSingleBlock(7, {6, 6, 6, 6}, Unsigned(uids(1))))
        Assert.Equal(0, reader.ReadSingleBlock(7, data, uids(0), ASI4API.OptionFlag.UID_DIRECT))
        Assert.Equal({9, 9, 9, 9}, data)
        ' A read with no UID also goes to the first tag.
        Assert.Equal(0, reader.ReadSingleBlock(7, data))
        Assert.Equal({9, 9, 9, 9}, data)
        Assert.Equal(0, reader.ReadSingleBlock(7, data, uids(1), ASI4API.OptionFlag.UID_DIRECT))
        Assert.Equal({6, 6, 6, 6}, data)
        ' ReaderStandIn holds blocks 0 to 27, so block 28 is NAKed and the call returns STS_ERR.
        Assert.Equal(ASI4API.AsiStatus.STS_ERR, reader.WriteSingleBlock(28, {1, 1, 1, 1}))
        ' No tag has UID 0x1234, so the read is NAKed.
        Assert.Equal(ASI4API.AsiStatus.STS_ERR, reader.ReadSingleBlock(0, data, &H1234, ASI4API.OptionFlag.UID_DIRECT))
    End Sub

    <Fact>
    Public Sub WriteAFIAndDSFIDReachOnlyATagInTheField()
        Assert.Equal(0, reader.WriteAFI(&H1, Unsigned(uids(1))))
        ' With no UID, the DSFID goes to the first tag.
        Assert.Equal(0, reader.WriteDSFID(&H2))
        Assert.Equal(ASI4API.AsiStatus.STS_ERR, reader.WriteAFI(&H1, &H1234UL))
        Assert.Equal(ASI4API.AsiStatus.STS_ERR, reader.WriteDSFID(&H2, &H1234UL))
    End Sub

    <Fact>
    Public Sub RecvPacketRefusesANakReply()
        ' ReaderStandIn has no answer for command 0x42 and replies NAK. SendPacket still succeeds,
        ' and the NAK shows only in RecvPacket's status.
        Assert.True(reader.SendPacket(&H42, 0, 1, {&H1}))
        Assert.Equal(ASI4API.AsiStatus.STS_RCV_NAK, reader.RecvPacket())
    End Sub

    <Fact>
    Public Sub GetStatusMessageNamesDeviceAndLibraryCodes()
        Assert.Equal("UID無し", ASI4API.GetStatusMessage(ASI4API.AsiStatus.STS_NO_UID))
        Assert.Equal("ポートがオープンされていません", ASI4API.GetStatusMessage(ASI4API.AsiStatus.STS_PORT_NOTOPEN))
        Assert.Equal("不明なエラー", ASI4API.GetStatusMessage(ASI4API.AsiStatus.STS_RCV_NAK))
    End Sub
End Class

' The test plays the reader's side itself on a second pseudo-terminal pair, for faults that the
' stand-in does not produce.
Public Class ASI4APIFrameTests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets its own temporary folder to hold socat's links to the two pseudo-terminal
    ''' ends.
    ''' </summary>
    Private ReadOnly folder As String = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())).FullName
    ''' <summary>
    ''' Needs socat on the PATH; raw with echo off passes bytes through unchanged and does not send
    ''' them back.
    ''' </summary>
    Private ReadOnly socat As Process = Process.Start("socat", "pty,raw,echo=0,link=" & folder & "/port pty,raw,echo=0,link=" & folder & "/peer")
    Private ReadOnly reader As New ASI4API()
    Private ReadOnly peer As SerialPort

    Public Sub New()
        ' socat creates the links after it starts, so the constructor polls every 50 ms until both
        ' exist.
        While Not (IO.File.Exists(folder & "/port") And IO.File.Exists(folder & "/peer"))
            Threading.Thread.Sleep(50)
        End While
        ' With a 2-second read timeout, PeerReads throws instead of waiting when too few bytes
        ' arrive.
        peer = New SerialPort(folder & "/peer", 38400) With {.ReadTimeout = 2000}
        peer.Open()
        Assert.True(reader.Open(folder & "/port"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The ports close before socat is killed, and then the folder and its links are deleted.
        reader.Close()
        peer.Close()
        socat.Kill()
        socat.WaitForExit()
        IO.Directory.Delete(folder, True)
    End Sub

    Private Function PeerReads(ByVal count As Integer) As Byte()
        Dim frame(count - 1) As Byte
        Dim done = 0
        While done < count
            ' Read may return fewer bytes than asked, so the loop keeps reading until count bytes
            ' have arrived.
            done += peer.Read(frame, done, count - done)
        End While
        Return frame
    End Function

    <Fact>
    Public Sub SendPacketFramesTheDataWithItsSum()
        Assert.True(reader.SendPacket(&H4F, 0, 2, {&H90, &H1}))
        ' SUM is the low byte of STX through ETX: 02 + 00 + 4F + 02 + 90 + 01 + 03 = 0xE7.
        Assert.Equal(New Byte() {&H2, &H0, &H4F, &H2, &H90, &H1, &H3, &HE7, &HD}, PeerReads(9))
        Assert.True(reader.SendPacket(&H4F, 0, 0, Nothing))
        ' With no data, LEN is 0 and SUM is 02 + 00 + 4F + 00 + 03 = 0x54.
        Assert.Equal(New Byte() {&H2, &H0, &H4F, &H0, &H3, &H54, &HD}, PeerReads(7))
    End Sub

    <Fact>
    Public Sub RecvPacketRefusesAWrongSumAndTimesOutWithNoReply()
        ' The correct SUM is 02 + 00 + 30 + 01 + 90 + 03 = 0xC6, so 0xC5 gives STS_SUM_ERR.
        peer.Write({&H2, &H0, &H30, &H1, &H90, &H3, &HC5, &HD}, 0, 8)
        Assert.Equal(ASI4API.AsiStatus.STS_SUM_ERR, reader.RecvPacket())
        ' Nothing more has been sent, so this call times out.
        Assert.Equal(ASI4API.AsiStatus.STS_TIME_OUT, reader.RecvPacket(100))
        peer.Write({&H2, &H0, &H30, &H1, &H90, &H3, &HC6, &HD}, 0, 8)
        ' The good frame yields 1, its data length.
        Assert.Equal(1, reader.RecvPacket())
    End Sub

    <Fact>
    Public Sub GetUIDsReadsCountTimesEightBytesWhateverTheLenByteSays()
        ' 32 UIDs make 257 data bytes, more than LEN can hold.
        Dim reply As New List(Of Byte) From {&H2, &H0, &H30, CByte(257 And &HFF), &H54}
        For i = 1 To 32
            ' Each UID is a little-endian 8-byte Long. The 32 of them plus the echoed 0x54 make
            ' 257 data bytes, and LEN is left as 257 And 0xFF = 1.
            reply.AddRange(BitConverter.GetBytes(CLng(i)))
        Next
        reply.Add(&H3)
        reply.Add(CByte(reply.Sum(Function(b) CInt(b)) And &HFF))
        reply.Add(&HD)
        ' The reply is queued before GetUIDs sends its request, and the peer never reads that
        ' request.
        peer.Write(reply.ToArray(), 0, reply.Count)
        Dim found() As Long = Nothing
        ' GetUIDs has to read 32 × 8 bytes, not the 1 byte that LEN announces.
        Assert.Equal(0, reader.GetUIDs(0, 32, found))
        ' Only the first 32 entries of found are compared.
        Assert.Equal(Enumerable.Range(1, 32).Select(Function(i) CLng(i)), found.Take(32))
    End Sub
End Class
