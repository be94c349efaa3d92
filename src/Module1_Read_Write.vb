''' <summary>
''' Moves channel and setting data between the ReadData byte table and Form1's controls. ReadToLoad
''' decodes table rows from 5 onward, one per grid row, into frequency, tone and option cells. It
''' then fills the check boxes and combo boxes from settings row 21. NUMtoHEX supplies the two-digit
''' hex pieces that ReadToLoad joins into multi-byte values. WRITEMIMA goes the other way: it
''' encodes a text box's characters into row 22 and sets MIMACLEAR in the clearing case.
''' </summary>
Module Module1_Read_Write
    ''' <summary>
    ''' Returns at least two uppercase hex digits, so joined bytes keep their positions: 10 gives
    ''' "0A" and 255 gives "FF".
    ''' </summary>
    Function NUMtoHEX(num As Integer) As String
        If num < 16 Then
            NUMtoHEX = Replace("0" & Hex(num), " ", "")
        Else
            NUMtoHEX = Replace(Hex(num), " ", "")
        End If
    End Function
    Public MIMACLEAR As Boolean = False
    Sub ReadToLoad()
        Dim i, V1 As Integer
        Dim RxFq, TxFq As String
        Dim TxTone, RxTone As String
        Dim Decrypted As Byte
        For i = 0 To Form1.DGV.Rows.Count - 1 'DGV不可以 像TEXTBOX 或SELECT.那樣 可以 搞成數組
            ' Grid row i reads table row i + 5, and bytes 7 down to 4 are joined most significant
            ' first; bytes 4 to 7 = 00 25 75 01 give "01752500", which is 24454400 and shows as
            ' 244.54400 after dividing by 100000.
            RxFq = NUMtoHEX(ReadData(i + 5, 7)) & NUMtoHEX(ReadData(i + 5, 6)) & NUMtoHEX(ReadData(i + 5, 5)) & NUMtoHEX(ReadData(i + 5, 4))
            TxFq = NUMtoHEX(ReadData(i + 5, 11)) & NUMtoHEX(ReadData(i + 5, 10)) & NUMtoHEX(ReadData(i + 5, 9)) & NUMtoHEX(ReadData(i + 5, 8))
            ' Bit 1 of byte 16 gives Decrypted as 0 or 1. When it is nonzero the tone codes are
            ' decoded; when it is zero the tone cells show the encrypted label.
            Decrypted = (ReadData(i + 5, 16) And 2) \ 2 '收發加解密
            ' All four bytes at &HFF mark an unused receive slot, so the cell is emptied, and the
            ' tone and option columns are then skipped for this row.
            If RxFq = "FFFFFFFF" Then
                Form1.DGV(1, i).Value = Nothing
            Else
                Dim RxMHz As Single
                RxMHz = ("&H" & RxFq) / 100000
                If RXFQMin <= RxMHz And RxMHz <= RXFQMax Then

                Else
                    ' The loop exits early only if selecting an index moves RXFQMin/RXFQMax to
                    ' cover RxMHz. Otherwise the last index stays selected.
                    For V1 = 0 To Com1Max - 1
                        Form1.CB1index = V1
                        Form1.ComboBox1.SelectedIndex = V1
                        If RXFQMin <= RxMHz And RxMHz <= RXFQMax Then Exit For
                    Next

                End If

                Form1.DGV(1, i).Value = Format(("&H" & RxFq) / 100000, "000.00000")
            End If
            If TxFq = "FFFFFFFF" Then
                Form1.DGV(3, i).Value = Nothing
            Else
                If Decrypted <> 0 Then
                    Form1.DGV(3, i).Value = Format(("&H" & TxFq) / 100000, "000.00000")
                Else
                    Dim TxMHz As Double
                    TxMHz = ("&H" & TxFq) / 100000
                    ' With Decrypted zero, an in-range transmit frequency shows the receive cell
                    ' value, not TxFq. An out-of-range one clears columns 3 and 4, with Forminit
                    ' raised around the clears.
                    If RXFQMin > TxMHz Or TxMHz > RXFQMax Then
                        Forminit = True
                        Form1.DGV(3, i).Value = Nothing
                        Form1.DGV(4, i).Value = Nothing
                        Forminit = False
                    Else
                        Form1.DGV(3, i).Value = Form1.DGV(1, i).Value
                    End If


                End If

            End If
            ' Only rows whose receive cell got a value have their tone and option columns filled;
            ' other rows keep whatever those cells already held.
            If Form1.DGV(1, i).Value <> Nothing Then
                ' Each tone is two bytes, high byte first: transmit comes from bytes 15 and 14 and
                ' receive from 13 and 12, giving four hex digits whose first digit picks the
                ' format.
                TxTone = NUMtoHEX(ReadData(i + 5, 15)) & NUMtoHEX(ReadData(i + 5, 14))
                RxTone = NUMtoHEX(ReadData(i + 5, 13)) & NUMtoHEX(ReadData(i + 5, 12))

                If Decrypted <> 0 Then '如果 解密時
                    If RxTone = "FFFF" Then
                        Form1.DGV(2, i).Value = "OFF"
                    Else
                        ' A leading 0 reads the digits as decimal tenths: "0885" gives Val 885 and
                        ' then "88.5". Val stops at the first non-decimal character. Any first
                        ' digit other than 0, 8 or C takes this same path.
                        If Left(RxTone, 1) = "0" Then
                            RxTone = Format(Val(RxTone) / 10, "0.0")
                        ElseIf Left(RxTone, 1) = "8" Then
                            RxTone = Replace("D" & TenToEight(Val("&H" & Mid(RxTone, 2, 3))) & "N", " ", "")
                        ElseIf Left(RxTone, 1) = "C" Then
                            RxTone = Replace("D" & TenToEight(Val("&H" & Mid(RxTone, 2, 3))) & "I", " ", "")
                        Else
                            RxTone = Format(Val(RxTone) / 10, "0.0")
                        End If
                        Form1.DGV(2, i).Value = RxTone
                    End If
                    If TxTone = "FFFF" Then
                        Form1.DGV(4, i).Value = "OFF"
                    Else
                        If Left(TxTone, 1) = "0" Then
                            TxTone = Format(Val(TxTone) / 10, "0.0")
                        ElseIf Left(TxTone, 1) = "8" Then
                            TxTone = Replace("D" & TenToEight(Val("&H" & Mid(TxTone, 2, 3))) & "N", " ", "")
                        ElseIf Left(TxTone, 1) = "C" Then
                            TxTone = Replace("D" & TenToEight(Val("&H" & Mid(TxTone, 2, 3))) & "I", " ", "")
                        Else
                            TxTone = Format(Val(TxTone) / 10, "0.0")
                        End If
                        Form1.DGV(4, i).Value = TxTone
                    End If
                Else
                    ' With the flag clear, the tone cells show a fixed label in the language
                    ' chosen by LangFlag; the transmit label is written only when a transmit
                    ' frequency is present.
                    If LangFlag = True Then
                        Form1.DGV(2, i).Value = "加密"
                        If Form1.DGV(3, i).Value <> Nothing Then Form1.DGV(4, i).Value = "加密"
                    Else
                        Form1.DGV(2, i).Value = "Encrypted"
                        If Form1.DGV(3, i).Value <> Nothing Then Form1.DGV(4, i).Value = "Encrypted"
                    End If


                End If
                ' Each option column takes item 0 or 1 from one bit of byte 16. Bit 1 (mask 2) is
                ' the flag already read into Decrypted.
                Form1.DGV(5, i).Value = Form1.Column6.Items((ReadData(i + 5, 16) And 16) \ 16)
                Form1.DGV(6, i).Value = Form1.Column7.Items((ReadData(i + 5, 16) And 8) \ 8)
                Form1.DGV(7, i).Value = Form1.Column8.Items((ReadData(i + 5, 16) And 4) \ 4)
                Form1.DGV(8, i).Value = Form1.Column9.Items((ReadData(i + 5, 16) And 1) \ 1)
                Form1.DGV(9, i).Value = Form1.Column10.Items((ReadData(i + 5, 16) And 32) \ 32)
                Form1.DGV(10, i).Value = Form1.Column11.Items((ReadData(i + 5, 16) And 64) \ 64)
                Form1.DGV(11, i).Value = Form1.Column12.Items((ReadData(i + 5, 16) And 128) \ 128)
            End If
        Next
        With Form1
            ' Byte 4 of settings row 21 packs several fields: bit 1 and bit 0 drive the first two
            ' check boxes, bit 4 drives CheckBox4 inverted, bits 2 and 3 give a 0 to 3 index for
            ' ComboBox8, bit 6 sets ComboBox7 and bit 7 sets ComboBox10.
            .CheckBox1.Checked = (ReadData(21, 4) And 2) <> 0
            .CheckBox2.Checked = (ReadData(21, 4) And 1) <> 0
            Select Case (ReadData(21, 4) And 16) \ 16
                Case 0
                    .CheckBox4.Checked = True
                Case 1
                    .CheckBox4.Checked = False
            End Select
            Try
                ' Example: byte 4 = &H08 gives (8 And 12) \ 4 = 2. Setting SelectedIndex past the
                ' item count throws, so each Catch falls back to the first item.
                .ComboBox8.SelectedIndex = (ReadData(21, 4) And 12) \ 4
            Catch
                .ComboBox8.SelectedIndex = 0
            End Try

            Try
                .ComboBox7.SelectedIndex = (ReadData(21, 4) And 64) \ 64
            Catch
                .ComboBox7.SelectedIndex = 0
            End Try
            Try
                ' Bytes 5 to 8 are stored directly as list indexes for ComboBox2 to ComboBox5; a
                ' byte past the end of its list lands in the Catch and selects item 0.
                .ComboBox2.SelectedIndex = ReadData(21, 5)
            Catch
                .ComboBox2.SelectedIndex = 0
            End Try
            Try
                .ComboBox3.SelectedIndex = ReadData(21, 6)
            Catch
                .ComboBox3.SelectedIndex = 0
            End Try
            Try
                .ComboBox4.SelectedIndex = ReadData(21, 7)
            Catch
                .ComboBox4.SelectedIndex = 0
            End Try
            Try
                .ComboBox5.SelectedIndex = ReadData(21, 8)
            Catch
                .ComboBox5.SelectedIndex = 0
            End Try

            Try
                .ComboBox10.SelectedIndex = (ReadData(21, 4) And 128) \ 128
            Catch ex As Exception
                .ComboBox10.SelectedIndex = 0
            End Try
        End With
    End Sub
    ''' <summary>
    ''' Writes text into row 22 from byte 4 onward, one MCodeWRITE code per character, and pads the
    ''' rest up to byte 16 with &amp;HFF.
    ''' </summary>
    Sub WRITEMIMA()
        Dim tmp As Integer
        Dim tmp2 As Integer
        ' An empty TextBox2 stores TextBox1's text and leaves MIMACLEAR as it was. Example: five
        ' characters fill bytes 4 to 8, and bytes 9 to 16 become &HFF.
        If Form1.TextBox2.Text = "" Then
            tmp = Len(Form1.TextBox1.Text)
            For tmp2 = 1 To tmp
                ReadData(22, 3 + tmp2) = MCodeWRITE(Mid(Form1.TextBox1.Text, tmp2, 1))
            Next tmp2
            tmp = Len(Form1.TextBox1.Text) + 1
            For tmp2 = tmp To 13
                ReadData(22, 3 + tmp2) = &HFF
            Next
        Else
            ' Matching boxes set only bytes 4 to 11 to &HFF and set MIMACLEAR; this branch leaves
            ' bytes 12 to 16 untouched.
            If Form1.TextBox1.Text = Form1.TextBox2.Text Then
                For tmp2 = 1 To 8
                    ReadData(22, 3 + tmp2) = &HFF
                Next
                MIMACLEAR = True
            Else
                MIMACLEAR = False
                ' Text longer than 13 characters writes past byte 16, and the padding loop then
                ' runs zero times because its start exceeds 13.
                tmp = Len(Form1.TextBox2.Text)
                For tmp2 = 1 To tmp
                    ReadData(22, 3 + tmp2) = MCodeWRITE(Mid(Form1.TextBox2.Text, tmp2, 1))
                Next tmp2
                tmp = Len(Form1.TextBox2.Text) + 1
                For tmp2 = tmp To 13
                    ReadData(22, 3 + tmp2) = &HFF
                Next
            End If
        End If

    End Sub

End Module
