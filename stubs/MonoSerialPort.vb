' Stand-in for the System.IO.Ports.SerialPort members that Mono lacks: ReceivedBytesThreshold
' (throws NotImplementedException), DataReceived (never raised), Read of no bytes (waits for data
' instead of returning 0) and Open, which always sets the DTR and RTS lines and so fails with
' "Inappropriate ioctl for device" on a pseudo-terminal, the stand-in radio's port.
' Form1.SerialPort1 is made from this class; every other member is Mono's.
Imports System.IO.Ports
Imports System.Reflection
Public Class MonoSerialPort
    Inherits SerialPort
    Public Shadows Event DataReceived As SerialDataReceivedEventHandler
    Public Shadows Property ReceivedBytesThreshold As Integer = 1
    Private ReadOnly Poller As New Threading.Timer(AddressOf Poll, Nothing, 10, 10)

    ' Opens the port as Mono does, with its own native calls, less the modem lines.
    Public Shadows Sub Open()
        Const Hidden As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Static Or BindingFlags.Instance
        Dim t As Type = GetType(SerialPort).Assembly.GetType("System.IO.Ports.SerialPortStream")
        Dim fd As Integer = t.GetMethod("open_serial", Hidden).Invoke(Nothing, {PortName})
        If fd = -1 Then Throw New IO.IOException("Cannot open " & PortName)
        Dim s As Object = Runtime.Serialization.FormatterServices.GetUninitializedObject(t)
        t.GetField("fd", Hidden).SetValue(s, fd)
        t.GetField("read_timeout", Hidden).SetValue(s, ReadTimeout)
        t.GetField("write_timeout", Hidden).SetValue(s, WriteTimeout)
        t.GetMethod("set_attributes", Hidden).Invoke(Nothing, {fd, BaudRate, Parity, DataBits, StopBits, Handshake})
        GetType(SerialPort).GetField("stream", Hidden).SetValue(Me, s)
        GetType(SerialPort).GetField("is_open", Hidden).SetValue(Me, True)
    End Sub

    Public Shadows Function Read(buffer() As Byte, offset As Integer, count As Integer) As Integer
        If count = 0 Then Return 0
        Return MyBase.Read(buffer, offset, count)
    End Function

    ' DataReceived is raised from this poll once BytesToRead reaches the threshold.
    Private Sub Poll(state As Object)
        SyncLock Poller
            Try
                If IsOpen AndAlso BytesToRead >= ReceivedBytesThreshold Then RaiseEvent DataReceived(Me, Nothing)
            Catch ex As Exception
                ' The port was closed between the check and the read.
            End Try
        End SyncLock
    End Sub
End Class
