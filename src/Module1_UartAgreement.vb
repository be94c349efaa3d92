' Runs a serial exchange with a device. Form3's radio buttons and Form1.COMStatus pick the port,
' and CommandLoad builds the command bytes into WriteBuf rows. Read_Comport then opens the port
' and runs Connect, SendStart, and either WriteData or ReadFQData. StrData parses hex text into
' WriteBuf(row, index) and records the last index in ComD(row). Replies land in the shared array
' RRW, read either directly after busy-wait loops bounded by TIMEREAD or, in Connect and
' ReadFQData, after polling MSCOMMFlag. CommandLoad must run before any exchange, because it sets
' TIMEREAD and fills the rows the other methods send.
Imports System.IO.Ports
Module Module1_UartAgreement
    ''' <summary>
    ''' Counts loop passes, not time, for every busy-wait below. CommandLoad sets it to 400000;
    ''' while it is still 0, each wait ends after one pass and reports a timeout.
    ''' </summary>
    Public TIMEREAD As Int64
    ''' <summary>
    ''' Connect and ReadFQData clear this before each send and then poll it, relying on it being set
    ''' and RRW being filled once a reply has arrived.
    ''' </summary>
    Public MSCOMMFlag As Boolean
    Public APt As RadioButton
    ''' <summary>
    ''' Set to 1 during Connect's handshake and to 0 during ReadFQData's block reads; nothing in
    ''' this module reads it back.
    ''' </summary>
    Public ReceivedType As Integer
    Sub UART_Init()
        ' 9600 baud, 8 data bits, no parity, one stop bit, with RTS and DTR raised; Read_Comport
        ' calls this after assigning PortName and before Open.
        With Form1.SerialPort1
            .BaudRate = 9600
            .Parity = Parity.None
            .DataBits = 8
            .StopBits = StopBits.One
            .RtsEnable = True
            .DtrEnable = True
        End With
    End Sub
    Sub Get_PortName()
        Dim Ports() As String
        Dim Port As RadioButton
        Dim Port_Name As String
        ' Every control in GroupBox1 must be a RadioButton, or the typed For Each throws
        ' InvalidCastException. All buttons are disabled first, so only ports present now end up
        ' enabled.
        For Each Port In Form3.GroupBox1.Controls
            Port.Enabled = False
        Next
        Ports = System.IO.Ports.SerialPort.GetPortNames
        For Each Port_Name In Ports
            For Each Port In Form3.GroupBox1.Controls
                If Port.Text = Port_Name Then
                    Try
                        ' Close sits inside Try so that a failing Close leaves that button
                        ' disabled instead of aborting the scan.
                        If Form1.SerialPort1.IsOpen Then Form1.SerialPort1.Close()
                        Port.Enabled = True
                    Catch ex As Exception
                        Port.Enabled = False
                    End Try
                End If
            Next
        Next
    End Sub
    Sub Set_comport()
        Dim Port As RadioButton
        For Each Port In Form3.GroupBox1.Controls
            ' If several buttons are checked, the last in control order wins; if none is checked,
            ' COMStatus keeps its old text, which Read_Comport uses as the port name.
            If Port.Checked Then Form1.COMStatus.Text = Port.Text
        Next
    End Sub
    Sub CommandLoad()
        '加载单片机命令
        '产生SetStartSender
        '标识用
        TIMEREAD = 400000
        Dim R1, R2, R3, R4, R5, R6, R7 As String
        Dim Control7(6) As String
        Dim B1 As String
        Dim I, j As Integer
        Dim Des As String
        Dim S1 As String
        Dim LastCode As Integer
        ' Each of the seven characters becomes the hex form of its character code; the first six
        ' pass through unchanged, e.g. "T" = 84 gives "54".
        B1 = "T339RAM"
        For I = 0 To 6
            Control7(I) = Mid$(B1, I + 1, 1)
        Next I
        R1 = Hex$(Asc(Control7(0)))
        R2 = Hex$(Asc(Control7(1)))
        R3 = Hex$(Asc(Control7(2)))
        R4 = Hex$(Asc(Control7(3)))
        R5 = Hex$(Asc(Control7(4)))
        R6 = Hex$(Asc(Control7(5)))
        ' The last byte is the character code plus ReadData(21, 9), with sums over 255 reduced by
        ' 255. Example: "M" is 77, and with the 15 that WriteData stores there, 77 + 15 = 92 gives
        ' "5C".
        LastCode = Asc(Control7(6)) + ReadData(21, 9)
        If LastCode > 255 Then
            R7 = Hex(Asc(Control7(6)) + ReadData(21, 9) - 255)
        Else
            R7 = Hex$(Asc(Control7(6)) + ReadData(21, 9))
        End If
        ' Yields eight space-separated two-digit tokens starting with "02", the layout StrData
        ' needs; Connect sends exactly these eight bytes from WriteBuf row 1.
        Des = Trim$("02" + Space$(1) + R1 + Space$(1) + R2 + Space$(1) + R3 + Space$(1) + R4 + Space$(1) + R5 + Space$(1) + R6 + Space$(1) + R7)
        StrData(1, Des)
        '加载必要命令
        StrData(2, "02")
        StrData(3, "06")
        StrData(4, "05")
        For I = 0 To 233 Step 13
            S1 = "52 " + HEXss(I \ 256) + Space$(1) + HEXss(I Mod 256) + Space$(1) + "0D"
            j = 5 + I \ 13
            StrData(j, S1)
        Next
    End Sub
    ''' <summary>
    ''' Tokens must be exactly two hex digits separated by spaces. Example: "02 06" gives
    ''' WriteBuf(P, 0) = 2, WriteBuf(P, 1) = 6 and ComD(P) = 1.
    ''' </summary>
    Sub StrData(P As Integer, S As String)
        Dim Y, I, Z As Integer
        Dim C$
        C$ = Trim$(S)
        I = -1
        Do
            ' Y = 3 means a two-character token followed by a space; that token is stored and the
            ' trimmed rest is parsed on the next pass.
            Y = InStr(C$, Chr(32))
            Select Case Y
                Case 0
                    If Len(C$) = 2 Then
                        S = C$
                        Z = Val("&H" & S)
                        I = I + 1
                        WriteBuf(P, I) = Z
                        Exit Do
                    Else
                        ' A final token that is not two characters long leaves the method without
                        ' setting ComD(P).
                        Exit Sub
                    End If
                Case 3
                    S = Mid(C$, 1, 2)
                    Z = Val("&H" & S)
                    I = I + 1
                    WriteBuf(P, I) = Z
                    C$ = Trim$(Mid$(C$, Y + 1, Len(C$) - Y))
            End Select
        Loop
        ComD(P) = I
    End Sub
    ''' <summary>
    ''' Sends the eight bytes of row 1, with at most two attempts. Each attempt waits 10 ms, then
    ''' polls MSCOMMFlag up to 21 times, 100 ms apart, and succeeds only if RRW(0) is 6.
    ''' </summary>
    Function Connect() As Boolean
        Dim I As Integer
        Dim J As Integer
        Dim Controlbuf(7) As Byte
        Connect = True
        ' Raised here so that SendStart's password step alone decides its final value.
        PassWordFlag = True
        For I = 0 To 7
            Controlbuf(I) = WriteBuf(1, I)
        Next I
        For j = 0 To 1
            Form1.SerialPort1.DiscardOutBuffer()
            Form1.SerialPort1.DiscardInBuffer()
            ReceivedType = 1
            MSCOMMFlag = False
            ' A threshold of 1 serves the one-byte reply. Afterwards it goes back to 17 whatever
            ' the outcome, and the port is closed on failure, so Read_Comport does not close it
            ' again.
            Form1.SerialPort1.ReceivedBytesThreshold = 1
            Form1.SerialPort1.Write(Controlbuf, 0, 8)
            Sleep(10)
            For I = 0 To 20
                If MSCOMMFlag Then Exit For
                Sleep(100)
            Next I
            If Not MSCOMMFlag Then
                Connect = False
            Else
                If RRW(0) = 6 Then
                    Connect = True
                Else
                    Connect = False
                End If
            End If
            If Connect = True Then Exit For
        Next j
        If Connect = True Then
            Form1.SerialPort1.ReceivedBytesThreshold = 17
            Connect = True
        Else
            Form1.SerialPort1.ReceivedBytesThreshold = 17
            Form1.SerialPort1.Close()
            Connect = False
        End If
    End Function
    ''' <summary>
    ''' Runs three exchanges in fixed order. The row 2 byte must get at least eight bytes back,
    ''' which are read and dropped. The row 3 byte must get exactly one byte, which must be 6. The
    ''' row 4 byte must get exactly six bytes, which go through MCodeREAD, lose their spaces and are
    ''' compared with Form1.TextBox1. The return value covers only the exchanges; the password
    ''' result is left in PassWordFlag.
    ''' </summary>
    Public Function SendStart() As Boolean
        Dim I As Integer
        Dim WaitCount As Long
        Dim Controlbuf1(0) As Byte
        Dim Controlbuf2(0) As Byte
        Dim Controlbuf3(0) As Byte
        MiMa = True
        SendStart = True
        Controlbuf1(0) = WriteBuf(2, 0)
        Controlbuf2(0) = WriteBuf(3, 0)
        Controlbuf3(0) = WriteBuf(4, 0)
        Form1.SerialPort1.DiscardOutBuffer()
        Form1.SerialPort1.DiscardInBuffer()
        Form1.SerialPort1.Write(Controlbuf1, 0, 1)
        WaitCount = 0
        ' The timeout depends on how fast this loop runs; the "<> 1" and "<> 6" waits further down
        ' end early only on that exact byte count.
        Do
            WaitCount = WaitCount + 1
        Loop While WaitCount <= TIMEREAD And Form1.SerialPort1.BytesToRead < 8
        If WaitCount > TIMEREAD Then
            SendStart = False
        Else
            Erase RRW
            ReDim RRW(Form1.SerialPort1.BytesToRead - 1)
            Form1.SerialPort1.Read(RRW, 0, RRW.Length)
            Form1.SerialPort1.DiscardOutBuffer()
            Form1.SerialPort1.DiscardInBuffer()
            Form1.SerialPort1.Write(Controlbuf2, 0, 1)
            WaitCount = 0
            Do
                WaitCount = WaitCount + 1
            Loop While WaitCount <= TIMEREAD And Form1.SerialPort1.BytesToRead <> 1
            If WaitCount > TIMEREAD Then
                SendStart = False
            Else
                Erase RRW
                ReDim RRW(Form1.SerialPort1.BytesToRead - 1)
                Form1.SerialPort1.Read(RRW, 0, RRW.Length)
                If RRW(0) = 6 Then
                    SendStart = True
                Else
                    SendStart = False
                    GoTo SendEnd
                End If
                Form1.SerialPort1.DiscardOutBuffer()
                Form1.SerialPort1.DiscardInBuffer()
                Form1.SerialPort1.Write(Controlbuf3, 0, 1)
                WaitCount = 0
                Do
                    WaitCount = WaitCount + 1
                Loop While WaitCount <= TIMEREAD And Form1.SerialPort1.BytesToRead <> 6
                If WaitCount > TIMEREAD Then
                    SendStart = False
                Else
                    '=================================
                    '读取程序密码
                    Dim ASCII_RRW As String
                    Erase RRW
                    ReDim RRW(Form1.SerialPort1.BytesToRead - 1)
                    Form1.SerialPort1.Read(RRW, 0, RRW.Length)
                    ASCII_RRW = ""
                    For I = 0 To UBound(RRW)
                        ASCII_RRW = Replace(ASCII_RRW & MCodeREAD(RRW(I)), " ", "")
                    Next
                    If ASCII_RRW = Form1.TextBox1.Text Then
                        PassWordFlag = True
                        '密码验证正确
                    Else
                        PassWordFlag = False
                    End If
                    '=================================
                End If
            End If
        End If
SendEnd:
    End Function
    ''' <summary>
    ''' RorW False writes blocks 0 to 17 through WriteData; True reads rows 5 to 22 through
    ''' ReadFQData. The port name comes from COMStatus, so Set_comport must have run first.
    ''' </summary>
    Sub Read_Comport(RorW As Boolean)
        Dim blnResult As Boolean
        blnResult = False
        Form1.SerialPort1.PortName = Form1.COMStatus.Text
        UART_Init()
        Try
            Form1.SerialPort1.Open()
        Catch
            MsgBox("Port does not exist or is occupied")
            Form2.Button1.Enabled = True
            Exit Sub
        End Try
        ' blnResult stays False only when Connect fails, and Connect has already closed the port
        ' in that case.
        If Connect() Then
            blnResult = True
            If Not SendStart() Then PassWordFlag = False
            If PassWordFlag = False Then
                ShowCenteredMsgBox(LangStr(1422), 6)
                Form2.Close()
                Form1.SerialPort1.Close()
                Form2.Button1.Enabled = True
                Exit Sub
            End If

            If RorW = False Then
                '串口密码正确，开始执行烧写操作
                '上行，烧写#
                If WriteData(0, 17) Then
                    ShowCenteredMsgBox(LangStr(1420), 6)
                    If MIMACLEAR = True Then
                        Form1.TextBox1.Text = ""
                        Form1.TextBox2.Text = ""
                    End If
                Else
                    ShowCenteredMsgBox(LangStr(1421), 6)
                End If
                Form2.Button1.Enabled = True
                Form2.Button1.Focus()
            Else
                '读取操作
                '读取#
                If ReadFQData(5, 22) Then
                    Dim I1 As Integer
                    Dim j1 As Integer
                    ' Rows are copied into ReadData only after every block read has succeeded, so
                    ' a failed read leaves ReadData unchanged.
                    For I1 = 5 To 22
                        For j1 = 0 To 16
                            ReadData(I1, j1) = CopyReadData(I1, j1)
                        Next
                    Next
                    ShowCenteredMsgBox(LangStr(1418), 6)
                    ReadToLoad()
                    Form2.Close()

                Else
                    ShowCenteredMsgBox(LangStr(1419), 6)
                    Form2.Close()
                End If
            End If
            Form1.SerialPort1.Close()
            Form2.Button1.Enabled = True
        End If
        If blnResult = False Then
            ShowCenteredMsgBox(LangStr(1417), 6)
            Form2.Button1.Enabled = True
            Form2.Button1.Focus()
        End If
    End Sub
    ''' <summary>
    ''' Always returns two uppercase hex digits, e.g. 10 gives "0A" and 200 gives "C8".
    ''' </summary>
    Function HEXss(ByVal n As Byte) As String
        HEXss = Hex(n)
        If n < 16 Then HEXss = "0" & HEXss
    End Function
    ''' <summary>
    ''' After a 0x06 byte is answered with 6, sends the four-byte row J for each J from A to B and
    ''' copies RRW(0..16) into CopyReadData(J, …). The progress bar advances one step per row.
    ''' </summary>
    Function ReadFQData(A As Integer, B As Integer) As Boolean
        '读取成功返回TRUE 
        Dim I As Integer
        Dim Controlbuf(3) As Byte
        Dim Ctr(0) As Byte
        Dim WaitCount As Long
        Ctr(0) = &H6
        Form2.ProgressBar1.Maximum = B - A + 1
        Form2.ProgressBar1.Value = 0
        Form1.SerialPort1.DiscardOutBuffer()
        Form1.SerialPort1.DiscardInBuffer()
        Form1.SerialPort1.Write(Ctr, 0, 1)
        WaitCount = 0
        Do
            WaitCount = WaitCount + 1
        Loop While WaitCount <= TIMEREAD And Form1.SerialPort1.BytesToRead < 1
        If WaitCount > TIMEREAD Then
            Return False
        Else
            Erase RRW
            ReDim RRW(Form1.SerialPort1.BytesToRead - 1)
            Form1.SerialPort1.Read(RRW, 0, RRW.Length)
            If RRW(0) = 6 Then
            Else
                Return False
            End If
            Dim J As Integer
            For J = A To B
                For I = 0 To 3
                    Controlbuf(I) = WriteBuf(J, I)
                Next I
                Form1.SerialPort1.DiscardOutBuffer()
                Form1.SerialPort1.DiscardInBuffer()
                MSCOMMFlag = False
                ReceivedType = 0
                Form1.SerialPort1.ReceivedBytesThreshold = 17
                Form1.SerialPort1.Write(Controlbuf, 0, 4)
                Sleep(10)
                ' Polls up to 40 times, 10 ms apart, after the first 10 ms. Reaching the 40th pass
                ' returns False and abandons the remaining rows.
                For I = 0 To 39
                    If MSCOMMFlag Then Exit For
                    Sleep(10)
                    If I = 39 Then Return False
                Next I
                For I = 0 To 16
                    CopyReadData(J, I) = RRW(I)
                Next
                Form2.ProgressBar1.Value += 1
            Next J
        End If
        Return True
    End Function
    Function WriteData(A As Integer, B As Integer) As Boolean
        Dim I As Integer
        Dim Controlbuf(16) As Byte
        WRITEMIMA()
        Dim WaitCount As Long
        Dim Ctr(0) As Byte
        Ctr(0) = 6
        Form2.ProgressBar1.Maximum = B - A + 1
        Form2.ProgressBar1.Value = 0
        ' This is set before the rows are copied. Row 21 is K = 16, so 15 becomes byte 9 of block
        ' 16 unless bytes 4 to 7 of that row are all 255; CommandLoad also adds this value into
        ' Connect's last byte.
        ReadData(21, 9) = 15
        Form1.SerialPort1.DiscardOutBuffer()
        Form1.SerialPort1.DiscardInBuffer()
        Form1.SerialPort1.Write(Ctr, 0, 1)
        WaitCount = 0
        Do
            WaitCount = WaitCount + 1
        Loop While WaitCount <= TIMEREAD And Form1.SerialPort1.BytesToRead < 1
        If WaitCount > TIMEREAD Then
            Return False
        Else
            Erase RRW
            ReDim RRW(Form1.SerialPort1.BytesToRead - 1)
            Form1.SerialPort1.Read(RRW, 0, RRW.Length)
            If RRW(0) = 6 Then
            Else
                Return False
            End If
            Dim S As String
            Dim ByteIndex As Integer, A1 As Short
            A1 = -1

            ' Uses the same 18 offsets as CommandLoad. Each Write13buf row starts 0x57, high byte,
            ' low byte, 0x0D; e.g. I = 13 gives S = "000D", so the bytes are 0x00 and 0x0D.
            For I = 0 To 233 Step 13
                S = HEXss(I \ 256) + HEXss(I Mod 256)
                S = Replace(S, " ", "")
                A1 += 1
                '填前4字节
                Write13buf(A1, 0) = &H57
                Write13buf(A1, 1) = Val("&H" + Mid$(S, 1, 2))
                Write13buf(A1, 2) = Val("&H" + Mid$(S, 3, 2))
                Write13buf(A1, 3) = &HD
            Next I


            Dim Block, K As Integer
            For K = 0 To 17
                For ByteIndex = 4 To 7
                    Write13buf(K, ByteIndex) = ReadData(5 + K, ByteIndex)
                Next ByteIndex
                ' A row whose bytes 4 to 7 are all 255 gets 255 in bytes 8 to 16 instead of
                ' ReadData's values.
                If Write13buf(K, 7) = 255 And Write13buf(K, 6) = 255 And Write13buf(K, 5) = 255 And Write13buf(K, 4) = 255 Then
                    For ByteIndex = 8 To 16
                        Write13buf(K, ByteIndex) = 255
                    Next ByteIndex
                Else
                    For ByteIndex = 8 To 16
                        Write13buf(K, ByteIndex) = ReadData(5 + K, ByteIndex)
                    Next ByteIndex
                End If
            Next K
            ' Block indexes Write13buf, so A and B must lie within 0 to 17. Each 17-byte block
            ' must be answered by exactly one byte equal to 6; otherwise the method returns False
            ' before the final byte is sent.
            For Block = A To B
                For I = 0 To 16
                    Controlbuf(I) = Write13buf(Block, I)
                Next I

                Form1.SerialPort1.DiscardOutBuffer()
                Form1.SerialPort1.DiscardInBuffer()
                Form1.SerialPort1.Write(Controlbuf, 0, 17)
                WaitCount = 0
                Do
                    WaitCount = WaitCount + 1
                Loop While WaitCount <= TIMEREAD And Form1.SerialPort1.BytesToRead <> 1
                If WaitCount > TIMEREAD Then
                    Return False
                Else
                    Dim Reply() As Byte
                    ReDim Reply(Form1.SerialPort1.BytesToRead - 1)
                    Form1.SerialPort1.Read(Reply, 0, Reply.Length)
                    If Reply(0) = 6 Then
                    Else
                        Return False
                    End If
                    Form2.ProgressBar1.Value += 1
                End If
            Next Block
            '发送烧写结束命令
            Dim Ctr1(0) As Byte
            ' After the last block, a single 0x62 byte is sent; whatever has arrived is read into
            ' RRW without being checked, and True is returned.
            Ctr1(0) = &H62
            Form1.SerialPort1.DiscardOutBuffer()
            Form1.SerialPort1.DiscardInBuffer()
            Form1.SerialPort1.Write(Ctr1, 0, 1)
            Form1.SerialPort1.Read(RRW, 0, Form1.SerialPort1.BytesToRead)
            '烧写成功
            Return True
        End If
    End Function


End Module
