' Example: drives a reader through ASI4API. Usage: RFScanExample.exe PORT
Imports RFScan

Module Program
    Sub Main(ByVal args() As String)
        Dim reader As New ASI4API()
        Dim status As Integer

        ' Set before Open, so PrintPacket sees every frame from the first command on.
        reader.OnIOPacket = AddressOf PrintPacket
        ' The port name is the first argument; run with none, args(0) throws
        ' IndexOutOfRangeException.
        If Not reader.Open(args(0)) Then
            Console.WriteLine("cannot open " & args(0))
            Return
        End If

        Dim version As String = "", versionDate As String = ""
        status = reader.GetVersion(version, versionDate)
        If status = 0 Then
            Console.WriteLine("version " & version & " of " & versionDate)
        Else
            Console.WriteLine("GetVersion: " & ASI4API.GetStatusMessage(status))
        End If

        Dim mode As ASI4API.ModeType, flag As ASI4API.ModeFlag
        status = reader.GetMode(mode, flag)
        If status = 0 Then
            Console.WriteLine("mode " & mode.ToString() & ", flag " & flag.ToString())
        Else
            Console.WriteLine("GetMode: " & ASI4API.GetStatusMessage(status))
        End If

        Dim count As Byte
        Dim uids() As Long = Nothing
        status = reader.Inventory2(count)
        ' GetUIDs is asked only after a successful inventory found at least one tag; the
        ' ReaderStandIn module answers a count of zero with NAK.
        If status = 0 And count > 0 Then status = reader.GetUIDs(0, count, uids)
        If status <> 0 Then
            Console.WriteLine("Inventory2/GetUIDs: " & ASI4API.GetStatusMessage(status))
            ' Zeroing count keeps the loop below from indexing uids, which may still be Nothing.
            count = 0
        End If
        Console.WriteLine(count & " tag(s)")

        ' count - 1 is an Integer, so with no tags the bound is -1 and the loop does not run.
        For i = 0 To count - 1
            Dim blocks() As Byte = Nothing
            ' ReadMultiBlock takes the UID as UInt64: the same 64 bits as the Long from GetUIDs.
            Dim uid = BitConverter.ToUInt64(BitConverter.GetBytes(uids(i)), 0)
            ' Reads blocks 0 to 3 of the tag whose UID is passed.
            status = reader.ReadMultiBlock(0, 4, blocks, uid, ASI4API.OptionFlag.UID_DIRECT)
            If status = 0 Then
                Console.WriteLine(reader.UID2Hex(uids(i)) & ": " & String.Join(" ", blocks.Select(Function(b) ASI4API.ByteToHex(b))))
            Else
                Console.WriteLine(reader.UID2Hex(uids(i)) & ": " & ASI4API.GetStatusMessage(status))
            End If
        Next

        reader.Close()
    End Sub

    Sub PrintPacket(ByVal type As ASI4API.PacketType, ByVal packet As Byte(), ByVal size As Integer, ByVal status As Integer, ByVal time As DateTime)
        ' Only the first size bytes of packet belong to the frame.
        Dim frame = String.Join(" ", packet.Take(size).Select(Function(b) ASI4API.ByteToHex(b)))
        If type = ASI4API.PacketType.TX_PACKET Then
            ' The name is built from the request's command byte and its first data byte.
            Console.WriteLine("TX " & ASI4API.GetCommandName(packet(ASI4API.Response_Index.CMD), packet(ASI4API.Response_Index.DATA)) & ": " & frame)
        Else
            Console.WriteLine("RX " & frame)
        End If
    End Sub
End Module
