''' <summary>
''' Samples a USB I/O device like an oscilloscope and shows the results on a form, using one shared
''' ioCtl instance. The connect button opens that instance, so it must run before data is requested.
''' The get-data handler sends a sample period and a per-sample format, then polls input packets and
''' splits them into fixed-size records until the requested count is gathered. It lists every sample
''' as text and plots the two analog channels as white traces on black picture boxes.
''' </summary>
Public Class Form1

    Dim io As New USB_IO_Family.ioCtl

    Private Sub btnConnect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnConnect.Click

        io.openDevice()
        ' The button stays enabled when no device is found, so the user can try again.
        If (io.gDeviceCnt > 0) Then
            btnConnect.Enabled = False
        Else
            MsgBox("USB-FSIOを接続してください")
        End If

    End Sub


    Private Sub btnGetData_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnGetData.Click

        Dim ret As Integer
        Dim fmt As New USB_IO_Family.ioCtl.ST_CTL_OSC_FMT
        Dim input As New USB_IO_Family.ioCtl.ST_CTL_OSC_INPUT

        If Not (IsNumeric(txtPeriod.Text) And IsNumeric(txtFmt1Ch.Text) And IsNumeric(txtFmt2Ch.Text) And IsNumeric(txtFmt3Port.Text) And IsNumeric(txtDataMax.Text)) Then
            MsgBox("設定失敗")
            Exit Sub
        End If

        fmt.Period = CInt(txtPeriod.Text)

        ' An upper bound of 3 gives four elements, and the fourth stays zero. That length of 4 is
        ' also the byte stride of each sample record read below.
        ReDim fmt.OscFmt(3)
        fmt.OscFmt(0) = USB_IO_Family.ioCtl.OSC_FMT_AD10 + CInt(txtFmt1Ch.Text)
        fmt.OscFmt(1) = USB_IO_Family.ioCtl.OSC_FMT_AD08 + CInt(txtFmt2Ch.Text)
        fmt.OscFmt(2) = USB_IO_Family.ioCtl.OSC_FMT_DI + CInt(txtFmt3Port.Text)

        ret = io.ctlOscFmtSet(fmt, 0)
        If (ret <= 0) Then
            MsgBox("設定失敗")
            Exit Sub
        End If

        io.ctlOscInput(input, 0)

        Dim gValue1 As Graphics
        Dim gValue2 As Graphics
        gValue1 = picMon1.CreateGraphics
        gValue2 = picMon2.CreateGraphics

        Dim DataCnt As Integer
        Dim CH As Integer

        ' An upper bound of DataMax gives DataMax+1 slots. The loop stops after filling indexes 0
        ' to DataMax-1.
        Dim CH1 As Integer() = New Integer(CInt(txtDataMax.Text)) {}
        Dim CH2 As Integer() = New Integer(CInt(txtDataMax.Text)) {}
        Dim CH3 As Integer() = New Integer(CInt(txtDataMax.Text)) {}

        DataCnt = 0
        While True
            ret = io.ctlOscInput(input, 0)
            If (ret <> USB_IO_Family.ioCtl.ERR_NONE) Then
                MsgBox("受信失敗")
                gValue1.Dispose()
                gValue2.Dispose()
                Exit Sub
            End If
            ' Each record is OscFmt.Length bytes long, so a 64-byte packet gives records 0 to 15.
            For i As Integer = 0 To (input.OscDataLenB / fmt.OscFmt.Length) - 1

                Dim dataTop As Integer
                dataTop = i * fmt.OscFmt.Length

                For CH = 0 To fmt.OscFmt.Length - 1
                    ' A record that starts at or beyond the receive buffer size is stored as -1 on
                    ' all three channels.
                    If (dataTop >= USB_IO_Family.ioCtl.OSC_RCV_MAX_LENB) Then
                        CH1(DataCnt) = -1
                        CH2(DataCnt) = -1
                        CH3(DataCnt) = -1
                    Else
                        Select Case (CH)
                            Case 0
                                ' The 10-bit reading is two bytes with the low byte first: bytes
                                ' 52 and 2 give 52 + 2*256 = 564.
                                CH1(DataCnt) = input.OscData(dataTop) + input.OscData(dataTop + 1) * 256
                            Case 1
                                CH2(DataCnt) = input.OscData(dataTop + 2)
                            Case 2
                                CH3(DataCnt) = input.OscData(dataTop + 3)
                        End Select
                    End If
                Next

                DataCnt += 1
                If (DataCnt >= CInt(txtDataMax.Text)) Then
                    Exit While
                End If
            Next
        End While

        Dim textData As String = ""

        For i As Integer = 0 To CInt(txtDataMax.Text) - 1
            ' CH3 holds digital input bits, so it is printed in hex.
            textData = textData + String.Format("{0:0000}:{1:0000},{2:0000},0x{3:x}", i, CH1(i), CH2(i), CH3(i)) + vbCrLf
        Next

        txtData.Text = textData

        gValue1.Clear(Color.Black)
        gValue2.Clear(Color.Black)
        Dim dist As Integer = 3


        For i As Integer = 1 To DataCnt - 1

            ' Shifting right by 2 scales the 10-bit value to 0–255, and subtracting from 256 puts
            ' zero at the bottom, so 564 plots at y = 256 - 141 = 115. Each sample moves x on by 3
            ' pixels.
            gValue1.DrawLine(Pens.White, (i - 1) * dist, 256 - (CH1(i - 1) >> 2), (i * dist), 256 - (CH1(i) >> 2))
            gValue2.DrawLine(Pens.White, (i - 1) * dist, 256 - (CH2(i - 1)), (i * dist), 256 - (CH2(i)))

            If ((i * dist >= picMon1.Width)) Then
                Exit For
            End If
        Next
        gValue1.Dispose()
        gValue2.Dispose()

    End Sub

End Class
