Imports System.Reflection
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' xUnit makes a new instance for each test and disposes it afterwards, which stops that test's
''' radio. Tests run one at a time because they share Port, MemFile and the module state.
''' </summary>
Public Class Tests
    Implements IDisposable
    Private Const Port As String = "/dev/ttyUSB9"
    Private Shared ReadOnly Here As String = AppDomain.CurrentDomain.BaseDirectory
    Private Shared ReadOnly MemFile As String = IO.Path.Combine(Here, "radio.mem")
    Private Shared Peer As Process

    ' The stand-in radio on a pseudo-terminal at Port, with the given memory (Nothing: no file), or
    ' another program in its place.
    Private Sub StartRadio(mem() As Byte, Optional program As String = Nothing)
        Dispose()
        ' Deleting the file first means Nothing gives a radio whose memory starts all FF.
        IO.File.Delete(MemFile)
        If mem IsNot Nothing Then IO.File.WriteAllBytes(MemFile, mem)
        If program Is Nothing Then program = "mono " & IO.Path.Combine(Here, "Radio.exe") & " " & MemFile
        ' socat creates a pseudo-terminal linked at Port and runs the program on its other end;
        ' the pause gives it time to make the link before the form opens it.
        Peer = Process.Start(New ProcessStartInfo("socat", "PTY,link=" & Port & ",raw,echo=0 EXEC:'" & program & "'") With {.UseShellExecute = False})
        Threading.Thread.Sleep(1000)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Peer Is Nothing Then Exit Sub
        ' socat ends by itself once the port is closed, which may fall between the check and the kill.
        Try
            If Not Peer.HasExited Then Peer.Kill()
        Catch ex As ComponentModel.Win32Exception When Peer.HasExited
        End Try
        Peer.WaitForExit()
        Peer = Nothing
    End Sub

    ' A fresh main window, shown as the program shows it, set to the radio's port.
    Private Shared Function Start() As Form1
        ' Disposing every form, default instances included, makes My.Forms build a new Form1 whose
        ' Load resets the memory image. Copying to an array keeps the loop off the changing
        ' OpenForms list.
        For Each f As Form In Application.OpenForms.Cast(Of Form)().ToArray()
            f.Dispose()
        Next
        My.Forms.Form1.Show()
        My.Forms.Form1.COMStatus.Text = Port
        Return My.Forms.Form1
    End Function

    ' Runs a command of Form1 as a user would: picks Port on Form3 or presses Button1 on Form2, and
    ' closes each message box, returning what was shown.
    Private Shared Function Run(command As Button) As List(Of String)
        Dim said As New List(Of String)
        Dim clicked As Boolean
        ' A WinForms timer ticks on the UI thread and keeps ticking inside the modal loops of
        ' ShowDialog and message boxes, so it can act while PerformClick below is blocked.
        Dim t As New Timer With {.Interval = 100}
        AddHandler t.Tick,
            Sub()
                For Each f As Form In Application.OpenForms.Cast(Of Form)().ToArray()
                    If Not f.Visible Then Continue For
                    If f.GetType().Name = "MessageBoxForm" Then
                        ' MessageBoxForm and msgbox_text are Mono's own names, read by reflection
                        ' to record the text.
                        said.Add(f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f))
                        f.Close()
                    ElseIf TypeOf f Is Form3 Then
                        ' First throws when Port is not listed, which fails the test.
                        Dim choice As RadioButton = My.Forms.Form3.GroupBox1.Controls.Cast(Of RadioButton)().First(Function(r) r.Text = Port)
                        said.Add(choice.Text & If(choice.Enabled, " enabled", " disabled"))
                        choice.Checked = True
                        My.Forms.Form3.OK.PerformClick()
                    ElseIf TypeOf f Is Form2 And Not clicked Then
                        ' Set at once, so later ticks during the job do not press Start again.
                        clicked = True
                        ' Posted, so that this tick ends and the timer goes on during the job's message boxes.
                        f.BeginInvoke(New Action(AddressOf My.Forms.Form2.Button1.PerformClick))
                    ElseIf TypeOf f Is Form2 And said.Count > 0 Then
                        ' Closes Form2 once something has been said, ending the dialog where
                        ' Read_Comport leaves it open, as after a write or no answer.
                        f.Close()
                    End If
                Next
            End Sub
        t.Start()
        command.PerformClick()
        t.Dispose()
        Return said
    End Function

    ' 234 bytes of radio memory: all FF but the 13-byte blocks given by number.
    Private Shared Function Memory(ParamArray blocks() As Object) As Byte()
        Dim mem As Byte() = Enumerable.Repeat(CByte(&HFF), 234).ToArray()
        For i As Integer = 0 To blocks.Length - 1 Step 2
            ' Arguments come in pairs: a block number, then its 13 bytes, copied at number times
            ' 13.
            CType(blocks(i + 1), Byte()).CopyTo(mem, blocks(i) * 13)
        Next
        Return mem
    End Function

    ' A channel's block: frequencies in 10 Hz and tone codes, low byte first, then the flags.
    Private Shared Function Channel(rx As Integer, tx As Integer, rxTone As Integer, txTone As Integer, flags As Byte) As Byte()
        ' Four bytes of rx, four of tx, two per tone and the flags make the 13-byte block.
        Return BitConverter.GetBytes(rx).Concat(BitConverter.GetBytes(tx)).Concat(New Byte() {rxTone And 255, rxTone >> 8, txTone And 255, txTone >> 8, flags}).ToArray()
    End Function

    Private Shared Function Row(f As Form1, i As Integer, Optional columns As Integer = 5) As String()
        Return Enumerable.Range(1, columns).Select(Function(c) CStr(f.DGV(c, i).Value) & "").ToArray()
    End Function

    <Fact>
    Sub StartOpensTheMainWindowOnAnEmptyRadio()
        ' Disposing this Form1 makes OnCreateMainForm below create the main form itself, as the
        ' program does at start.
        Start().Dispose()
        My.Application.GetType().GetMethod("OnCreateMainForm", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(My.Application, Nothing)
        My.Forms.Form1.Show()
        Dim f As Form1 = My.Forms.Form1
        Assert.Equal(16, f.DGV.Rows.Count)
        Assert.Equal(Enumerable.Range(1, 16), Enumerable.Range(0, 16).Select(Function(i) CInt(f.DGV(0, i).Value)))
        ' Every block but 16, which is settings row 21, is all FF.
        Assert.All(Enumerable.Range(0, 234).Where(Function(i) i \ 13 <> 16), Sub(i) Assert.Equal(&HFF, ReadData(5 + i \ 13, 4 + i Mod 13)))
        ' Row 21 as the controls show: every box unticked, so only CheckBox4's inverted bit is set.
        Assert.Equal(&H10, ReadData(21, 4))
        ' 02 and the character codes of CommandLoad's text; the last is unshifted because
        ' ReadData(21, 9) is 0 at load.
        Assert.Equal(New Byte() {2, &H54, &H33, &H33, &H39, &H52, &H41, &H4D}, Enumerable.Range(0, 8).Select(Function(i) WriteBuf(1, i)))
        ' The last read command asks for block 17, at address 17 × 13 = 221, DD in hex.
        Assert.Equal(New Byte() {&H52, 0, &HDD, &HD}, Enumerable.Range(0, 4).Select(Function(i) WriteBuf(22, i)))
    End Sub

    <Fact>
    Sub PortChoiceShowsInTheMainWindow()
        StartRadio(Nothing)
        Dim f As Form1 = Start()
        ' Set to a different name first, so the assertion proves the pick was copied. Form3 shows
        ' no message, so only the port's state is recorded.
        f.COMStatus.Text = "COM1"
        Assert.Equal({Port & " enabled"}, Run(f.PortButton))
        Assert.Equal(Port, f.COMStatus.Text)
    End Sub

    <Fact>
    Sub ReadFillsTheGridAndSettings()
        ' Block 16 holds the settings: 49 sets CheckBox2's bit 1, ComboBox8's field to 8 (index 2)
        ' and ComboBox7's bit 64. The next four bytes go to ComboBox2 to ComboBox5.
        Dim mem As Byte() = Memory(0, Channel(14550000, 14550000, &H885, &H8013, &HFF),
                                   1, Channel(14600000, 14660000, &HC013, &HFFFF, &H12),
                                   2, Channel(14700000, 14700000, &H885, &H885, &HFD),
                                   4, Channel(43500000, 43500000, &HFFFF, &HFFFF, &HFF),
                                   16, New Byte() {&H49, 3, 1, 4, 1, 15, 0, 0, 0, 0, 0, 0, 0})
        StartRadio(mem)
        Dim f As Form1 = Start()
        Assert.Equal({"Read done"}, Run(f.ReadButton))
        Assert.Equal({"145.50000", "88.5", "145.50000", "D023N", "1"}, Row(f, 0))
        ' Flags 12 set bit 16, so column 5 shows 1. Bit 2 belongs to no option column, so columns
        ' 6 to 11 show 0.
        Assert.Equal({"146.00000", "D023I", "146.60000", "OFF", "1", "0", "0", "0", "0", "0", "0"}, Row(f, 1, 11))
        Assert.Equal({"147.00000", "Encrypted", "147.00000", "Encrypted", "1"}, Row(f, 2))
        Assert.Equal({"", "", "", "", ""}, Row(f, 3))
        Assert.Equal({"435.00000", "OFF", "435.00000", "OFF", "1"}, Row(f, 4))
        ' Index 1 is the 400 to 480 band.
        Assert.Equal(1, f.ComboBox1.SelectedIndex)
        Assert.Equal({False, True, True}, {f.CheckBox1.Checked, f.CheckBox2.Checked, f.CheckBox4.Checked})
        Assert.Equal({3, 1, 4, 1, 1, 2, 0}, {f.ComboBox2, f.ComboBox3, f.ComboBox4, f.ComboBox5, f.ComboBox7, f.ComboBox8, f.ComboBox10}.Select(Function(c) c.SelectedIndex))
        ' The edits that the read itself makes leave the memory as the radio gave it.
        Assert.Equal(mem, Enumerable.Range(0, 234).Select(Function(i) ReadData(5 + i \ 13, 4 + i Mod 13)))
    End Sub

    <Fact>
    Sub ReadErrorsAreReported()
        Dim f As Form1 = Start()
        f.COMStatus.Text = "/dev/ttyUSB_none"
        Assert.Equal({"Port does not exist or is occupied"}, Run(f.ReadButton))
        ' A program that never answers makes both Connect attempts time out.
        StartRadio(Nothing, "sleep 30")
        f.COMStatus.Text = Port
        Assert.Equal({"No answer from the radio"}, Run(f.ReadButton))
        ' The password block holds the bytes that a written 1234 leaves, so 9999 fails SendStart's
        ' comparison and the grid stays empty.
        StartRadio(Memory(17, New Byte() {&H31, &H32, &H33, &H34, &HFF, &HFF, &HFF, &HFF, &HFF, &HFF, &HFF, &HFF, &HFF}))
        f.TextBox1.Text = "9999"
        Assert.Equal({"Wrong password"}, Run(f.ReadButton))
        Assert.Equal("", f.DGV(1, 0).Value & "")
    End Sub

    <Fact>
    Sub EditsAreWrittenAndReadBack()
        StartRadio(Nothing)
        Dim f As Form1 = Start()
        Dim edits As String() = {"146.52500", "D023I", "146.52500", "100.0"}
        For c As Integer = 1 To 4
            f.DGV(c, 0).Value = edits(c - 1)
        Next
        ' 0 clears the first option column's bit.
        f.DGV(5, 0).Value = "0"
        f.CheckBox1.Checked = True
        f.ComboBox3.SelectedIndex = 2
        f.TextBox2.Text = "1234"
        Assert.Equal({"Write done"}, Run(f.WriteButton))
        Dim mem As Byte() = IO.File.ReadAllBytes(MemFile)
        ' D023I gives C013, 100.0 gives 1000, and the cleared bit turns flags FF into EF.
        Assert.Equal(Channel(14652500, 14652500, &HC013, &H1000, &HEF), mem.Take(13))
        ' Settings bytes 4 to 6: CheckBox1's bit 2 plus CheckBox4's inverted bit 16 give 12,
        ' followed by ComboBox2's index 0 and ComboBox3's 2.
        Assert.Equal(New Byte() {&H12, 0, 2}, mem.Skip(16 * 13).Take(3))
        Assert.Equal(New Byte() {&H31, &H32, &H33, &H34, &HFF}, mem.Skip(17 * 13).Take(5))

        f = Start()
        f.TextBox1.Text = "1234"
        Assert.Equal({"Read done"}, Run(f.ReadButton))
        Assert.Equal(edits.Concat({"0"}), Row(f, 0))
        Assert.True(f.CheckBox1.Checked)
        Assert.Equal(2, f.ComboBox3.SelectedIndex)

        ' The same text in both boxes clears the password.
        f.TextBox2.Text = "1234"
        Assert.Equal({"Write done"}, Run(f.WriteButton))
        Assert.Equal({"", ""}, {f.TextBox1.Text, f.TextBox2.Text})
        ' The cleared password leaves its block all FF again.
        Assert.All(IO.File.ReadAllBytes(MemFile).Skip(17 * 13).Take(8), Sub(b) Assert.Equal(&HFF, b))

        ' A radio that refuses the start (15 for 06) but takes every block gets nothing written.
        Dim refusing As String = IO.Path.Combine(Here, "refusing.sh")
        ' The script accepts the handshake and sends eight bytes for 02. It then answers 15
        ' instead of 06, so SendStart fails and Read_Comport reports a wrong password before
        ' WriteData runs.
        IO.File.WriteAllText(refusing, "r() { dd bs=1 count=$1 of=/dev/null status=none; }; r 8; printf '\006'; r 1; printf 12345678; r 1; printf '\025'; " &
                                       "r 1; printf '\006'; for i in $(seq 18); do r 17; printf '\006'; done; cat >/dev/null")
        StartRadio(Nothing, "sh " & refusing)
        Assert.Equal({"Wrong password"}, Run(f.WriteButton))
    End Sub

    <Fact>
    Sub ChineseUiGetsChineseTexts()
        ' Set before Start, because Form1_Load reads the UI culture into LangFlag.
        Threading.Thread.CurrentThread.CurrentUICulture = New Globalization.CultureInfo("zh-CN")
        Try
            Dim f As Form1 = Start()
            Assert.True(LangFlag)
            Assert.Equal("密码错误", LangStr(1422))
            ' Calls ReadToLoad directly on a hand-set row, without a radio.
            ReadData(5, 7) = 0
            ReadData(5, 16) = 0
            ReadToLoad()
            Assert.Equal("加密", f.DGV(2, 0).Value)
        Finally
            ' The invariant culture is not zh, so the next Load turns LangFlag back off.
            Threading.Thread.CurrentThread.CurrentUICulture = Globalization.CultureInfo.InvariantCulture
        End Try
    End Sub
End Class
