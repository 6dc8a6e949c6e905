''' <summary>
''' Small window, without close or system buttons, whose fill-docked label shows one status line.
''' </summary>
Friend Class frmInfo
    Inherits Form

    Friend lblInfo As New Label With {.Dock = DockStyle.Fill}

    Sub New()
        Me.Text = "Info"
        Me.ControlBox = False
        Me.ClientSize = New Size(250, 40)
        Call Me.Controls.Add(Me.lblInfo)
    End Sub
End Class
