''' <summary>
''' The program's message window: Label1 holds the message, OK closes it.
''' </summary>
Public Class _okno_
    Inherits System.Windows.Forms.Form

    Friend WithEvents Label1 As New Label With {.Location = New Point(12, 12), .Size = New Size(360, 60)}
    Friend WithEvents Button1 As New Button With {.Text = "OK", .Location = New Point(150, 80), .DialogResult = DialogResult.OK}

    Public Sub New()
        Text = "Etiuda"
        ClientSize = New Size(384, 115)
        Controls.Add(Label1)
        Controls.Add(Button1)
        AcceptButton = Button1
    End Sub
End Class
