''' <summary>
''' Main window whose channel grid and settings controls mirror ReadData, the radio memory image in
''' Module1. Grid edits write channel rows 5 to 20 and settings controls write row 21, and both
''' handlers do nothing while Forminit is set. Load builds an empty image, pushes the controls'
''' state into it, then builds the command bytes. Read and Write open Form2 to run the transfer,
''' Port opens Form3 to pick the port, and received serial bytes reach the transfer routines through
''' RRW and MSCOMMFlag.
''' </summary>
Public Class Form1
    Public CB1index As Integer
    ''' <summary>
    ''' Receive limits per ComboBox1 index, in the grid's frequency units; index 1 covers 400 to
    ''' 480.
    ''' </summary>
    Private ReadOnly BandMin() As Double = {136, 400}
    Private ReadOnly BandMax() As Double = {174, 480}
    '选项列 Column6-Column12 各占字节16的一位
    Private ReadOnly OptionBit() As Byte = {16, 8, 4, 1, 32, 64, 128}

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        LangFlag = Globalization.CultureInfo.CurrentUICulture.TwoLetterISOLanguageName = "zh"
        Com1Max = ComboBox1.Items.Count
        ComboBox1.SelectedIndex = 0
        DGV.Rows.Add(16)
        For i As Integer = 0 To 15
            DGV(0, i).Value = i + 1
        Next
        '空电台: 信道和密码全为 FF, 设置取自控件
        For r As Integer = 5 To 22
            For b As Integer = 4 To 16
                ' Row 21, the settings row, starts at zero so the replay below only has to set
                ' bits; every other row starts all FF, the empty value.
                ReadData(r, b) = If(r = 21, 0, &HFF)
            Next
        Next
        For Each c As Control In New Control() {CheckBox1, CheckBox2, CheckBox4, ComboBox2, ComboBox3, ComboBox4, ComboBox5, ComboBox7, ComboBox8, ComboBox10}
            Settings_Changed(c, e)
        Next
        ' CommandLoad folds ReadData(21, 9) into the handshake, so it must run after row 21 is
        ' set; that byte is still 0 here.
        CommandLoad()
    End Sub

    Private Sub ComboBox1_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboBox1.SelectedIndexChanged
        CB1index = ComboBox1.SelectedIndex
        RXFQMin = BandMin(CB1index)
        RXFQMax = BandMax(CB1index)
    End Sub

    Private Sub PortButton_Click(sender As Object, e As EventArgs) Handles PortButton.Click
        ' Disposing the default instance makes the next show a fresh Form3, whose Load lists the
        ' ports again.
        Form3.ShowDialog()
        Form3.Dispose()
    End Sub

    Private Sub ReadButton_Click(sender As Object, e As EventArgs) Handles ReadButton.Click, WriteButton.Click
        Form2.RorW = sender Is ReadButton
        Form2.Text = sender.Text
        Form2.ShowDialog()
    End Sub

    Private Sub SerialPort1_DataReceived(sender As Object, e As IO.Ports.SerialDataReceivedEventArgs) Handles SerialPort1.DataReceived
        ' Whatever bytes have arrived count as one reply, handed to Connect or ReadFQData through
        ' RRW and MSCOMMFlag, which they poll.
        Dim buf(SerialPort1.BytesToRead - 1) As Byte
        SerialPort1.Read(buf, 0, buf.Length)
        RRW = buf
        MSCOMMFlag = True
    End Sub

    ''' <summary>
    ''' A grid edit goes into the channel's row of ReadData, the inverse of what ReadToLoad reads.
    ''' </summary>
    Private Sub DGV_CellValueChanged(sender As Object, e As DataGridViewCellEventArgs) Handles DGV.CellValueChanged
        If Forminit Or e.RowIndex < 0 Then Exit Sub
        Dim r As Integer = e.RowIndex + 5
        Dim s As String = DGV(e.ColumnIndex, e.RowIndex).Value
        Select Case e.ColumnIndex
            Case 1, 3
                Dim fq As Long = &HFFFFFFFFL
                ' Frequency text becomes a whole count, low byte first: 146.52500 gives 14652500,
                ' and empty gives FFFFFFFF. Column 1 fills bytes 4 to 7, column 3 bytes 8 to 11.
                If s <> "" Then fq = CLng(Val(s) * 100000)
                For b As Integer = 0 To 3
                    ReadData(r, e.ColumnIndex * 2 + 2 + b) = (fq >> (8 * b)) And 255
                Next
            Case 2, 4
                '加密时不改
                If s = If(LangFlag, "加密", "Encrypted") Then Exit Sub
                Dim code As Integer = &HFFFF
                If s Like "D*" Then
                    ' A D code keeps the octal digits between the D and the last letter, marked
                    ' with 8000, or C000 after a final I: D023I gives 13 Or C000 = C013.
                    code = Val("&O" & Mid(s, 2, Len(s) - 2)) Or If(s Like "*I", &HC000, &H8000)
                ElseIf s <> "" And s <> "OFF" Then
                    ' Other tone text is ten times its value, read as hex digits: 100.0 gives 1000
                    ' hex. OFF or empty gives FFFF.
                    code = Val("&H" & CInt(Val(s) * 10))
                End If
                ReadData(r, e.ColumnIndex + 10) = code And 255
                ReadData(r, e.ColumnIndex + 11) = code >> 8
            Case 5 To 11
                Dim bit As Byte = OptionBit(e.ColumnIndex - 5)
                ' Each option column owns one bit of byte 16, which is set only when the chosen
                ' text is the column's second item.
                ReadData(r, 16) = ReadData(r, 16) And Not bit
                If CType(DGV.Columns(e.ColumnIndex), DataGridViewComboBoxColumn).Items.IndexOf(s) = 1 Then ReadData(r, 16) = ReadData(r, 16) Or bit
        End Select
    End Sub

    ''' <summary>
    ''' A settings edit goes into row 21 of ReadData, the inverse of what ReadToLoad reads.
    ''' </summary>
    Private Sub Settings_Changed(sender As Object, e As EventArgs) Handles CheckBox1.CheckedChanged, CheckBox2.CheckedChanged, CheckBox4.CheckedChanged,
            ComboBox2.SelectedIndexChanged, ComboBox3.SelectedIndexChanged, ComboBox4.SelectedIndexChanged, ComboBox5.SelectedIndexChanged,
            ComboBox7.SelectedIndexChanged, ComboBox8.SelectedIndexChanged, ComboBox10.SelectedIndexChanged
        If Forminit Then Exit Sub
        If sender Is CheckBox1 Then
            SetBits(2, If(CheckBox1.Checked, 2, 0))
        ElseIf sender Is CheckBox2 Then
            SetBits(1, If(CheckBox2.Checked, 1, 0))
        ElseIf sender Is CheckBox4 Then
            SetBits(16, If(CheckBox4.Checked, 0, 16))
        ElseIf sender Is ComboBox8 Then
            SetBits(12, ComboBox8.SelectedIndex * 4)
        ElseIf sender Is ComboBox7 Then
            SetBits(64, ComboBox7.SelectedIndex * 64)
        ElseIf sender Is ComboBox10 Then
            SetBits(128, ComboBox10.SelectedIndex * 128)
        Else
            'ComboBox2-ComboBox5 取字节5-8
            ReadData(21, Array.IndexOf(New Control() {ComboBox2, ComboBox3, ComboBox4, ComboBox5}, sender) + 5) = sender.SelectedIndex
        End If
    End Sub
    Private Sub SetBits(mask As Byte, value As Integer)
        ' Clears the mask's bits, then ORs in value, which must lie inside the mask or it spills
        ' into other settings.
        ReadData(21, 4) = (ReadData(21, 4) And Not mask) Or value
    End Sub
End Class
