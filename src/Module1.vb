''' <summary>
''' Shared state for the transfer. ReadData is the memory image the forms edit, and CopyReadData
''' holds a read until it is complete. WriteBuf and ComD hold each command's bytes and its last
''' index, and Write13buf holds the outgoing blocks. The flags coordinate the serial routines. The
''' module also supplies localized message texts and small conversion helpers.
''' </summary>
Module Module1
    '电台存储区: 行5-20 为16个信道, 行21 为设置, 行22 为密码; 每行字节4-16
    Public ReadData(22, 16) As Byte
    Public CopyReadData(22, 16) As Byte
    '单片机命令及其最后一个字节的索引
    Public WriteBuf(22, 7) As Byte
    Public ComD(22) As Integer
    Public Write13buf(17, 16) As Byte
    Public RRW() As Byte
    Public PassWordFlag As Boolean
    Public MiMa As Boolean
    Public Forminit As Boolean
    Public LangFlag As Boolean
    Public RXFQMin As Double
    Public RXFQMax As Double
    Public Com1Max As Integer

    ''' <summary>
    ''' Codes 1417 to 1422 pick a message in the language set by LangFlag; any other code gives an
    ''' empty string.
    ''' </summary>
    Function LangStr(n As Integer) As String
        Select Case n
            Case 1417
                LangStr = If(LangFlag, "电台无应答", "No answer from the radio")
            Case 1418
                LangStr = If(LangFlag, "读取完成", "Read done")
            Case 1419
                LangStr = If(LangFlag, "读取失败", "Read failed")
            Case 1420
                LangStr = If(LangFlag, "写入完成", "Write done")
            Case 1421
                LangStr = If(LangFlag, "写入失败", "Write failed")
            Case 1422
                LangStr = If(LangFlag, "密码错误", "Wrong password")
            Case Else
                LangStr = ""
        End Select
    End Function
    ''' <summary>
    ''' Octal digits, at least three wide: 19 gives "023".
    ''' </summary>
    Function TenToEight(n As Integer) As String
        TenToEight = Oct(n).PadLeft(3, "0"c)
    End Function
    '密码字符与字节互换; FF 读回为空格, 由调用者去掉
    Function MCodeWRITE(ch As String) As Byte
        ' Asc uses only the first character of ch.
        MCodeWRITE = Asc(ch)
    End Function
    Function MCodeREAD(b As Byte) As String
        If b = &HFF Then
            MCodeREAD = " "
        Else
            MCodeREAD = Chr(b)
        End If
    End Function
    Sub Sleep(ms As Integer)
        Threading.Thread.Sleep(ms)
    End Sub
End Module
