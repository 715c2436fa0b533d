''' <summary>
''' The DWGsync status box: a small borderless strip with the status text (syncBoxT) and a check box
''' (Scroll1) that mirrors Scroll Lock. MyCommands shows it, sizes and places it, and fills both.
''' </summary>
Public Class syncBox1
    Inherits System.Windows.Forms.Form

    Public Sub New()
        Dim syncBoxT As New Label With {.Name = "syncBoxT", .Location = New Point(0, 0), .Size = New Size(180, 18)}
        Dim Scroll1 As New CheckBox With {.Name = "Scroll1", .Text = "Scroll Lock", .Location = New Point(184, 0), .Size = New Size(100, 18)}
        FormBorderStyle = Windows.Forms.FormBorderStyle.None
        ShowInTaskbar = False
        StartPosition = FormStartPosition.Manual
        Size = New Size(290, 18)
        Controls.Add(syncBoxT)
        Controls.Add(Scroll1)
    End Sub

End Class
