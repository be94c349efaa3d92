' Stand-in for the radio (a device): plays the radio at the other end of the serial line, on its
' standard input and output, e.g. under socat on a pseudo-terminal:
'   socat PTY,link=/dev/ttyUSB0,raw,echo=0 EXEC:"mono Radio.exe radio.mem"
' Its 234 memory bytes (18 blocks of 13) are kept in the file named on the command line, all FF
' when the file is missing; each block written is saved at once.
Module Radio
    Private Mem(233) As Byte
    Private MemFile As String
    Private ReadOnly Port As IO.Stream = Console.OpenStandardInput()
    Private ReadOnly Reply As IO.Stream = Console.OpenStandardOutput()
    Private ReadOnly Handshake() As Byte = {&H54, &H33, &H33, &H39, &H52, &H41}

    Sub Main(args As String())
        MemFile = args(0)
        If IO.File.Exists(MemFile) Then
            Mem = IO.File.ReadAllBytes(MemFile)
        Else
            For i As Integer = 0 To 233
                Mem(i) = &HFF
            Next
        End If
        Dim shaken As Boolean
        Do
            Dim b As Integer = Port.ReadByte()
            ' A lone 02 asks for the identity only right after the handshake.
            Dim afterHandshake As Boolean = shaken
            shaken = False
            Select Case b
                Case -1
                    Exit Do
                Case &H2
                    If afterHandshake Then
                        Answer(Text.Encoding.ASCII.GetBytes("STANDIN1"))
                    ElseIf Take(7).Take(6).SequenceEqual(Handshake) Then
                        shaken = True
                        Answer(&H6)
                    End If
                Case &H6
                    Answer(&H6)
                Case &H5
                    Answer(Mem.Skip(221).Take(6).ToArray())
                Case &H52
                    Dim h() As Byte = Take(3)
                    Answer(New Byte() {&H52, h(0), h(1), h(2)}.Concat(Mem.Skip(h(0) * 256 + h(1)).Take(13)).ToArray())
                Case &H57
                    Dim h() As Byte = Take(16)
                    Array.Copy(h, 3, Mem, h(0) * 256 + h(1), 13)
                    IO.File.WriteAllBytes(MemFile, Mem)
                    Answer(&H6)
                Case &H62
                    ' End of a write: nothing to answer.
            End Select
        Loop
    End Sub

    Private Function Take(n As Integer) As Byte()
        Dim buf(n - 1) As Byte
        For i As Integer = 0 To n - 1
            buf(i) = Port.ReadByte()
        Next
        Return buf
    End Function

    Private Sub Answer(ParamArray bytes() As Byte)
        Reply.Write(bytes, 0, bytes.Length)
        Reply.Flush()
    End Sub
End Module
