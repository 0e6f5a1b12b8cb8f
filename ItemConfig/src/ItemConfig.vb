''' <summary>
''' Edits and reports the settings for one numbered item: the start position, the byte count, the
''' conversion type, trimming, endianness, decimal places, and the sign and comma flags.
''' GetSettingBytes and SetSettingBytes map these settings to and from an 8-byte layout. SettingHex
''' and SetSettingHex turn that layout into a 16-character hex string and back. Any change to the
''' start position or byte count raises ChangePos with the new pair. Clicks on the control or on its
''' option widgets raise Selected with the item number. SetMode keeps the option widgets' enabled
''' state in step with the conversion type in cmbEdit.
''' </summary>
Public Class ItemConfig
    ' 項目クリック時のイベントを定義
    ' 変更時に親へ飛ばすイベント予約
    Public Event ChangePos(ByVal Sender As ItemConfig, ByVal nReadPos As Integer, ByVal nReadBytes As Integer)
    ''' <summary>
    ''' Carries m_ItemNumber so the parent can tell which of its items was clicked.
    ''' </summary>
    Public Event Selected(ByVal ItemNumber As Integer)

    Private Sub ItemConfig_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Click
        RaiseEvent Selected(m_ItemNumber)
        Exit Sub
    End Sub

    ''' <summary>
    ''' Holds the number set through ItemNumber, and Selected reports it. It is stored even when it
    ''' has no circled digit to display.
    ''' </summary>
    Dim m_ItemNumber As Integer = 0

    Public Property ItemNumber() As Integer
        Get
            ItemNumber = m_ItemNumber
        End Get
        Set(ByVal value As Integer)
            ' Mid is 1-based, so value 3 picks the third character, "③". Values outside 1 to 10
            ' are still stored, but the displayed text keeps its previous value.
            Dim strItemCount$ = "①②③④⑤⑥⑦⑧⑨⑩"

            m_ItemNumber = value

            If value >= 1 And value <= 10 Then
                txtItemNumber.Text = Mid(strItemCount, value, 1)
            End If
        End Set
    End Property

    Public Property ReadPos() As Integer
        Get
            ReadPos = CInt(numReadPos.Value)
        End Get
        Set(ByVal value As Integer)
            ' NumericUpDown rejects values outside its Minimum and Maximum with an exception. A
            ' value it accepts also fires ValueChanged, and so ChangePos.
            numReadPos.Value = value
        End Set
    End Property

    Public Property ReadBytes() As Integer
        Get
            ReadBytes = CInt(numReadBytes.Value)
        End Get
        Set(ByVal value As Integer)
            numReadBytes.Value = value
        End Set
    End Property

    Public Property EditFlag() As Integer
        Get
            EditFlag = cmbEdit.SelectedIndex
        End Get
        Set(ByVal value As Integer)
            ' Out-of-range indices are ignored without error, so the current selection is kept.
            If value < 0 Or value >= cmbEdit.Items.Count Then Exit Property
            cmbEdit.SelectedIndex = value
        End Set
    End Property

    Public Property TrimSpace() As Boolean
        Get
            TrimSpace = chkTrim.Checked
        End Get
        Set(ByVal value As Boolean)
            chkTrim.Checked = value
        End Set
    End Property


    Public Property BinEndian() As Integer
        Get
            BinEndian = cmbBinSeq.SelectedIndex
        End Get
        Set(ByVal value As Integer)
            ' Same guard as EditFlag, so an invalid endian index leaves cmbBinSeq unchanged.
            If value < 0 Or value >= cmbBinSeq.Items.Count Then Exit Property
            cmbBinSeq.SelectedIndex = value
        End Set
    End Property

    Public Property DecNumber() As Integer
        Get
            DecNumber = CInt(numDec.Value)
        End Get
        Set(ByVal value As Integer)
            numDec.Value = value
        End Set
    End Property

    Function SettingHex() As String
        Dim SettingString$ = ""
        Dim ParamHex() As Byte
        Dim i As Integer

        ParamHex = GetSettingBytes()

        ' Each byte becomes two uppercase hex digits. For example, position 10, 4 bytes, type 2,
        ' no trim, endian 1, 2 decimals, sign on and comma off give "0A04020001020100".
        For i = 0 To 7
            SettingString = SettingString & ParamHex(i).ToString("X2")
        Next
        Return SettingString

    End Function

    Function SetSettingHex(ByVal value As String) As Boolean
        Dim StrTemp$ = ""
        Dim ParamHex(8) As Byte
        Dim i As Integer
        Dim Ret As Boolean


        ' Reads the pairs at character positions 1, 3, …, 15. A non-hex pair makes Convert.ToByte
        ' throw, and this method does not catch it.
        For i = 0 To 7
            StrTemp = Mid(value, i * 2 + 1, 2)
            ParamHex(i) = Convert.ToByte(StrTemp, 16)
        Next
        SetSettingBytes(ParamHex)


        Return Ret
    End Function

    Private Function GetSettingBytes() As Byte()

        Dim ParamHex(8) As Byte

        ' Convert.ToByte rounds the Decimal and throws when it is outside 0 to 255. CByte below
        ' also throws when a combo has no selection (-1).
        ParamHex(0) = Convert.ToByte(numReadPos.Value)          ' 先頭位置
        ParamHex(1) = Convert.ToByte(numReadBytes.Value)         ' 読込バイト数
        ParamHex(2) = CByte(cmbEdit.SelectedIndex)               ' 変換タイプ(文字データ、数値データ)
        If chkTrim.Checked Then
            ParamHex(3) = &H1                                   ' スペーストリム
        Else
            ParamHex(3) = &H0
        End If
        ParamHex(4) = CByte(cmbBinSeq.SelectedIndex)             ' エンディアン(L/E, B/E)
        ParamHex(5) = Convert.ToByte(numDec.Value)               ' 小数点位置
        If chkSign.Checked Then
            ParamHex(6) = &H1                                   ' 符号先頭フラグ
        Else
            ParamHex(6) = &H0
        End If
        If chkComma.Checked Then
            ParamHex(7) = &H1                                   ' 三桁カンマフラグ
        Else
            ParamHex(7) = &H0
        End If

        GetSettingBytes = ParamHex


    End Function

    Private Function SetSettingBytes(ByVal SetValue() As Byte) As Boolean

        Dim Ret As Boolean

        ' A shorter array is rejected before any control is touched.
        If SetValue.Length < 8 Then Return Ret

        ' Fields are assigned in byte order. If one value is out of range for its control, the
        ' exception is discarded and the fields after it keep their old values.
        Try
            ' Setting these two values raises ChangePos through their ValueChanged handlers, so
            ' loading settings also notifies the parent.
            numReadPos.Value = SetValue(0)
            numReadBytes.Value = SetValue(1)
            cmbEdit.SelectedIndex = SetValue(2)
            If SetValue(3) = &H1 Then
                chkTrim.Checked = True
            Else
                chkTrim.Checked = False
            End If
            cmbBinSeq.SelectedIndex = SetValue(4)
            numDec.Value = SetValue(5)
            If SetValue(6) = &H1 Then
                chkSign.Checked = True
            Else
                chkSign.Checked = False
            End If
            If SetValue(7) = &H1 Then
                chkComma.Checked = True
            Else
                chkComma.Checked = False
            End If
        Catch ex As Exception

        End Try
        Return Ret
    End Function

    Private Sub numReadPos_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles numReadPos.ValueChanged
        ChangePosProperty()
    End Sub

    Private Sub numReadBytes_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles numReadBytes.ValueChanged
        ' A byte count of zero is marked pink as a visual warning, and the event is still raised.
        If numReadBytes.Value = 0 Then
            numReadBytes.BackColor = Color.Pink
        Else
            numReadBytes.BackColor = Color.White
        End If
        ChangePosProperty()
    End Sub

    ''' <summary>
    ''' Both ValueChanged handlers call this, so the parent always receives the current pair, never
    ''' just the value that changed.
    ''' </summary>
    Private Sub ChangePosProperty()

        Dim nPos As Integer
        Dim nBytes As Integer

        nPos = CInt(numReadPos.Value)
        nBytes = CInt(numReadBytes.Value)

        RaiseEvent ChangePos(Me, nPos, nBytes)


    End Sub


    ''' <summary>
    ''' Resets only the conversion options. The read position and byte count are kept. SetMode is
    ''' called directly because SelectedIndexChanged fires only when the index actually changes.
    ''' </summary>
    Sub SetDefault()


        cmbEdit.SelectedIndex = 1
        cmbBinSeq.SelectedIndex = 0
        chkTrim.Checked = False
        numDec.Value = 0
        chkSign.Checked = False
        chkComma.Checked = False
        SetMode()

    End Sub

    Sub SetEnabled(ByVal Enabled As Boolean)
        txtItemNumber.Enabled = Enabled
        numReadPos.Enabled = Enabled
        numReadBytes.Enabled = Enabled
        cmbEdit.Enabled = Enabled
        cmbBinSeq.Enabled = Enabled
        chkTrim.Enabled = Enabled
        numDec.Enabled = Enabled
        chkSign.Enabled = Enabled
        chkComma.Enabled = Enabled
        ' SetMode runs only when enabling, so it re-disables the options that the current
        ' conversion type does not use.
        If Enabled = True Then
            SetMode()
        End If
        ' This last assignment wins, so cmbEdit ends up disabled whatever Enabled is.
        cmbEdit.Enabled = False

    End Sub

    ''' <summary>
    ''' The check boxes and combos each forward their clicks as Selected, in the same way as a click
    ''' on the control itself.
    ''' </summary>
    Private Sub chkTrim_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkTrim.Click
        RaiseEvent Selected(m_ItemNumber)
        Exit Sub
    End Sub

    Private Sub chkSign_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkSign.Click
        RaiseEvent Selected(m_ItemNumber)
        Exit Sub
    End Sub

    Private Sub chkComma_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkComma.Click
        RaiseEvent Selected(m_ItemNumber)
        Exit Sub
    End Sub

    Private Sub cmbBinSeq_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbBinSeq.Click
        RaiseEvent Selected(m_ItemNumber)
        Exit Sub
    End Sub

    Private Sub cmbEdit_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbEdit.Click
        RaiseEvent Selected(m_ItemNumber)
        Exit Sub
    End Sub

    ''' <summary>
    ''' Switching the conversion type immediately updates which option widgets can be used.
    ''' </summary>
    Private Sub cmbEdit_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbEdit.SelectedIndexChanged
        SetMode()
    End Sub

    Private Sub SetMode()
        ' Type 0 disables every option, type 1 allows only trimming, and type 2 allows endian,
        ' decimals, sign and comma. Any other index leaves the widgets as they are.
        If cmbEdit.SelectedIndex = 0 Then
            chkTrim.Enabled = False
            cmbBinSeq.Enabled = False
            numDec.Enabled = False
            chkSign.Enabled = False
            chkComma.Enabled = False
        End If
        If cmbEdit.SelectedIndex = 1 Then
            chkTrim.Enabled = True
            cmbBinSeq.Enabled = False
            numDec.Enabled = False
            chkSign.Enabled = False
            chkComma.Enabled = False
        End If
        If cmbEdit.SelectedIndex = 2 Then
            chkTrim.Enabled = False
            cmbBinSeq.Enabled = True
            numDec.Enabled = True
            chkSign.Enabled = True
            chkComma.Enabled = True
        End If
    End Sub
End Class
