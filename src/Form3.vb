''' <summary>
''' Port picker: Load adds a radio button for each serial port name, ten to a column, then
''' Get_PortName enables those it finds. OK copies the checked name into Form1's COMStatus and
''' closes.
''' </summary>
Public Class Form3
    Inherits Form
    Friend GroupBox1 As New GroupBox() With {.Text = "Port", .Location = New Point(10, 10), .AutoSize = True}
    Friend WithEvents OK As New Button() With {.Text = "OK"}

    Public Sub New()
        AutoSize = True
        Controls.AddRange(New Control() {GroupBox1, OK})
    End Sub

    Private Sub Form3_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim i As Integer = 0
        For Each Port_Name As String In System.IO.Ports.SerialPort.GetPortNames
            ' Button i sits in column i \ 10 and row i Mod 10, so the twelfth port lands at (140,
            ' 44).
            GroupBox1.Controls.Add(New RadioButton() With {.Text = Port_Name, .Location = New Point(10 + 130 * (i \ 10), 20 + 24 * (i Mod 10)), .Width = 120})
            i += 1
        Next
        OK.Location = New Point(10, GroupBox1.Bottom + 10)
        Get_PortName()
    End Sub

    Private Sub OK_Click(sender As Object, e As EventArgs) Handles OK.Click
        Set_comport()
        Close()
    End Sub
End Class
