' Example: a form with four ItemConfig rows. The label below them shows the SettingHex of the row
' that raised ChangePos or Selected.
Public Class ExampleForm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Kept in ItemNumber order, so Row_Selected finds row n at index n - 1.
    ''' </summary>
    Private ReadOnly rows As New List(Of Global.ItemConfig.ItemConfig)
    ''' <summary>
    ''' Its top, 4 * 34 + 4 = 140, is 4 pixels below where a fifth row would start, so it sits under
    ''' the four rows.
    ''' </summary>
    Private ReadOnly setting As New System.Windows.Forms.Label With {.AutoSize = True, .Top = 4 * 34 + 4}

    Public Sub New()
        Text = "ItemConfig"
        AutoSize = True
        For i = 1 To 4
            Dim row As New Global.ItemConfig.ItemConfig()
            row.ItemNumber = i
            row.SetDefault()
            ' Rows stand 34 pixels apart, at tops 0, 34, 68 and 102.
            row.Top = (i - 1) * 34
            AddHandler row.ChangePos, AddressOf Row_ChangePos
            AddHandler row.Selected, AddressOf Row_Selected
            rows.Add(row)
            Controls.Add(row)
        Next
        Controls.Add(setting)
    End Sub

    Private Sub Row_ChangePos(ByVal sender As Global.ItemConfig.ItemConfig, ByVal nReadPos As Integer, ByVal nReadBytes As Integer)
        setting.Text = "Item " & sender.ItemNumber & ": " & sender.SettingHex()
    End Sub

    Private Sub Row_Selected(ByVal itemNumber As Integer)
        ' Position and byte count go in as 0 because Row_ChangePos shows only the sender's
        ' SettingHex.
        Row_ChangePos(rows(itemNumber - 1), 0, 0)
    End Sub

    Public Shared Sub Main()
        System.Windows.Forms.Application.Run(New ExampleForm())
    End Sub
End Class
