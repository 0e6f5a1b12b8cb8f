' Stand-in for the RFID tag reader that ASI4API drives; this machine has no reader. It answers
' request frames on one end of a pseudo-terminal pair, with the tags given on its command line.
' Usage: mono ReaderStandIn.exe PORT [UID ...], each UID 16 hex digits, most significant first.
Imports System.IO.Ports

Module ReaderStandIn
    Const STX As Byte = &H2
    Const ETX As Byte = &H3
    Const CR As Byte = &HD
    Const ACK As Byte = &H30
    Const NAK As Byte = &H31
    Const BLOCK_COUNT As Integer = 28
    Const BLOCK_SIZE As Integer = 4

    Class Tag
        Public Uid As Byte()    ' as on the wire, least significant first
        Public Memory(BLOCK_COUNT * BLOCK_SIZE - 1) As Byte
        Public Afi As Byte
        Public Dsfid As Byte
    End Class

    ' Where the UID flag byte sits in each request that addresses one tag.
    ReadOnly uidFlagAt As New Dictionary(Of Byte, Integer) From {{&H20, 2}, {&H23, 3}, {&H21, 6}, {&H27, 2}, {&H29, 2}}

    Dim port As SerialPort
    Dim tags As New List(Of Tag)
    Dim mode As Byte
    Dim modeFlag As Byte
    Dim rfOn As Boolean = True
    Dim ioValues(1) As Byte     ' 0: in/out setting, 1: I/O value

    Sub Main(ByVal args() As String)
        For Each hexUid In args.Skip(1)
            tags.Add(New Tag With {.Uid = BitConverter.GetBytes(Convert.ToUInt64(hexUid, 16))})
        Next
        port = New SerialPort(args(0), 38400, Parity.None, 8, StopBits.One)
        port.Open()
        Console.WriteLine("reader stand-in on " & args(0) & " with " & tags.Count & " tag(s)")
        Do
            ' STX addr cmd LEN data... ETX SUM CR
            Do
            Loop Until port.ReadByte() = STX
            Dim addr = ReadBytes(1)(0)
            Dim cmd = ReadBytes(1)(0)
            Dim req = ReadBytes(ReadBytes(1)(0))
            ReadBytes(3)
            Dim data As IEnumerable(Of Byte) = Nothing
            Try
                data = Answer(cmd, req)
            Catch ex As Exception
            End Try
            If data Is Nothing Then
                Reply(addr, NAK, req.Take(1))
            Else
                Reply(addr, ACK, req.Take(1).Concat(data))
            End If
        Loop
    End Sub

    Function ReadBytes(ByVal count As Integer) As Byte()
        Dim buffer(count - 1) As Byte
        Dim done = 0
        While done < count
            done += port.Read(buffer, done, count - done)
        End While
        Return buffer
    End Function

    ' Reply data byte 0 repeats the request's first data byte; SUM is the low byte of STX..ETX.
    Sub Reply(ByVal addr As Byte, ByVal status As Byte, ByVal data As IEnumerable(Of Byte))
        Dim frame As New List(Of Byte) From {STX, addr, status, CByte(data.Count And &HFF)}
        frame.AddRange(data)
        frame.Add(ETX)
        frame.Add(CByte(frame.Sum(Function(b) CInt(b)) And &HFF))
        frame.Add(CR)
        port.Write(frame.ToArray(), 0, frame.Count)
    End Sub

    ' The reply's data from byte 1 on, or Nothing for NAK.
    Function Answer(ByVal cmd As Byte, ByVal req() As Byte) As IEnumerable(Of Byte)
        Select Case cmd
            Case &H4F
                Select Case req(0)
                    Case &H90   ' version, then date
                        Return Text.Encoding.ASCII.GetBytes("1.0" & "261201")
                    Case &H0
                        Return {mode, 0, modeFlag, 0, 0, 0}
                    Case &H54   ' GetUIDs: start, count
                        If req(2) = 0 Or req(1) + req(2) > tags.Count Then Return Nothing
                        Return tags.Skip(req(1)).Take(req(2)).SelectMany(Function(t) t.Uid)
                End Select
            Case &H4E
                Select Case req(0)
                    Case &H0
                        mode = req(1)
                        modeFlag = req(3)
                        Return {}
                    Case &H9E
                        rfOn = req(1) <> 0
                        Return {}
                End Select
            Case &H75   ' IOControl: even modes set, odd modes get; the kept value comes back
                If req(0) > 3 Then Return Nothing
                If req(0) Mod 2 = 0 Then ioValues(req(0) \ 2) = req(1)
                Return {ioValues(req(0) \ 2)}
            Case &H78
                Return TagCommand(req)
        End Select
        Return Nothing
    End Function

    Function TagCommand(ByVal req() As Byte) As IEnumerable(Of Byte)
        Select Case req(0)
            Case &H1    ' Inventory: count, then the first tag's UID
                If Not rfOn Or tags.Count = 0 Then Return Nothing
                Return {CByte(tags.Count)}.Concat(tags(0).Uid)
            Case &HF0
                Return {CByte(tags.Count)}
        End Select
        If Not uidFlagAt.ContainsKey(req(0)) Then Return Nothing
        Dim flagAt = uidFlagAt(req(0))
        Dim tag As Tag
        If (req(flagAt) And 1) = 1 Then
            tag = tags.FirstOrDefault(Function(t) t.Uid.SequenceEqual(req.Skip(flagAt + 1).Take(8)))
        Else
            tag = tags.FirstOrDefault()
        End If
        If tag Is Nothing Then Return Nothing
        Select Case req(0)
            Case &H20
                Return Blocks(tag, req(1), 1)
            Case &H23
                Return Blocks(tag, req(1), req(2))
            Case &H21
                If req(1) >= BLOCK_COUNT Then Return Nothing
                Array.Copy(req, 2, tag.Memory, req(1) * BLOCK_SIZE, BLOCK_SIZE)
            Case &H27
                tag.Afi = req(1)
            Case &H29
                tag.Dsfid = req(1)
        End Select
        Return {}
    End Function

    Function Blocks(ByVal tag As Tag, ByVal first As Integer, ByVal count As Integer) As IEnumerable(Of Byte)
        If first + count > BLOCK_COUNT Then Return Nothing
        Return tag.Memory.Skip(first * BLOCK_SIZE).Take(count * BLOCK_SIZE)
    End Function
End Module
