' Drives an RFID reader controller over a serial port. Each command is framed as STX, address,
' command, length, data, ETX, checksum and CR, written to the port, and answered by one reply
' frame that is read and checked into a shared receive buffer. The public operations (mode,
' version, inventory, block reads and writes, AFI and DSFID writes, IO control, antenna selection)
' build a short request, call SendPacket and then RecvPacket, and pick fields out of m_RecvBuff at
' fixed offsets. Every call reuses the same send buffer, receive buffer, m_RecvLength and m_UIDs,
' so each reply has to be consumed before the next command is sent. Open must succeed before any
' command, and an optional OnIOPacket delegate sees every frame sent and received.
Option Strict Off
Option Explicit On

Imports System.IO.Ports
Imports System.Threading

''' <summary>
''' One instance owns one SerialPort plus one send and one receive buffer, and every command method
''' reuses them in turn; nothing here locks them, so calls are made one at a time.
''' </summary>
Public Class ASI4API


    '***************************************************
    '　★定数定義
    '***************************************************
    Private Const RECIEVE_BUFFER_SIZE As Integer = 1024       '受信バッファサイズ
    ''' <summary>
    ''' SendPacket adds 7 framing bytes around the data. The largest request built in this class is
    ''' 15 bytes (WriteSingleBlock with a UID), so the frame stays well under 256.
    ''' </summary>
    Private Const SEND_BUFFER_SIZE As Integer = 256     '送信バッファサイズ
    ''' <summary>
    ''' Milliseconds. Used as the port ReadTimeout when opening and as the wait for each individual
    ''' read inside RecvPacket, apart from the overall STX wait passed to RecvPacket.
    ''' </summary>
    Private Const DEFAULT_TIMEOUT As Integer = 1000     '標準受信待ちタイムオーバー取得時間
    ''' <summary>
    ''' Every command's optional unitAddress defaults to this value and is sent as the frame's
    ''' address byte.
    ''' </summary>
    Public Const DEFAULT_UNITADDRESS As Integer = 0     '標準リーダ＝０固定でかまいません
    'キャラクタ定義
    Public Const STX As Byte = &H2  '先頭キャラクタ（STX）
    Public Const ETX As Byte = &H3  '終端キャラクタ（ETX）
    Public Const ADDR As Byte = &H0 '標準アドレス
    ''' <summary>
    ''' ACK and NAK arrive in the reply's status position, index 2. RecvPacket turns NAK into
    ''' STS_RCV_NAK, and Inventory accepts a UID only after an ACK.
    ''' </summary>
    Public Const ACK As Byte = &H30      '正常制御コード
    Public Const NAK As Byte = &H31      '異常制御コード
    Public Const DTCT As Byte = &H64    'Inventory応答コード
    Public Const CR As Byte = &HD   '制御コードCR
    Private Const CUSTOM1 As Byte = &HF1    'F1コマンドをチップ固有で使っているケースに対応するため用意（チップ固有で呼び出される）

    ''' <summary>
    ''' Sizes m_UIDs. GetUIDs fills count entries, and count is a Byte (at most 255), so the indexes
    ''' stay inside the 256 slots.
    ''' </summary>
    Public Const MAX_UID As Integer = 256   'SuicaIDを何個分の領域を確保しておくか？

    '***************************************************
    '　★列挙定数 enums
    '***************************************************

    '/// <summary>
    '/// 送信：コマンド定義(Main)
    '/// </summary>
    Private Enum MainCmd As Byte
        ''' <summary>
        ''' GetControl (4F) and SetControl (4E) take a sub-command from SubCmdCtl as the first data
        ''' byte: status or Version for GetControl here, status or RFPower for SetControl, and
        ''' GetUIDs for GetControl.
        ''' </summary>
        GetControl = &H4F 'コントローラー状態取得
        SetControl = &H4E
        ''' <summary>
        ''' Every tag operation is sent under this one command, and the first data byte picks the
        ''' SubCmd15693 operation.
        ''' </summary>
        ISO15693 = &H78 'ISO-15693カード操作
        Buzzer = &H42
        InventoryInterval = &H6F
        ConnectMode = &H70
        InvAndPoll = &H71
        GetIDM = &H72
        FeliCaCMD_1 = &H73
        FeliCaCMD_2 = &H74
        BaudRate = &H7B
        IOControl = &H75
        DoorLock = &HF0           '電気錠操作コマンド
        DoorInfo = &HF1           '電気錠情報取得
    End Enum

    '/// <summary>
    '/// 送信：サブコマンド定義（制御系）
    '/// </summary>
    Private Enum SubCmdCtl As Byte
        ''' <summary>
        ''' Sub-command 00 is the first data byte of both GetMode (under GetControl) and SetMode
        ''' (under SetControl).
        ''' </summary>
        status = &H0  　'コントローラー動作モード取得(MainCMDに従う）
        CurrentUID = &H50     'カレントUID
        GetUIDs = &H54
        RFPower = &H9E
        Version = &H90
    End Enum


    '/// <summary>
    '/// 送信：サブコマンド定義 15693 Commands
    '/// </summary>
    Private Enum SubCmd15693 As Byte
        'TagOperation Command
        Inventory = &H1
        ''' <summary>
        ''' Used only by Inventory2, whose reply is awaited for up to 8000 ms.
        ''' </summary>
        Inventory2 = &HF0
        StayQuiet = &H2
        'Option (defined by TagType)
        ReadSingleBlock = &H20
        WriteSingleBlock = &H21
        LockBlock = &H22
        ReadMultiBlock = &H23
        WriteAFI = &H27
        LockAFI = &H28
        WriteDSFID = &H29
        LockDSFID = &H2A
        GetSystemInfo = &H2B
        GetMBlockSecSt = &H2C

        WriteBytes = &HA1
    End Enum

    'モードリセットコマンド専用
    Public Enum ModeType As Byte
        ''' <summary>
        ''' SetMode sends this value as data byte 1, and GetMode reads it back from the same
        ''' position.
        ''' </summary>
        COMMAND = &H0
        INVENTORY = &H50
    End Enum

    'モードリセットコマンド専用 フラグ
    Public Enum ModeFlag As Byte
        ''' <summary>
        ''' SetMode sends this flag as data byte 3, and GetMode reads it back from index 7.
        ''' </summary>
        NORMAL_POWER = &H0
        LOW_POWER = &H1
        RF_CONTINUE = &H2
    End Enum


    '/// <summary>
    '/// タグ選択・オプション選択
    '/// </summary>
    Public Enum TagType As Byte
        TAG_ISO15693 = &H1
        TAG_FeliCa = &H2
    End Enum

    'インベントリー＆ReadMultiBlock向け2009/5/13
    Public Enum OptionFlag As Integer
        ''' <summary>
        ''' Sent as the option byte of ReadSingleBlock and ReadMultiBlock. Of these bits, only
        ''' UID_DIRECT changes the request, by appending the 8-byte UID.
        ''' </summary>
        UID_DIRECT = &H1
        UID_CURRENT = &H2
        GET_SECURITY = &H10
    End Enum


    '/// <summary>
    '/// アンテナ
    '/// </summary>
    Public Enum AntennaCh As Byte
        ''' <summary>
        ''' SelectAntenna maps Ch1 to Ch4 and SelectAntenna2 maps Ch1 to Ch16. SelectAntenna20 sends
        ''' the channel number itself.
        ''' </summary>
        Ch1 = 1
        Ch2 = 2
        Ch3 = 3
        Ch4 = 4
        Ch5 = 5
        Ch6 = 6
        Ch7 = 7
        Ch8 = 8
        Ch9 = 9
        Ch10 = 10
        Ch11 = 11
        Ch12 = 12
        Ch13 = 13
        Ch14 = 14
        Ch15 = 15
        Ch16 = 16
        Ch17 = 17
        Ch18 = 18
        Ch19 = 19
        Ch20 = 20
    End Enum

    '/// <summary>
    '/// モード
    '/// </summary>
    Private Enum RWFunctionMode As Integer
        COMMAND = &H1
        INVENTORY = &H2
        INVENTORY_LOWPOWER = &H4
        INV_AND_FELICA = &H8
        FELICAPOLLING = &H20
        MODERESET = &H40
        UNKOWN = &H80
    End Enum

    '/// <summary>
    '/// ステータス
    '/// </summary>
    Enum AsiStatus As Integer
        'ライブラリオリジナル
        STS_OK = 0                          '正常終了
        STS_ILLIGAL_OPERATION = -1          '現在の動作モードでは実行できない命令
        STS_ILLIGAL_PACKET = -2             'パケットを正常に分解できない
        STS_PORT_NOTOPEN = -3               'ポートが未オープンのまま実行を試みた
        STS_ILLIGAL_RESPONSE = -4           'ASIチップからの応答を解釈できない
        STS_CANCEL_LOWPOWER = -5              '省電力継続インベントリ動作が解除された
        '内部でのみ有効なコード
        STS_TIME_OUT = -10              '指定された時間内にASIチップからの応答がなかった
        STS_ERR_EXCEPTION = -11             'ExceptionErrが発生してしまった
        STS_SUM_ERR = -12                   'SUMが間違っている
        STS_RCV_NAK = -13                   'ASRからのNAKが返された


        '受信パケット中のステータスバイトを参照
        STS_ILLIGAL_STX = -100 'STX不正(通信失敗)
        STS_ILLIGAL_CMD = -101 'CMDフィールド不正
        STS_ILLIGAL_LEN = -102 'LENフィールドが期待されてデータ数と異なる
        STS_ILLIGAL_ETX = -103 'ETX不正
        STS_ILLIGAL_SUM = -104 'SUM不正
        STS_TIME_OVR = &H2              'タイムオーバーエラー
        STS_RXBUSY_ERR = &H4            '受信タイムオーバーエラー
        ''' <summary>
        ''' Command methods return this positive value (7) for most failures and 0 for success, so
        ''' their results must be compared with 0 rather than tested for being negative.
        ''' </summary>
        STS_ERR = &H7                   'コマンド実行エラー
        STS_ERR_DETECT = &H8            '検出エラー
        STS_ERR_WRITEBYTES = &H9        'タグへの書き込みが不完全
        STS_ANT_PROTECTED = &HA         'アンテナ保護回路作動
        STS_DATANUM_ERR = &H41          'コマンドに誤りがあります
        STS_CMD_ERR = &H44              '未対応コマンド
        STS_MODE_CHNG_ERR = &H46        '動作モード設定エラー
        STS_MODE_ERR = &H47             '動作モードエラー
        STS_CONTINUE_ERR = &H48         '継続受信エラー
        STS_ADRS_ERR = &H49             '指定されたアドレスのデバイスがありません
        STS_IIC_ERR = &H4A              'IICデバイスがビジー状態です
        STS_IIC_SECT_ERR = &H4B         'IICアドレス格納領域がありません
        STS_RDM_BLOCKS_ERR = &H4C       'ReadMultiBlockのBlock数オーバー
        STS_NO_UID = &H4D               '指定されたUIDのSuicaがありません
        STS_UID_POS_ERR = &H4E          'UID取得開始位置の値が限界超えました
        STS_UID_NUM_ERR = &H4F          '取得するUIDの数がオーバー０指定です
        STS_RESPONSE_TIMEOUT = &H100    '受信タイムアウト
    End Enum


    '/// <summary>
    '/// ロジックモデル
    '/// </summary>
    Enum AsiModel As Integer
        CANTOPEN = -1       'オープン失敗
        UNKOWN = 0          '不明
        ASI4000 = 1
        ASI4300 = 2
        ASI4400 = 3
        ASINET = 4
    End Enum


    '/// <summary>
    '/// IO Control Mode
    '/// </summary>
    Public Enum IOMode As Byte
        ''' <summary>
        ''' IOControl sends this as the first data byte. SelectAntenna and SelectAntenna2 use
        ''' SetIOValue, while SelectAntenna20 uses SetInOut.
        ''' </summary>
        SetInOut = &H0
        GetInOut = &H1
        SetIOValue = &H2
        GetIOValue = &H3
    End Enum

    '/// <summary>
    '/// 応答構造体のインデックス
    '/// </summary>
    Public Enum Response_Index As Integer
        ''' <summary>
        ''' Offsets into m_RecvBuff after RecvPacket: 0 is STX, 1 the unit byte, 2 the ACK/NAK
        ''' status, 3 LEN, and data starts at 4. ETX, checksum and CR follow the data.
        ''' </summary>
        UNIT = 1
        CMD = 2
        SIZE = 3
        DATA = 4
    End Enum

    ''' <summary>
    ''' Through CallOnIOPacket, SendPacket reports TX_PACKET and RecvPacket reports RX_PACKET.
    ''' </summary>
    Public Enum PacketType As Byte
        TX_PACKET                           '内部パケット送信イベント
        RX_PACKET                           '内部パケット受信イベント
        RX_INVENTORY_PACKET                 '内部パケットインベントリ受信イベント
        RX_ERROR_PACKET                     '内部エラーパケット受信イベント
        RX_ERROR_RESPONSE                   'ASI，リプライエラー応答受信
        ERR_MSG                             'エラーメッセージ受信
        RX_SOURCE_PACKET
    End Enum

    '内部パケット処理関数（デリゲート）
    Public Delegate Sub IOPacketHandler(ByVal type As PacketType, ByVal baPacket As Byte(), ByVal byPacketSize As Integer, ByVal status As Integer, ByVal pTime As DateTime)

    'デリゲートメソッド
    Private FOnIOPacket As IOPacketHandler = Nothing

    'パケットイベント外部受付用プロパティ
    Public Property OnIOPacket() As IOPacketHandler
        Get
            Return FOnIOPacket
        End Get
        Set(ByVal pHandler As IOPacketHandler)
            FOnIOPacket = pHandler
        End Set
    End Property

    '内部パケットイベント通知
    Private Sub CallOnIOPacket(ByVal type As PacketType, ByVal baPacket As Byte(), ByVal byPacketSize As Integer, ByVal status As Integer)
        ' if anyone is registered at the OnIOPacket-Event, then the registerd function will be called
        If OnIOPacket IsNot Nothing Then
            ' The handler runs synchronously on the calling thread, stamped with Now, before the
            ' send or receive returns. An exception it throws lands in that method's Catch and
            ' turns the call into a failure even though the bytes were already moved.
            OnIOPacket.Invoke(type, baPacket, byPacketSize, status, Now)
        End If
    End Sub

    'シリアルポート関連(To be Prv)
    Private WithEvents m_ComPort As SerialPort

    '内部送受信バッファ
    Private m_RecvBuff(RECIEVE_BUFFER_SIZE - 1) As Byte
    ''' <summary>
    ''' SendPacket builds every outgoing frame here, so its contents change with each command.
    ''' </summary>
    Private m_SendBuff(SEND_BUFFER_SIZE - 1) As Byte

    'UIDsII-CSAM対応専用バッファ
    Dim m_UIDs(MAX_UID - 1) As Long
    ''' <summary>
    ''' Data length of the last reply that passed the checksum and NAK checks. RecvPacket sets it to
    ''' 0 at its start, so after a failed receive GetRecvData hands back nothing.
    ''' </summary>
    Private m_RecvLength As Integer = 0

    ''' <summary>
    ''' Defaults to COM1 at 38400 baud. The port is only constructed here; nothing is opened.
    ''' </summary>
    Public Sub New()
        MyClass.New("COM1")
    End Sub

    ''' <summary>
    ''' Creates the SerialPort with 8 data bits, no parity and one stop bit. The port stays closed
    ''' until Open is called.
    ''' </summary>
    Public Sub New(ByVal portName As String, Optional ByVal baudRate As Integer = 38400)
        '//仮にPort objectを取得
        m_ComPort = New SerialPort(portName, baudRate, Parity.None, 8, StopBits.One)

    End Sub

    '***************************************************
    '　API Level Functions
    '***************************************************
    'ポートオープン
    Public Function Open(ByVal strPortName As String, Optional ByVal nBaudRate As Integer = 38400, Optional ByVal nParity As Parity = Parity.None, Optional ByVal nDataBits As Integer = 8, Optional ByVal nStpBits As Integer = 1, Optional ByVal nFlow As Integer = 0) As Boolean

        ' Any exception below (bad name, busy port, invalid setting) leaves this False, and the
        ' Catch discards the reason.
        open = False

        Try
            '//Open処理中にDriverからTimeoutされて例外Throwされることあり
            m_ComPort.ReadTimeout = DEFAULT_TIMEOUT

            '//既にオープンされていたら、リターン
            If m_ComPort.IsOpen = True Then
                ' A port that is already open returns True without taking the new name, speed,
                ' framing or handshake, so those settings take effect only after Close and Open.
                Return True
            End If

            'ポート設定
            m_ComPort.PortName = strPortName
            m_ComPort.BaudRate = nBaudRate
            m_ComPort.Parity = nParity
            m_ComPort.DataBits = nDataBits
            ' nStpBits is an Integer assigned directly to the StopBits enum, which Option Strict
            ' Off permits; 1 maps to StopBits.One.
            m_ComPort.StopBits = nStpBits

            ' nFlow 0 means no handshaking with DTR raised. Any other value selects RTS/CTS
            ' hardware handshaking.
            If nFlow = 0 Then
                m_ComPort.DtrEnable = True
                m_ComPort.Handshake = 0
            Else
                m_ComPort.Handshake = Handshake.RequestToSend
            End If  '//フロー指定

            ' After opening, the 20 ms pause and both discards run before True is returned, so
            ' leftover bytes are not taken as the first reply.
            m_ComPort.Open()

            '//ポートオープン後は20～50msec待たないと正常動作しないケースあり
            Thread.Sleep(20)

            '//必ずクリアー
            m_ComPort.DiscardInBuffer()
            m_ComPort.DiscardOutBuffer()
            Return True

        Catch exp As Exception

        End Try

    End Function

    ''' <summary>
    ''' Opens with whatever name and speed were set through the constructor or the PortName and
    ''' BaudRate properties, and never changes Handshake. Even when the port is already open, it
    ''' still raises DTR, pauses and clears both buffers.
    ''' </summary>
    Public Function Open() As Boolean
        Open = False

        Try
            '//Open処理中にDriverからTimeoutされて例外Throwされることあり
            m_ComPort.ReadTimeout = DEFAULT_TIMEOUT

            If m_ComPort.IsOpen = False Then
                m_ComPort.Open()
            End If

            m_ComPort.DtrEnable = True

            '//ポートオープン後は20～50msec待たないと正常動作しないケースあり
            Thread.Sleep(20)

            '必ずクリアー
            m_ComPort.DiscardInBuffer()
            m_ComPort.DiscardOutBuffer()
            Return True

        Catch exp As Exception

        End Try

    End Function

    'ポートクロース
    Public Function Close() As Boolean
        ' False only when SerialPort.Close throws. Closing does not reset m_RecvLength, so
        ' GetRecvData still returns the last reply afterwards.
        Close = False

        Try
            m_ComPort.Close()
            Return True

        Catch exp As Exception

        End Try

    End Function

    'COMPORT Write
    Private Function ComPort_Write(ByVal szBuff As Byte(), ByVal nOfs As Integer, ByVal nSize As Integer) As Integer

        ' Returns nSize when the whole write completes, otherwise a negative AsiStatus. SendPacket
        ' compares the result with the frame length it asked to write.
        ComPort_Write = AsiStatus.STS_TIME_OUT        '受信タイムオーバー

        Try
            m_ComPort.Write(szBuff, 0, nSize)
            ComPort_Write = nSize

        Catch tmexp As TimeoutException
            ComPort_Write = AsiStatus.STS_TIME_OUT        '受信タイムオーバー

        Catch exp As Exception
            ComPort_Write = AsiStatus.STS_ERR_EXCEPTION

        End Try

    End Function

    'これからはなるべくComPort_Readを介して読み込みを行う
    Public Function ComPort_Read(ByVal szBuff As Byte(), ByVal nOfs As Integer, ByVal nSize As Integer, Optional ByVal dwTimeout As Integer = DEFAULT_TIMEOUT) As Integer

        Dim nRcvLen As Integer
        Dim nReqLen As Integer
        Dim nDoneLen As Integer

        ' The result is nSize once exactly nSize bytes have landed from szBuff(nOfs) onward;
        ' otherwise it is STS_TIME_OUT or STS_ERR_EXCEPTION, and any partial bytes already in
        ' szBuff are not reported.
        ComPort_Read = AsiStatus.STS_TIME_OUT        '受信タイムオーバー

        nRcvLen = nOfs
        nReqLen = nSize

        Try

            '//規定サイズ読込
            m_ComPort.ReadTimeout = dwTimeout
            Do
                ' SerialPort.Read can return fewer bytes than requested, so the loop keeps reading
                ' into the next free slot until the request is filled. Example: asking for 3 bytes
                ' when 2 arrive first makes a second Read of 1 byte at nOfs + 2.
                nDoneLen = m_ComPort.Read(szBuff, nRcvLen, nReqLen)

                nRcvLen = nRcvLen + nDoneLen
                nReqLen = nReqLen - nDoneLen

                If nReqLen > 0 Then nDoneLen = 0

            Loop While (nReqLen > 0)

            ComPort_Read = nSize

        Catch tmexp As TimeoutException
            ' A timeout in any inner Read gives STS_TIME_OUT, even after some bytes have arrived.
            ' dwTimeout applies to each Read separately, not to the loop as a whole.
            ComPort_Read = AsiStatus.STS_TIME_OUT        '受信タイムオーバー

            'ADD ASI-NET用 10/08のリリース更新
            My.Application.DoEvents()

        Catch exp As Exception
            ComPort_Read = AsiStatus.STS_ERR_EXCEPTION        '例外エラー

        End Try

    End Function

    'ComPort受信バッファー強制クリア
    Public Function ComPort_Clear() As Boolean
        '//2009/03/10 これをコール後戻されたデータをコンソリしてはいけない
        '!!　戻されたデータストリームをコンソリする場合は使ってはならない
        Try
            '//必ずクリアー
            m_ComPort.DiscardInBuffer()
            m_ComPort.DiscardOutBuffer()
            ' Returns False (the Boolean default) when either discard throws, because the Catch
            ' falls through without setting a result.
            Return True

        Catch exp As Exception

        End Try
    End Function


    Public ReadOnly Property IsOpen() As Boolean
        Get
            Return m_ComPort.IsOpen
        End Get
    End Property

    'ポート名称プロパティ
    Public Property PortName() As String
        Get
            Return m_ComPort.PortName
        End Get
        Set(ByVal Value As String)
            ' SerialPort refuses a new PortName while the port is open, so the name must be set
            ' before Open.
            m_ComPort.PortName = Value
        End Set
    End Property

    'ボーレートプロパティ
    Public Property BaudRate() As Integer
        Get
            Return m_ComPort.BaudRate
        End Get
        Set(ByVal Value As Integer)
            ' On an open port, a new speed is applied immediately by SerialPort.
            m_ComPort.BaudRate = Value
        End Set
    End Property


    'パケット送信
    Public Function SendPacket(ByVal bCmd As Byte, ByVal bAddr As Byte, ByVal nLength As Integer, ByVal szData As Byte()) As Boolean
        Dim nIndex, i As Integer
        Dim SUM As Integer


        Try
            ' Frame layout: STX, address, command, LEN, LEN data bytes, ETX, checksum, CR. A
            ' 2-byte request therefore makes a 4 + 2 + 1 + 1 + 1 = 9-byte frame.
            nIndex = 0
            SUM = 0

            'バッファーをクリア
            'Byte を構成している全ビットを 1 に設定します。
            'オフセットは 0 から始まります。
            System.Buffer.SetByte(m_SendBuff, m_SendBuff.Length - 1, &HFF)


            'ヘッダーセット
            m_SendBuff(nIndex) = STX
            nIndex = nIndex + 1
            'Address
            m_SendBuff(nIndex) = bAddr
            nIndex = nIndex + 1

            'Command Code
            m_SendBuff(nIndex) = bCmd
            nIndex = nIndex + 1

            'Length
            m_SendBuff(nIndex) = CByte(nLength)
            ' nLength above 255 makes CByte throw, and a szData shorter than nLength makes the
            ' block copy throw; both end in False.
            nIndex = nIndex + 1

            'Can continue when packet not contains any data,such like GET packets
            If nLength > 0 Then
                'Data
                'ブロックコピー
                System.Buffer.BlockCopy(szData, 0, m_SendBuff, nIndex, nLength)
                nIndex = nIndex + nLength
            End If

            'Footer
            m_SendBuff(nIndex) = ETX
            nIndex = nIndex + 1


            ' The checksum is the low byte of the sum of all bytes from STX through ETX. Example:
            ' GetMode's 02 00 4F 01 00 03 sums to 0x55, so 55 is sent before CR.
            For i = 0 To nIndex - 1
                SUM = SUM + m_SendBuff(i)
            Next i
            'Check Sum
            m_SendBuff(nIndex) = CByte(SUM And &HFF)
            nIndex = nIndex + 1

            ' CR is sent but is not part of the checksum.
            m_SendBuff(nIndex) = CR
            nIndex = nIndex + 1


            '送信
            If ComPort_Write(m_SendBuff, 0, nIndex) <> nIndex Then GoTo INTERFACE_ERR

            'パケットイベント通知
            CallOnIOPacket(PacketType.TX_PACKET, m_SendBuff, nIndex, AsiStatus.STS_OK)

            ' True means the frame was built and ComPort_Write sent all of it; a write that times
            ' out or fails returns False. The TX_PACKET event passes m_SendBuff itself, so a
            ' handler that keeps the bytes must copy them before the next send.
            Return True

        Catch exp As Exception
            ' Any exception, including one thrown by the TX_PACKET handler or by CByte, ends in
            ' False.
            GoTo INTERFACE_ERR

        End Try

INTERFACE_ERR:
        Return False

    End Function

    'パケット受信
    'dwTimeOut:タイムアウト
    'nOptLength:可変パケット長を扱う場合のパケット長指定
    '通常は０となり、データステージのデータLENGTH&SUMにて受信完了を認識
    Public Function RecvPacket(Optional ByVal dwTimeOut As Integer = DEFAULT_TIMEOUT, Optional ByVal nOptLength As Integer = 0) As Integer
        'データの受信
        Dim dwRcvLen As Integer
        Dim dwLength As Integer
        Dim i As Integer
        Dim SUM As Integer
        Dim Reval As Integer
        Dim sw As Stopwatch

        RecvPacket = AsiStatus.STS_ILLIGAL_PACKET

        Try
            dwRcvLen = 0
            sw = New Stopwatch
            SUM = 0

            '//手順１・受信バッファーをクリアー
            m_ComPort.ReadTimeout = dwTimeOut
            'バッファーをクリア
            System.Buffer.SetByte(m_RecvBuff, RECIEVE_BUFFER_SIZE - 1, 0)
            ' Cleared before reading, so a receive that fails anywhere below leaves GetRecvData
            ' returning 0.
            m_RecvLength = 0


            '//手順２・最初の１バイトは STXであることをチェック
            sw.Start()
            ' Phase 1 drops bytes until an STX arrives. Each pass reads one byte with its own
            ' DEFAULT_TIMEOUT, and the elapsed time is checked only between passes, so with
            ' dwTimeOut 100 on a silent line the first pass alone waits up to 1000 ms.
            Do
                'Timeout値の和を取る 2010/9/28
                m_RecvBuff(0) = 0
                ' Byte 0 is zeroed before each read so that a timed-out pass leaves no earlier STX
                ' behind for the check after the loop.
                Reval = ComPort_Read(m_RecvBuff, 0, 1, DEFAULT_TIMEOUT)

                If (Reval = 1) Then '//1バイト読み出し完了ならば
                    If m_RecvBuff(0) = STX Then Exit Do ' //終端なら抜ける //2009/2/2 OK
                End If

                ' A port exception ends the search at once, while timeouts and non-STX bytes
                ' simply loop again.
                If Reval = AsiStatus.STS_ERR_EXCEPTION Then
                    RecvPacket = Reval
                    Exit Function
                End If

                ' The loop test below adds Milliseconds and Seconds × 1000 (DEFAULT_TIMEOUT
                ' supplies the 1000), dropping whole minutes; every wait passed in this class (100
                ' to 8000 ms) is under a minute, so the sum equals the elapsed milliseconds.
                Thread.Sleep(0)

            Loop While (sw.Elapsed.Milliseconds + (sw.Elapsed.Seconds * DEFAULT_TIMEOUT) < dwTimeOut)

            sw.Stop()

            ' If no STX was found within the wait, the result is STS_TIME_OUT even when other
            ' bytes were seen.
            If m_RecvBuff(0) <> STX Then
                RecvPacket = AsiStatus.STS_TIME_OUT
                Exit Function
            End If

            '//CMD/STATUS/LENを受信する
            dwRcvLen = 1
            ' Three bytes follow STX: the unit, the ACK/NAK status and LEN. They are stored at
            ' indexes 1 to 3.
            Reval = ComPort_Read(m_RecvBuff, dwRcvLen, 3, DEFAULT_TIMEOUT)
            If Reval <> 3 Then
                If Reval = AsiStatus.STS_ERR_EXCEPTION Then
                    RecvPacket = Reval
                    Exit Function
                Else

                    RecvPacket = AsiStatus.STS_TIME_OUT
                    Exit Function
                End If
            End If
            ' dwRcvLen is now 4, the index where the data starts.
            dwRcvLen = dwRcvLen + 3

            '固定パケットレングス指定が外部から指定されている場合
            If nOptLength > 0 Then
                ' A caller-supplied length replaces LEN when the data can be longer than one byte
                ' can state. GetUIDs passes count × 8 + 1, so 10 UIDs expect 81 data bytes.
                dwLength = nOptLength
            Else
                'データステージがある場合
                dwLength = m_RecvBuff(Response_Index.SIZE)
            End If 'Flag

            ' LEN 0 skips the data read and goes straight to the trailer.
            If dwLength > 0 Then
                '//Dataを受信する
                Reval = ComPort_Read(m_RecvBuff, dwRcvLen, dwLength, DEFAULT_TIMEOUT)
                If Reval <> dwLength Then
                    If Reval = AsiStatus.STS_ERR_EXCEPTION Then
                        RecvPacket = Reval
                        Exit Function
                    Else

                        RecvPacket = AsiStatus.STS_TIME_OUT
                        Exit Function
                    End If
                End If

                dwRcvLen = dwRcvLen + dwLength

            End If

            '//ETX,SUM,CRを受信する
            Reval = ComPort_Read(m_RecvBuff, dwRcvLen, 3, DEFAULT_TIMEOUT)

            ' The trailer is read as one 3-byte block. Only its middle byte, the checksum, is
            ' compared below.
            If Reval <> 3 Then
                If Reval = AsiStatus.STS_ERR_EXCEPTION Then
                    RecvPacket = Reval
                    Exit Function
                Else

                    RecvPacket = AsiStatus.STS_TIME_OUT
                    Exit Function
                End If
            End If

            ' i marks the checksum byte. With dwRcvLen = 4 + LEN, ETX sits at dwRcvLen and the
            ' checksum at dwRcvLen + 1; LEN 2 puts ETX at 6 and the checksum at 7.
            i = dwRcvLen + 1  'I格納書き=SUMフィールド
            dwRcvLen = dwRcvLen + 3

            '//SUMをチェックする
            For i = 0 To i - 1
                ' The For bound is taken once from the old i, so the sum covers index 0 through
                ' ETX. After the loop, i is again the checksum index: a checksum at 7 sums indexes
                ' 0 to 6 and leaves i = 7.
                SUM = SUM + m_RecvBuff(i)
            Next

            If m_RecvBuff(i) <> CByte(SUM And &HFF) Then
                RecvPacket = AsiStatus.STS_SUM_ERR
                Exit Function
            End If

            'パケットイベント通知
            CallOnIOPacket(PacketType.RX_PACKET, m_RecvBuff, dwRcvLen, AsiStatus.STS_OK)

            '//ステータスをチェックする
            If m_RecvBuff(Response_Index.CMD) = NAK Then
                ' A NAK reply has already gone to the RX_PACKET handler above, but the caller gets
                ' STS_RCV_NAK and m_RecvLength stays 0.
                RecvPacket = AsiStatus.STS_RCV_NAK
                Exit Function
            End If

            'GetRecvData用
            m_RecvLength = dwLength
            RecvPacket = dwLength

        Catch exp As Exception
            RecvPacket = AsiStatus.STS_ERR_EXCEPTION

        End Try
    End Function

    'UIDの文字列化 :DoubleWord
    Public Function UID2Hex(ByVal UID As UInt64) As String
        Try
            ' X16 pads to 16 hex digits, most significant first, so 0x1A becomes 000000000000001A.
            ' An empty string is returned only if formatting throws.
            Return UID.ToString("X16") '//Long

        Catch ex As Exception

        End Try

        Return ""
    End Function

    'UIDの文字列化 :LongInt
    Public Function UID2Hex(ByVal UID As Long) As String
        Try
            ' For a negative Long, X16 shows the two's-complement bits, so -1 becomes
            ' FFFFFFFFFFFFFFFF.
            Return UID.ToString("X16") '//Long

        Catch ex As Exception

        End Try

        Return ""
    End Function


    '状態要求(System)資料MER311aP25
    '呼び出される運用条件は初期化後、または電源投入後であり状態要求として取得するというニーズは
    '受信モジュールとなる場合にモードの確定をするような場合など、ほぼない
    Public Function GetVersion(ByRef version As String, ByRef versionDate As String, Optional ByVal unitAddress As Integer = DEFAULT_UNITADDRESS) As Integer

        Try
            Dim szReq(1) As Byte
            Dim ver(2) As Byte
            Dim verDate(5) As Byte

            szReq(0) = SubCmdCtl.Version
            szReq(1) = &H1

            If Not SendPacket(MainCmd.GetControl, CType(unitAddress, Byte), 2, szReq) Then
                Return AsiStatus.STS_ERR
            End If


            ' Any negative RecvPacket result, NAK included, is reported as STS_ERR.
            If RecvPacket() < 0 Then
                Return AsiStatus.STS_ERR
            End If

            '//モード応答
            System.Buffer.BlockCopy(m_RecvBuff, 5, ver, 0, 3)
            System.Buffer.BlockCopy(m_RecvBuff, 8, verDate, 0, 6)
            ' Both fields come from fixed offsets regardless of LEN: 3 bytes from index 5 and 6
            ' bytes from index 8, skipping data byte 4. Byte2String decodes them as Shift_JIS, and
            ' its nLength of 0 means the whole array.
            version = Byte2String(ver, 0)
            versionDate = Byte2String(verDate, 0)

            Return 0

        Catch exp As Exception

        End Try

        Return AsiStatus.STS_ERR
    End Function

    '状態要求（00h　通常運用時のモード確認）
    Public Function GetMode(ByRef mode As ModeType, ByRef modeFlag As ModeFlag, Optional ByVal unitAddress As Integer = DEFAULT_UNITADDRESS) As Integer

        Try
            Dim szReq(0) As Byte

            szReq(0) = SubCmdCtl.status

            If Not SendPacket(MainCmd.GetControl, CType(unitAddress, Byte), 1, szReq) Then
                Return AsiStatus.STS_ERR
            End If

            If RecvPacket() < 0 Then
                Return AsiStatus.STS_ERR
            End If

            ' The reply carries mode and flag where SetMode sends them: data bytes 1 and 3.
            mode = m_RecvBuff(Response_Index.DATA + 1)
            ' Both bytes are cast straight into the enums without a range check, so an unlisted
            ' value stays as its raw number.
            modeFlag = m_RecvBuff(Response_Index.DATA + 3)

            Return 0

        Catch exp As Exception

        End Try

        Return AsiStatus.STS_ERR
    End Function

    '通信モード設定（通常のモード設定）
    Public Function SetMode(ByVal mode As ModeType, Optional ByVal modeFlag As ModeFlag = ModeFlag.NORMAL_POWER, Optional ByVal unitAddress As Integer = DEFAULT_UNITADDRESS) As Integer
        '実装済み 資料MER311aP21
        Dim szReq(6) As Byte
        Dim Count As Integer

        ' Seven data bytes are sent: sub-command 00, mode, 00, flag, then three zero bytes. Count
        ' ends at 7 and becomes LEN.
        Count = 0
        szReq(Count) = &H0
        Count = Count + 1
        szReq(Count) = mode

        Count = Count + 1
        szReq(Count) = &H0

        Count = Count + 1
        szReq(Count) = modeFlag

        Count = Count + 1
        szReq(Count) = &H0
        Count = Count + 1
        szReq(Count) = &H0
        Count = Count + 1
        szReq(Count) = &H0
        Count = Count + 1

        ' SetMode has no Try. A unitAddress outside 0 to 255 makes CType throw into the caller,
        ' whereas the other command methods turn that into an error code.
        If Not SendPacket(MainCmd.SetControl, CType(unitAddress, Byte), Count, szReq) Then
            Return AsiStatus.STS_ERR
        End If

        If RecvPacket() < 0 Then
            Return AsiStatus.STS_ERR
        End If

        Return 0

    End Function

    'Inventory(SuicaUID数の信用性が失われる仕様変更となっている)
    Public Function Inventory(ByRef uid As UInt64, Optional ByVal unitAddress As Integer = DEFAULT_UNITADDRESS) As Integer
        'ASI4400標準処理
        Dim szReq(12) As Byte
        Dim Count As Integer

        Count = 0

        Try
            szReq(Count) = SubCmd15693.Inventory
            Count = Count + 1

            'Real NumOfTagStocks / 00 = Force,else normal
            szReq(Count) = 0
            Count = Count + 1


            If Not SendPacket(MainCmd.ISO15693, CType(unitAddress, Byte), Count, szReq) Then
                Return AsiStatus.STS_ERR
            End If

            ' The 100 ms here bounds only the STX search in RecvPacket. The header, data and
            ' trailer reads each still wait up to DEFAULT_TIMEOUT.
            If RecvPacket(100) < 0 Then
                Return AsiStatus.STS_ERR
            End If


            ' A UID is produced only from an ACK reply. Any other status byte falls through to
            ' STS_ERR and leaves uid unchanged.
            If m_RecvBuff(Response_Index.CMD) = ACK Then
                ' The UID is built little-endian from indexes 6 to 13, skipping data bytes 4 and
                ' 5. Example: bytes 01 02 00 00 00 00 00 E0 give 0xE000000000000201.
                uid = 0
                uid = uid Or m_RecvBuff(6)
                uid = uid Or (CULng(m_RecvBuff(7)) << 8)
                uid = uid Or (CULng(m_RecvBuff(8)) << 16)
                uid = uid Or (CULng(m_RecvBuff(9)) << 24)
                uid = uid Or (CULng(m_RecvBuff(10)) << 32)
                uid = uid Or (CULng(m_RecvBuff(11)) << 40)
                uid = uid Or (CULng(m_RecvBuff(12)) << 48)
                uid = uid Or (CULng(m_RecvBuff(13)) << 56)

                Return 0
            End If

        Catch exp As Exception

        End Try

        Return AsiStatus.STS_ERR

    End Function


    '送信電力オン／オフ制御　実装済み（標準到達距離以上のタグ対応などで使用）
    Public Function SetRFPower(ByVal powerOn As Boolean, Optional ByVal unitAddress As Integer = DEFAULT_UNITADDRESS) As Integer
        Dim szReq(2) As Byte
        Dim Count As Integer

        Count = 0

        Try
            ' The request is sub-command 9E followed by 01 for on or 00 for off, sent under
            ' SetControl.
            szReq(Count) = SubCmdCtl.RFPower
            Count = Count + 1

            If powerOn Then  '送信オン指定
                szReq(Count) = &H1
            Else             '送信オフ指定
                szReq(Count) = &H0
            End If

            Count = Count + 1

            If Not SendPacket(MainCmd.SetControl, CType(unitAddress, Byte), Count, szReq) Then
                Return AsiStatus.STS_ERR
            End If

            If RecvPacket(DEFAULT_TIMEOUT) < 0 Then
                Return AsiStatus.STS_ERR
            End If

            Return 0

        Catch exp As Exception
            ' Exceptions return STS_ERR_EXCEPTION here, while send or receive failures return
            ' STS_ERR.
            GoTo Exit_ERROR

        End Try

    Exit_ERROR:
        Return AsiStatus.STS_ERR_EXCEPTION
    End Function

    'IO制御（ioValue ANT CONTROL OR DOOR CONTROL)
    Public Function IOControl(ByVal mode As IOMode, ByRef value As Byte, Optional ByVal unitAddress As Integer = DEFAULT_UNITADDRESS) As Integer
        'LENGTH:Without ETX
        Dim szReq(1) As Byte

        Try
            ' The request is just mode and value, two bytes. The value the reply carries is
            ' copied back into value.
            szReq(0) = mode
            szReq(1) = value

            If Not ModeCheck(RWFunctionMode.COMMAND) Then Return AsiStatus.STS_ILLIGAL_OPERATION

            If Not SendPacket(MainCmd.IOControl, CType(unitAddress, Byte), szReq.Length, szReq) Then
                Return AsiStatus.STS_ERR
            End If

            If RecvPacket(DEFAULT_TIMEOUT) < 0 Then
                Return AsiStatus.STS_ERR
            End If

            ' The reply's value is data byte 1, at index 5. On any failure, value keeps what the
            ' caller passed in.
            value = m_RecvBuff(Response_Index.DATA + 1)

            Return 0

        Catch ex As Exception

        End Try

    ' Reached only by falling out of the Catch, so in this method exceptions return
    ' STS_ERR_EXCEPTION.
    Exit_ERROR:
        Return AsiStatus.STS_ERR_EXCEPTION

    End Function

    'UIDが判明した状態にて指定タグから１ブロックデータを取得します
    Public Function ReadSingleBlock(ByVal blockNum As Byte, ByRef readBuffer() As Byte, Optional ByVal uid As Long = Nothing, Optional ByVal optionFlag As OptionFlag = Nothing, Optional ByVal unitAddress As Integer = DEFAULT_UNITADDRESS) As Integer

        If Not ModeCheck(RWFunctionMode.COMMAND) Then Return AsiStatus.STS_ILLIGAL_OPERATION

        ' Room for 11 bytes: sub-command, block number, option byte and an optional 8-byte UID.
        Dim szReq(10) As Byte
        Dim nPos As Integer = 0

        Try
            szReq(nPos) = SubCmd15693.ReadSingleBlock
            nPos = nPos + 1

            szReq(nPos) = blockNum
            nPos = nPos + 1

            ' An omitted optionFlag is 0, so no UID is appended and the reader is sent option 00.
            szReq(nPos) = CType(optionFlag, Byte)
            nPos = nPos + 1

            ' With UID_DIRECT, the uid follows as 8 bytes, least significant first, the order
            ' GetUid reads it in; a negative Long keeps its bits.
            If (optionFlag And OptionFlag.UID_DIRECT) = OptionFlag.UID_DIRECT Then
                System.Buffer.BlockCopy(BitConverter.GetBytes(uid), 0, szReq, nPos, 8)
                nPos = nPos + 8
            End If

            If Not SendPacket(MainCmd.ISO15693, CType(unitAddress, Byte), nPos, szReq) Then
                Return AsiStatus.STS_ERR
            End If

            If RecvPacket(DEFAULT_TIMEOUT) < 0 Then
                Return AsiStatus.STS_ERR
            End If

            ' As in ReadMultiBlock, the block's data follows the leading data byte at index 4.
            ReDim readBuffer(m_RecvBuff(Response_Index.SIZE) - 2)
            ' readBuffer holds LEN − 1 bytes: LEN 5 copies 4 bytes from indexes 5 to 8. LEN 1
            ' gives an empty array, and LEN 0 makes the ReDim above throw, which returns STS_ERR.
            System.Buffer.BlockCopy(m_RecvBuff, Response_Index.DATA + 1, readBuffer, 0, readBuffer.Length)

            Return 0

        Catch ex As Exception

        End Try

        Return AsiStatus.STS_ERR

    End Function

    '１ブロックデータテータを書き込みます
    Public Function WriteSingleBlock(ByVal blockNum As Integer, ByVal WriteData() As Byte, Optional ByVal uid As UInt64 = Nothing, Optional ByVal unitAddress As Integer = DEFAULT_UNITADDRESS) As Integer
        'Suica対応などによりOptionを選択する数に対応WriteSingleBlock方法の変更があったのでUIDの存在を引数から該当するOptionフラグに切り分けます
        Dim szReq(16) As Byte
        Dim Count As Integer

        Count = 0

        Try
            szReq(Count) = SubCmd15693.WriteSingleBlock
            Count = Count + 1

            ' blockNum is an Integer stored in a Byte slot, so a value above 255 throws and the
            ' method returns STS_ERR.
            szReq(Count) = blockNum
            Count = Count + 1

            ' Exactly four bytes are taken from WriteData. A shorter array throws (STS_ERR) and
            ' any extra bytes are ignored.
            szReq(Count) = WriteData(0)
            Count = Count + 1

            szReq(Count) = WriteData(1)
            Count = Count + 1

            szReq(Count) = WriteData(2)
            Count = Count + 1

            szReq(Count) = WriteData(3)
            Count = Count + 1

            ' When uid equals Nothing (0 for UInt64), the option byte is 00 and no UID is sent.
            ' Any other value sends option 01 and the UID through uint64_Array, lowest byte first.
            If uid = Nothing Then
                szReq(Count) = &H0
                Count = Count + 1
            Else
                szReq(Count) = &H1
                Count = Count + 1
                System.Buffer.BlockCopy(Me.uint64_Array(uid), 0, szReq, Count, 8)
                Count = Count + 8
            End If

            If Not SendPacket(MainCmd.ISO15693, CType(unitAddress, Byte), Count, szReq) Then
                GoTo Exit_ERROR
            End If


            If RecvPacket() < 0 Then
                GoTo Exit_ERROR
            End If

            Return 0

        Catch ex As Exception

        End Try

' Reached by GoTo on a send or receive failure, or by falling out of the Catch, so every failure
' here returns STS_ERR.
Exit_ERROR:

        Return AsiStatus.STS_ERR

    End Function

    '複数ブロックデータを取得します.
    Public Function ReadMultiBlock(ByVal blockNum As Byte, ByVal count As Byte, ByRef readBuffer() As Byte, Optional ByVal uid As UInt64 = Nothing, Optional ByVal optionFlag As OptionFlag = Nothing, Optional ByVal unitAddress As Integer = DEFAULT_UNITADDRESS) As Integer


        ' Room for 13 bytes, of which at most 12 are used: four header bytes plus an 8-byte UID.
        Dim szReq(12) As Byte
        Dim nPos As Integer = 0
        Dim blockTotal As Integer
        Dim blockPos As Integer

        Try
            szReq(nPos) = SubCmd15693.ReadMultiBlock
            nPos = nPos + 1

            szReq(nPos) = blockNum
            nPos = nPos + 1

            ' count is sent unchecked. readBuffer is sized from the reply's LEN, not from count.
            szReq(nPos) = count
            nPos = nPos + 1

            szReq(nPos) = CType(optionFlag, Byte)
            nPos = nPos + 1

            ' uint64_Array puts the lowest byte first, the same order ReadSingleBlock's
            ' BitConverter copy produces on a little-endian machine.
            If (optionFlag And OptionFlag.UID_DIRECT) = OptionFlag.UID_DIRECT Then
                System.Buffer.BlockCopy(Me.uint64_Array(uid), 0, szReq, nPos, 8)
                nPos = nPos + 8
            End If

            If Not SendPacket(MainCmd.ISO15693, CType(unitAddress, Byte), nPos, szReq) Then
                Return AsiStatus.STS_ERR
            End If

            If RecvPacket(DEFAULT_TIMEOUT) < 0 Then
                Return AsiStatus.STS_ERR
            End If

            ' LEN counts one leading data byte that is not copied, so the copy starts at index 5.
            ' Example: LEN 9 copies 8 bytes from indexes 5 to 12. A LEN of 0 gives a count of -1,
            ' which makes ReDim throw and ends in STS_ERR.
            blockTotal = m_RecvBuff(Response_Index.SIZE) - 1
            blockPos = Response_Index.DATA + 1
            ' readBuffer holds exactly the blockTotal bytes read.
            ReDim readBuffer(blockTotal - 1)
            System.Buffer.BlockCopy(m_RecvBuff, blockPos, readBuffer, 0, blockTotal)

            Return 0

        Catch ex As Exception

        End Try

        Return AsiStatus.STS_ERR

    End Function

#Region "GetRecvData"

    '戻された整合性のあるさて受信データのみ引き渡す
    Public Function GetRecvData(ByRef RecvData() As Byte) As Integer
        '戻されたデータがあれば取得　ない場合は無視
        Try
            ' With nothing to hand over after a failed receive, the method returns 0 and leaves
            ' RecvData untouched; an exception also returns 0.
            If (m_RecvLength <= 0) Then
                Return 0
            End If

            ReDim RecvData(m_RecvLength - 1)

            ' Copies m_RecvLength bytes from the data start at index 4, so the leading data byte
            ' that the block reads skip is included. After ReadMultiBlock with LEN 9, RecvData
            ' holds indexes 4 to 12.
            System.Buffer.BlockCopy(m_RecvBuff, Response_Index.DATA, RecvData, 0, m_RecvLength)
            Return m_RecvLength

        Catch exp As Exception

        End Try
    End Function

#End Region


    'AFI WRITE（AFI情報/EEPROM存在が正しく特定される場合使われることはない）
    Public Function WriteAFI(ByVal AFIValue As Byte, Optional ByVal uid As UInt64 = Nothing, Optional ByVal unitAddress As Integer = DEFAULT_UNITADDRESS) As Integer
        'AFI識別子は情報処理部として機能し一律の制御は不適当と思われるので代表的なものと記述する
        Dim szReq(16) As Byte
        Dim Count As Integer

        Count = 0
        Try
            szReq(Count) = SubCmd15693.WriteAFI
            Count = Count + 1

            szReq(Count) = AFIValue
            Count = Count + 1

            ' As in WriteSingleBlock, the option byte is 00 without a UID, or 01 followed by the 8
            ' UID bytes, for an 11-byte request.
            If uid = Nothing Then
                szReq(Count) = &H0
                Count = Count + 1
            Else
                szReq(Count) = &H1
                Count = Count + 1

                'Byte配列に変換して転送する
                System.Buffer.BlockCopy(Me.uint64_Array(uid), 0, szReq, Count, 8)
                Count = Count + 8
            End If
            If Not SendPacket(MainCmd.ISO15693, CType(unitAddress, Byte), Count, szReq) Then
                GoTo Exit_ERROR
            End If

            If RecvPacket() < 0 Then
                GoTo Exit_ERROR
            End If

            Return 0

        Catch ex As Exception

        End Try

Exit_ERROR:
        Return AsiStatus.STS_ERR

    End Function

    'DSFID WRITE
    Public Function WriteDSFID(ByVal DSFIDValue As Byte, Optional ByVal uid As UInt64 = Nothing, Optional ByVal unitAddress As Integer = DEFAULT_UNITADDRESS) As Integer
        'ブロック数　限定しない
        Dim szReq(16) As Byte
        Dim Count As Integer

        Count = 0

        '型とオフセットを指定します。
        Try
            szReq(Count) = SubCmd15693.WriteDSFID
            Count = Count + 1

            szReq(Count) = DSFIDValue
            Count = Count + 1

            ' The same layout as WriteAFI, with sub-command 29 in front of the value.
            If uid = Nothing Then
                szReq(Count) = &H0
                Count = Count + 1
            Else
                szReq(Count) = &H1
                Count = Count + 1
                System.Buffer.BlockCopy(Me.uint64_Array(uid), 0, szReq, Count, 8)
                Count = Count + 8
            End If

            If Not SendPacket(MainCmd.ISO15693, CType(unitAddress, Byte), Count, szReq) Then
                GoTo Exit_ERROR
            End If

            If RecvPacket() < 0 Then
                GoTo Exit_ERROR
            End If

            Return 0

        Catch ex As Exception

        End Try

Exit_ERROR:
        Return AsiStatus.STS_ERR

    End Function

    '10/08追加コマンドII-CSAMの認証機能
    'アンテナに置かれているすべてのカードを検出する
    Public Function Inventory2(ByRef uidCount As Byte, Optional ByVal unitAddress As Integer = DEFAULT_UNITADDRESS) As Integer

        Dim szReq(1) As Byte

        '型とオフセットを指定します。
        Try

            ' Only the sub-command byte is sent (length 1), even though szReq holds two bytes.
            szReq(0) = SubCmd15693.Inventory2

            If Not SendPacket(MainCmd.ISO15693, CType(unitAddress, Byte), 1, szReq) Then
                Return AsiStatus.STS_ERR
            End If

            ' Waits up to 8000 ms for the reply's STX, the longest wait passed to RecvPacket in
            ' this class.
            If RecvPacket(8000) < 0 Then
                Return AsiStatus.STS_ERR
            End If

            ' The card count is data byte 1, at index 5. Being a single byte, it can report at
            ' most 255.
            uidCount = m_RecvBuff(Response_Index.DATA + 1)

            Return 0


        Catch ex As Exception

        End Try

        Return AsiStatus.STS_ERR

    End Function

    '//カードUID取得:２５６件までしかバッファ上受け取れない
    Public Function GetUIDs(ByVal startPos As Byte, ByVal count As Byte, ByRef uids() As Long, Optional ByVal unitAddress As Integer = DEFAULT_UNITADDRESS) As Integer

        Dim szReq(2) As Byte

        Try
            Dim i As Integer

            szReq(0) = SubCmdCtl.GetUIDs
            szReq(1) = startPos
            szReq(2) = count

            ' The request is sub-command 54, start position and count. The expected reply is one
            ' leading data byte plus 8 bytes per UID, passed to RecvPacket because LEN cannot
            ' express more than 255: count 31 needs 249 bytes, while count 32 needs 257.
            If Not SendPacket(MainCmd.GetControl, CType(unitAddress, Byte), 3, szReq) Then
                GoTo Exit_ERROR
            End If

            'UIDの数に対するバッファ処理
            If RecvPacket(DEFAULT_TIMEOUT, (count * 8) + 1) < 0 Then
                GoTo Exit_ERROR
            End If

            'リードデータ数の取得
            For i = 0 To count - 1
                ' UID i is read as a little-endian Long from index 5 + 8i, so the third UID (i =
                ' 2) comes from indexes 21 to 28.
                m_UIDs(i) = GetUid(m_RecvBuff, (i * 8) + Response_Index.DATA + 1)
            Next

            ' uids receives the shared m_UIDs array itself, all 256 entries. Entries past count
            ' keep values from earlier calls, and a later GetUIDs changes what the caller holds.
            uids = m_UIDs

            Return 0

        Catch ex As Exception

        End Try

Exit_ERROR:
        Return AsiStatus.STS_ERR

    End Function


#Region "　(Trial I/F Module)"
'/******************************************************************************/
'/*                       TrialIF Part                                         */
'/******************************************************************************/

'提供する静的関数＆クラス

    'アンテナチャンネル選択（ハードウェアプロダクション依存)
    Public Function SelectAntenna(ByVal ch As AntennaCh) As Integer
        ' Starts at 0x0C, and clearing the low three bits gives 0x08. Ch1 to Ch4 then produce
        ' 0x0C, 0x0E, 0x0D and 0x0F, and any other channel sends 0x08.
        Dim inout As Byte = &HC

        '//手順.I/O制御により読込
        inout = inout And Not 7

        ' IOControl's result is returned, so a failed switch is reported to the caller.
        Select Case ch
            Case AntennaCh.Ch1
                inout = inout Or 4
            Case AntennaCh.Ch2
                inout = inout Or 6
            Case AntennaCh.Ch3
                inout = inout Or 5
            Case AntennaCh.Ch4
                inout = inout Or 7
        End Select

        ' Uses SetIOValue at the default unit address. IOControl overwrites inout with the reply's
        ' value, which this method does not use.
        Return Me.IOControl(IOMode.SetIOValue, inout)
    End Function

    '16アンテナ制御（ハードウェアプロダクション依存)
    Public Function SelectAntenna2(ByVal ch As AntennaCh) As Integer

        '//手順.I/O制御により読込
        Dim inout As Byte = &H4

        ' Starts at 0x04: Ch1 to Ch4 add 0, 8, 16 and 24, and each following group of four adds 1,
        ' 2 or 3 on top. Example: Ch10 gives 4 Or 10 = 0x0E, while Ch17 to Ch20 send 0x04, the
        ' same as Ch1.
        Select Case ch
            Case AntennaCh.Ch1
            Case AntennaCh.Ch2
                inout = inout Or 8
            Case AntennaCh.Ch3
                inout = inout Or 16
            Case AntennaCh.Ch4
                inout = inout Or 24
            Case AntennaCh.Ch5
                inout = inout Or 1
            Case AntennaCh.Ch6
                inout = inout Or 9
            Case AntennaCh.Ch7
                inout = inout Or 17
            Case AntennaCh.Ch8
                inout = inout Or 25
            Case AntennaCh.Ch9
                inout = inout Or 2
            Case AntennaCh.Ch10
                inout = inout Or 10
            Case AntennaCh.Ch11
                inout = inout Or 18
            Case AntennaCh.Ch12
                inout = inout Or 26
            Case AntennaCh.Ch13
                inout = inout Or 3
            Case AntennaCh.Ch14
                inout = inout Or 11
            Case AntennaCh.Ch15
                inout = inout Or 19
            Case AntennaCh.Ch16
                inout = inout Or 27
        End Select

        Return Me.IOControl(IOMode.SetIOValue, inout)


    End Function

    '２０アンテナ制御が可能なプロダクションにおいて使用することができる
    Public Function SelectAntenna20(ByVal ch As AntennaCh) As Integer

        Dim inout As Byte

        ' The channel number itself (1 to 20) is the value sent.
        inout = ch

        ' Unlike the other two selectors, this sends SetInOut mode to unit address 0x80 instead of
        ' the default address 0.
        Return Me.IOControl(IOMode.SetInOut, inout, &H80)
    End Function

    'GetStatusMessage
    Public Shared Function GetStatusMessage(ByVal statusCode As Integer) As String

        ' Returns a Japanese message for each listed code. STS_TIME_OUT (−10), STS_ERR_EXCEPTION
        ' (−11) and STS_RCV_NAK (−13) have no case and fall to the unknown-error text, and STS_ERR
        ' (7) maps to the command-execution-error text.
        Select Case statusCode
            Case AsiStatus.STS_OK
                Return "正常終了"
            Case AsiStatus.STS_ILLIGAL_OPERATION
                Return "現在のモードでは実行できません"
            Case AsiStatus.STS_PORT_NOTOPEN
                Return "ポートがオープンされていません"
            Case AsiStatus.STS_RESPONSE_TIMEOUT
                Return "受信タイムアウト"
            Case AsiStatus.STS_ILLIGAL_PACKET
                Return "受信パケットが正しくありません"
            Case AsiStatus.STS_CANCEL_LOWPOWER
                Return "省電力連続インベントリモードが解除されました"
            Case AsiStatus.STS_ILLIGAL_STX
                Return "受信パケットの開始文字が不正"
            Case AsiStatus.STS_ILLIGAL_CMD
                Return "受信パケットのコマンドが不正"
            Case AsiStatus.STS_ILLIGAL_LEN
                Return "受信パケットのデータ長が不正"
            Case AsiStatus.STS_ILLIGAL_ETX
                Return "受信パケットの終端文字が不正"
            Case AsiStatus.STS_ILLIGAL_SUM
                Return "受信パケットのSUMが不正"
            Case AsiStatus.STS_TIME_OVR
                Return "タイムオーバー"
            Case AsiStatus.STS_RXBUSY_ERR
                Return "受信タイムオーバー"
            Case AsiStatus.STS_ERR
                Return "コマンド実行エラー"
            Case AsiStatus.STS_ERR_DETECT
                Return "検出エラー"
            Case AsiStatus.STS_ERR_WRITEBYTES
                Return "タグへの書き込みが不完全"
            Case AsiStatus.STS_ANT_PROTECTED
                Return "アンテナ保護回路作動"
            Case AsiStatus.STS_DATANUM_ERR
                Return "コマンドに誤りがあります"
            Case AsiStatus.STS_SUM_ERR
                Return "SUM不正"
            Case AsiStatus.STS_CMD_ERR
                Return "未対応コマンド"
            Case AsiStatus.STS_MODE_CHNG_ERR
                Return "通信モード設定エラー"
            Case AsiStatus.STS_MODE_ERR
                Return "通信モードエラー"
            Case AsiStatus.STS_CONTINUE_ERR
                Return "継続受信時エラー"
            Case AsiStatus.STS_ADRS_ERR
                Return "指定アドレスのデバイスなし"
            Case AsiStatus.STS_IIC_ERR
                Return "通信障害"
            Case AsiStatus.STS_IIC_SECT_ERR
                Return "アドレス格納領域無し"
            Case AsiStatus.STS_RDM_BLOCKS_ERR
                Return "指定ブロック数オーバー"
            Case AsiStatus.STS_NO_UID
                Return "UID無し"
            Case AsiStatus.STS_UID_POS_ERR
                Return "UID取得開始位置エラー"
            Case AsiStatus.STS_UID_NUM_ERR
                Return "取得UID数エラー"
            Case Else
                Return ("不明なエラー")
        End Select

    End Function

#Region "Helper&Utility"

    ''' <summary>
    ''' Names a command byte and, for 4F, 4E and 78, its sub-command byte. Anything unmatched yields
    ''' its hex code with an unknown-command label: (0x78, 0x23) gives the ReadMultiBlock label,
    ''' while (0x78, 0x99) gives 78(99).
    ''' </summary>
    Public Shared Function GetCommandName(ByVal Cmd As Byte, ByVal SubCmd As Byte) As String

        Select Case Cmd
            Case MainCmd.GetControl
                Select Case SubCmd
                    Case SubCmdCtl.status
                        Return ("4F(00):動作モード取得")
                    Case SubCmdCtl.CurrentUID
                        Return ("4F(50):カレントUID取得")
                    Case SubCmdCtl.GetUIDs
                        Return "4F(54):UIDデータ取得"
                    Case SubCmdCtl.Version
                        Return "4F(90):ROMバージョン取得"
                    Case Else
                        Return "4F(" & ByteToHex(SubCmd) & "):不明なコマンド"
                End Select

            Case MainCmd.SetControl
                Select Case SubCmd
                    Case SubCmdCtl.status
                        Return ("4E(00):動作モード設定")
                    Case SubCmdCtl.CurrentUID
                        Return "4E(50):カレントUID設定"
                    Case SubCmdCtl.RFPower
                        Return "4E(9E):RF送信信号設定"
                    Case Else
                        Return "4E(" & ByteToHex(SubCmd) & "):不明なコマンド"
                End Select

            Case MainCmd.InventoryInterval
                Return "6F:連続Inventory間隔設定"

            Case MainCmd.Buzzer
                Return "42:ブザー鳴動"

            Case MainCmd.ISO15693
                Select Case SubCmd
                    Case SubCmd15693.Inventory
                        Return "78(01):Inventory"
                    Case SubCmd15693.StayQuiet
                        Return "78(02):StayQuiet"
                    Case SubCmd15693.Inventory2
                        Return "78(F0):Inventory2"
                    Case SubCmd15693.ReadSingleBlock
                        Return "78(20):ReadSingleBlock"
                    Case SubCmd15693.ReadMultiBlock
                        Return "78(23):ReadMultiBlock"
                    Case SubCmd15693.GetMBlockSecSt
                        Return "78(2C):GetMBlockSecSt"

                    Case SubCmd15693.WriteSingleBlock
                        Return "78(21):WriteSingleBlock"
                    Case SubCmd15693.WriteBytes
                        Return "78(A1):WriteBytes"
                    Case SubCmd15693.LockBlock
                        Return "78(22):LockBlock"

                    Case SubCmd15693.WriteAFI
                        Return "78(27):WriteAFI"
                    Case SubCmd15693.LockAFI
                        Return "78(28):LockAFI"
                    Case SubCmd15693.WriteDSFID
                        Return "78(29):WriteDSFID"
                    Case SubCmd15693.LockDSFID
                        Return "78(2A):LockDSFID"
                    Case SubCmd15693.GetSystemInfo
                        Return "78(2B):GetSystemInfo"
                    Case Else
                        Return "78(" & ByteToHex(SubCmd) & "):不明なコマンド"
                End Select

            Case MainCmd.ConnectMode
                Return "70:通信モード設定"

            Case MainCmd.InvAndPoll
                Return "71:InventoryとFeliCaPolling"

            Case MainCmd.GetIDM
                Return "72:FeliCa Polling"

            Case MainCmd.FeliCaCMD_1
                Return "73:FeliCa通信コマンド"

            Case MainCmd.FeliCaCMD_2
                Return "74:モバイルFeliCa特定機能の起動"

            Case MainCmd.BaudRate
                Return "7B:RS-232C通信ボーレート変更"

            Case MainCmd.IOControl
                Return "75:IO制御"

            Case MainCmd.DoorLock
                Return "F0:電気錠制御コマンド"

            Case MainCmd.DoorInfo
                Return "F1:電気錠状態取得コマンド"

            Case Else
                Return ByteToHex(Cmd) & ":不明なコマンド"

        End Select

    End Function

    Public Shared Function ByteToHex(ByVal by As Byte) As String
        ' Hex returns no leading zero, so PadLeft makes single digits two characters wide: 0x0A
        ' becomes 0A.
        Return Hex(by).PadLeft(2, "0")
    End Function


    'ShiftJis と仮定し Byte Array = String
    Public Function Byte2String(ByVal szByte() As Byte, Optional ByVal nLength As Integer = 0) As String
        Byte2String = ""

        Try
            Dim objEnc As System.Text.Encoding
            ' GetEncoding throws when Shift_JIS is not available, and the Catch then leaves the
            ' result as an empty string.
            objEnc = System.Text.Encoding.GetEncoding("Shift_JIS")
            ' nLength 0 means the whole array. A nonzero nLength longer than the array makes
            ' GetString throw and returns an empty string.
            If nLength = 0 Then nLength = szByte.Length
            Byte2String = objEnc.GetString(szByte, 0, nLength)

        Catch exp As Exception
        End Try
    End Function

    'UIDの格納性を吸収する
    Public Shared Function GetUid(ByVal byData() As Byte, Optional ByVal offset As Integer = 0) As Long
        ' BitConverter reads 8 bytes at offset in the machine's byte order, so on little-endian
        ' hardware the first byte is the lowest. Fewer than 8 bytes after offset makes it throw.
        Return BitConverter.ToInt64(byData, offset)
    End Function

    Private Function ModeCheck(ByVal mode As RWFunctionMode) As Boolean
        Return True
    End Function

    '**********************************************************************************
    '　★バイト配列変換 (LONG INT)=>BYTE ARRAY 2010/3/11
    '**********************************************************************************
    Private Function int64_Array(ByVal ddw64 As Long) As Byte()

        ' Produces the 8 bytes most significant first, the reverse of uint64_Array:
        ' 0x0102030405060708 gives 01 02 03 04 05 06 07 08. A negative value gives its
        ' two's-complement bytes.
        Dim uid As String
        uid = ddw64.ToString("X16")

        Dim rst(7) As Byte
        Dim nindex As Integer

        For nindex = 0 To 7
            rst(nindex) = Convert.ToByte(Mid(uid, (nindex * 2) + 1, 2), 16)
        Next nindex

        Return rst

    End Function


    '**********************************************************************************
    '　★バイト配列変換 (QUAD CI)=>BYTE ARRAY 2010/3/11
    '**********************************************************************************
    Private Function uint64_Array(ByVal ddw64 As UInt64) As Byte()

        Dim uid As String
        uid = ddw64.ToString("X16")

        Dim rst(7) As Byte
        Dim nindex As Integer

        For nindex = 0 To 7
            ' Hex pair nindex goes to rst(7 − nindex), reversing the order so rst(0) is the lowest
            ' byte: 0x0102030405060708 gives 08 07 06 05 04 03 02 01, the order in which Inventory
            ' and GetUid read UIDs.
            rst(7 - nindex) = Convert.ToByte(Mid$(uid, (nindex * 2) + 1, 2), 16)
        Next nindex

        Return rst
    End Function

#End Region

#End Region

End Class
