''' <summary>
''' Transfer dialog: Start disables itself and runs Read_Comport with RorW, True to read and False
''' to write. The job advances ProgressBar1 per block and enables Start again when it ends.
''' </summary>
Public Class Form2
    Inherits Form
    Friend WithEvents Button1 As New Button() With {.Text = "Start", .Location = New Point(20, 60)}
    Friend ProgressBar1 As New ProgressBar() With {.Location = New Point(20, 20), .Size = New Size(260, 23)}
    'True 读取, False 写入
    Public RorW As Boolean

    Public Sub New()
        ClientSize = New Size(300, 100)
        Controls.AddRange(New Control() {ProgressBar1, Button1})
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Button1.Enabled = False
        Read_Comport(RorW)
    End Sub
End Class
