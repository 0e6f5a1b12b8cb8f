Imports System.Reflection
Imports System.Windows.Forms
Imports Xunit

''' <summary>
''' xUnit builds a new instance for each test, so row and changes start fresh.
''' </summary>
Public Class ItemConfigTests
    Private ReadOnly row As New Global.ItemConfig.ItemConfig()
    Private ReadOnly changes As New List(Of String)

    Public Sub New()
        ' Records each ChangePos as "position,bytes".
        AddHandler row.ChangePos, Sub(sender, nReadPos, nReadBytes) changes.Add(nReadPos & "," & nReadBytes)
    End Sub

    Private Function Field(ByVal name As String) As Control
        ' Looks up a child control by its Name.
        Return row.Controls(name)
    End Function

    Private Shared Sub Click(ByVal control As Control)
        ' OnClick is protected, so reflection calls it to raise Click without a window or a mouse.
        GetType(Control).GetMethod("OnClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(control, {EventArgs.Empty})
    End Sub

    <Fact>
    Public Sub SettingHexWritesTheRowAfterSetDefault()
        row.SetDefault()
        row.ReadPos = 10
        row.ReadBytes = 4
        ' SettingHex writes 8 bytes as 16 hex digits: first the position (10 = 0A) and the byte
        ' count (04), then 01, the conversion type that SetDefault leaves.
        Assert.Equal("0A04010000000000", row.SettingHex())
    End Sub

    <Fact>
    Public Sub ItemNumberShowsCircledDigitsFromOneToTen()
        row.ItemNumber = 3
        ' Circled digits cover 1 to 10; 11 is stored, but the text keeps the last digit shown.
        Assert.Equal("③", Field("txtItemNumber").Text)
        row.ItemNumber = 10
        Assert.Equal("⑩", Field("txtItemNumber").Text)
        row.ItemNumber = 11
        Assert.Equal(11, row.ItemNumber)
        Assert.Equal("⑩", Field("txtItemNumber").Text)
    End Sub

    <Fact>
    Public Sub PositionAndByteCountTellTheParentAndZeroBytesShowPink()
        row.ReadPos = 5
        row.ReadBytes = 0
        ' A fresh row has a byte count of 1, so setting only the position reports 5,1.
        Assert.Equal({"5,1", "5,0"}, changes)
        Assert.Equal(Drawing.Color.Pink, Field("numReadBytes").BackColor)
        ' 112 is accepted, and the field turns white again.
        row.ReadBytes = 112
        Assert.Equal(Drawing.Color.White, Field("numReadBytes").BackColor)
        Assert.Equal(112, row.ReadBytes)
    End Sub

    <Fact>
    Public Sub OptionsAreSetAndReadThroughTheirProperties()
        row.SetDefault()
        row.EditFlag = 2
        row.TrimSpace = True
        row.BinEndian = 1
        row.DecNumber = 3
        Assert.Equal({2, 1, 3}, {row.EditFlag, row.BinEndian, row.DecNumber})
        Assert.True(row.TrimSpace)
        ' The byte order is position, bytes, type, trim, endian, decimals, then two more bytes.
        Assert.Equal("0001020101030000", row.SettingHex())
        ' Indexes outside the lists are ignored.
        row.EditFlag = 3
        row.BinEndian = -1
        Assert.Equal({2, 1}, {row.EditFlag, row.BinEndian})
    End Sub

    <Theory>
    <InlineData(0, False, False, False)>
    <InlineData(1, True, False, False)>
    <InlineData(2, False, True, True)>
    Public Sub OnlyTheFieldsThatFitTheConversionTypeAreEnabled(ByVal type As Integer, ByVal trim As Boolean, ByVal binary As Boolean, ByVal number As Boolean)
        ' Type 0 enables none of these fields, type 1 only trimming, and type 2 the byte order and
        ' the three number fields.
        row.SetDefault()
        row.EditFlag = type
        Assert.Equal(trim, Field("chkTrim").Enabled)
        Assert.Equal(binary, Field("cmbBinSeq").Enabled)
        Assert.Equal({number, number, number}, {Field("numDec").Enabled, Field("chkSign").Enabled, Field("chkComma").Enabled})
    End Sub

    <Fact>
    Public Sub SetEnabledDisablesEveryFieldOrNarrowsToTheTypeAndKeepsTheTypeFixed()
        row.SetDefault()
        row.SetEnabled(False)
        ' SetEnabled(False) disables every child control. SetEnabled(True) re-enables them
        ' according to the type, which is 1 after SetDefault, and leaves the type box cmbEdit
        ' disabled.
        Assert.All(row.Controls.Cast(Of Control)(), Sub(c) Assert.False(c.Enabled))
        row.SetEnabled(True)
        Assert.True(Field("numReadPos").Enabled And Field("chkTrim").Enabled)
        Assert.False(Field("numDec").Enabled Or Field("cmbEdit").Enabled)
    End Sub

    <Fact>
    Public Sub ASettingSurvivesSettingHexThenSetSettingHexOnAnotherRow()
        row.SetDefault()
        row.ReadPos = 100
        row.ReadBytes = 12
        row.EditFlag = 2
        row.BinEndian = 1
        row.DecNumber = 8
        row.TrimSpace = True
        Dim other As New Global.ItemConfig.ItemConfig()
        other.SetDefault()
        other.SetSettingHex(row.SettingHex())
        ' Every field survives the round trip: 100 = 64 and 12 = 0C.
        Assert.Equal("640C020101080000", other.SettingHex())
        Assert.Equal({100, 12, 2, 1, 8}, {other.ReadPos, other.ReadBytes, other.EditFlag, other.BinEndian, other.DecNumber})
    End Sub

    <Fact>
    Public Sub SetSettingHexRaisesChangePos()
        row.SetDefault()
        row.SetSettingHex("0304010000000000")
        ' The position is applied first, while the byte count is still 1, and then the byte count.
        Assert.Equal({"3,1", "3,4"}, changes)
    End Sub

    <Fact>
    Public Sub SetSettingHexWithTextThatIsNotHexLeavesTheRowAsItWas()
        row.SetDefault()
        row.SetSettingHex("0A04020101030101")
        ' The non-hex digits throw FormatException, and no field has changed.
        Assert.ThrowsAny(Of FormatException)(Function() row.SetSettingHex("0B05010000XY0000"))
        Assert.Equal("0A04020101030101", row.SettingHex())
    End Sub

    <Fact>
    Public Sub SetSettingHexWithAByteOutOfRangeKeepsTheFieldsAppliedBeforeIt()
        row.SetDefault()
        row.SetSettingHex("0A04020101030101")
        ' Type 5 is out of range, so only the position (0x14) and byte count (0x08) change; the
        ' later bytes keep 020101030101.
        row.SetSettingHex("1408050000000000")
        Assert.Equal("1408020101030101", row.SettingHex())
        row.SetSettingHex("1E10000100090000")
        ' Here type 0, trim 1 and endian 0 are applied, decimals 9 is refused, and the last two
        ' bytes stay 01 01.
        Assert.Equal("1E10000100030101", row.SettingHex())
    End Sub

    <Fact>
    Public Sub ClickingTheRowOrAnyFieldSelectsIt()
        Dim selected As New List(Of Integer)
        AddHandler row.Selected, Sub(number) selected.Add(number)
        row.ItemNumber = 4
        Click(row)
        ' Clicking the row and each listed field raises Selected with ItemNumber 4, six times in
        ' all.
        For Each name In {"chkTrim", "chkSign", "chkComma", "cmbBinSeq", "cmbEdit"}
            Click(Field(name))
        Next
        Assert.Equal({4, 4, 4, 4, 4, 4}, selected)
    End Sub
End Class
